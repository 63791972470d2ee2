' Handles invoice data access: creating, loading, listing, saving and deleting invoices, and
' loading the debits and vouchers that belong to one invoice. Callers reach it through the shared
' instance returned by GetInstance. The methods that talk to the database each open their own
' SqlConnection from the BillingData connection string, call one BillingDB stored-procedure
' wrapper, and turn reader rows into Invoice, debit or Voucher objects. Each method reports its
' outcome through a Result whose Status callers test. Create builds a new Invoice and hands it to
' that invoice's own Save, while GetDebits chains four loaders that all append to one shared
' collection.
#Region " Imports "
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Core.Configuration.Enumerators
Imports SOLTAVIK.Helm.Core.DomainRegistration.Enumerators
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
#End Region 'Imports

Namespace Billing

#Region " Class Definition "
    ''' <summary>
    ''' NotInheritable with a private constructor, so the only instance comes from GetInstance and
    ''' no subclass can change the database behaviour below.
    ''' </summary>
    Friend NotInheritable Class InvoiceEngine

#Region " Private Shared Variables "
        ''' <summary>
        ''' Holds the single shared engine; it is Nothing until GetInstance is first called and is
        ''' reused for every later call.
        ''' </summary>
        Private Shared _engine As InvoiceEngine
        ''' <summary>
        ''' Passed as the source name in every Log call so that log entries from this class can be
        ''' grouped and filtered.
        ''' </summary>
        Private Const ClassName As String = "InvoiceEngine"
#End Region 'Private Shared Variables

#Region " Constructors and Destructors "
        ''' <summary>
        ''' Private so that code outside the class cannot create instances and must go through
        ''' GetInstance.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub 'New
#End Region 'Constructors and Destructors

#Region " Internal Functions "
        ''' <summary>
        ''' Returns the shared engine, building it on the first call and returning the same object
        ''' on every later call; the class has no instance fields, so sharing one object carries no
        ''' per-call state.
        ''' </summary>
        Friend Shared Function GetInstance() As InvoiceEngine
            ' Lazy creation: the constructor runs only while _engine is still Nothing.
            If _engine Is Nothing Then _engine = New InvoiceEngine()
            Return _engine
        End Function 'GetInstance

        ''' <summary>
        ''' Builds a new in-memory Invoice from the given values and persists it through the
        ''' invoice's own Save method, returning that Result. InvoiceRef is assigned as soon as
        ''' construction succeeds, so the caller still receives the object when saving fails or
        ''' throws. Every exception raised inside the Try, not only SqlException, is caught and
        ''' turned into a Failure result with message number 1.
        ''' </summary>
        Friend Function Create(AccountId As Integer, _
                               InvoiceReferenceText As String, _
                               DueDate As DateTime, _
                               NetAmount As Decimal, _
                               TaxAmount As Decimal, _
                               DiscountAmount As Decimal, _
                               GrossAmount As Decimal, _
                               DiscountPercentage As Decimal, _
                               PromotionCode As String, _
                               PromotionAccountId As Integer, _
                               PromotionAmount As Decimal, _
                               PromotionPercentage As Decimal, _
                               TaxApplies As Boolean, _
                               TaxBandName As String, _
                               TaxRate As Decimal, _
                               IsPaid As Boolean, _
                               LastPaymentReminderDate As DateTime, _
                               ByRef InvoiceRef As Invoice) As Result

            ' The return object.
            Dim result As Result = Nothing

            ' Get the current UTC DateTime.
            Dim UTCNow As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Invoice.")

            ' The Invoice is constructed with InvoiceId -1 and Structures.VoidValue.VoidInteger as
            ' its reference number, and UTCNow is used for both the creation and last-modified
            ' dates, so a freshly created invoice has identical timestamps until it is next
            ' changed.
            Try
                ' Create the object.
                InvoiceRef = New Invoice(-1, AccountId, Structures.VoidValue.VoidInteger, InvoiceReferenceText, DueDate, NetAmount, TaxAmount, DiscountAmount, GrossAmount, DiscountPercentage, PromotionCode, PromotionAccountId, PromotionAmount, PromotionPercentage, TaxApplies, TaxBandName, TaxRate, IsPaid, LastPaymentReminderDate, UTCNow, UTCNow)

                ' Attempt to save the object.
                result = InvoiceRef.Save()

                ' Status only chooses which Debug message is written; the Result returned by Save
                ' is passed back to the caller unchanged in both cases.
                If result.Status = ResponseStatus.Success Then
                    ' InvoiceId is read from the object after Save has run, so this message shows
                    ' whatever id Save left on the invoice.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Invoice Id {0} for Account Id {1}.", InvoiceRef.InvoiceId, AccountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Invoice for Account Id {0}.", AccountId))
                End If

            Catch ex As Exception
                ' The exception message goes to the error log, while the stack trace is kept on
                ' the returned Result in AdvancedErrors.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create an Invoice.", ex.Message))
                ' When Save or the constructor throws, result is still the Nothing it was declared
                ' with, so a fresh Result is built here; without this the caller would receive
                ' Nothing.
                result = New Result
                ' Message number 1 under the Generic group is used for this catch-all failure,
                ' whereas the stored-procedure methods use 2 for success and 3 for failure.
                result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Invoice: {0}.", ex.StackTrace)
            End Try
            Return result
        End Function 'Create

        ''' <summary>
        ''' Loads the single invoice returned by Billing_ActiveInvoiceGet for the account and due
        ''' date. Both range bounds are taken from InvoiceDueDataUTC and sent as ticks, so the
        ''' procedure receives a start and an end equal to the same instant. If no row comes back,
        ''' InvoiceRef is left as the caller passed it and the Result still reports Success, so
        ''' callers must check InvoiceRef themselves.
        ''' </summary>
        Friend Function GetActiveInvoice(AccountId As Integer, _
                                         InvoiceDueDataUTC As DateTime, _
                                         ByRef InvoiceRef As Invoice) As Result
            ' Declare us a result object.
            Dim result As New Result

            ' Create a new connection object.
            Dim conn As New SqlConnection
            ' Filled by the BillingDB wrapper through its last argument; it starts as Nothing so
            ' the Finally block can tell whether a reader was ever obtained.
            Dim reader As System.Data.IDataReader = Nothing
            ' Return code from the wrapper; only 0 leads to reading rows and setting a response.
            Dim rc As Integer

            Dim invoiceStartDate As DateTime = InvoiceDueDataUTC
            Dim invoiceEndDate As DateTime = InvoiceDueDataUTC

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActiveInvoice", "Attempting to retrieve the Active Invoice from the database.")

            ' The connection string is fetched from the shared BillingData instance before the
            ' Try, so an exception while fetching it is not covered by the cleanup in Finally.
            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                ' Opening inside the Try means an SqlException from Open is reported as a Failure
                ' result in the same way as an error raised by the procedure.
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActiveInvoice", String.Format("Executing stored procedure Billing_ActiveInvoiceGet with parameters (@AccountId: {0}, @StartDate: {1}, @EndDate: {2}).", AccountId, invoiceStartDate, invoiceEndDate))

                ' Dates cross to the database as Int64 tick counts, matching how date columns are
                ' read back below with New Date(ticks, DateTimeKind.Utc).
                rc = BillingDB.Billing_ActiveInvoiceGet(conn, AccountId, invoiceStartDate.Ticks, invoiceEndDate.Ticks, reader)

                ' A non-zero rc skips both reading and SetResponse, so the Result is returned
                ' exactly as New Result created it.
                If rc = 0 Then
                    ' Only the first row is read; any further rows the procedure returns are
                    ' ignored.
                    If reader.Read() = True Then

                        ' Net, tax and discount amounts are not read from the row:
                        ' Structures.VoidValue.VoidInteger is passed in their place, so
                        ' GrossAmount is the only total filled from the database. Each date column
                        ' holds ticks and is rebuilt as a UTC DateTime. CType on a DBNull column
                        ' throws InvalidCastException, which the SqlException handler does not
                        ' catch, so such an error leaves the method after Finally runs.
                        InvoiceRef = New Invoice( _
                            CType(reader("InvoiceId"), Integer), _
                            CType(reader("AccountId"), Integer), _
                            CType(reader("InvoiceReferenceNumber"), Integer), _
                            CType(reader("InvoiceReferenceText"), String), _
                            New Date(CType(reader("DueDate"), Long), DateTimeKind.Utc), _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            CType(reader("GrossAmount"), Decimal), _
                            CType(reader("DiscountPercentage"), Decimal), _
                            CType(reader("PromotionCode"), String), _
                            CType(reader("PromotionAccountId"), Integer), _
                            CType(reader("PromotionAmount"), Decimal), _
                            CType(reader("PromotionPercentage"), Decimal), _
                            CType(reader("TaxApplies"), Boolean), _
                            CType(reader("TaxBandName"), String), _
                            CType(reader("TaxRate"), Decimal), _
                            CType(reader("IsPaid"), Boolean), _
                            New Date(CType(reader("LastPaymentReminderDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))

                    End If
                    ' The reader is closed once its rows are consumed; Finally still disposes it,
                    ' which also covers the paths where this line is never reached.
                    reader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActiveInvoice", "The stored procedure Billing_ActiveInvoiceGet executed successfully.")

                    ' Message number 2 with the procedure name as the detail argument is the
                    ' success pattern shared by every stored-procedure call in this class.
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_ActiveInvoiceGet"))
                End If
            Catch ex As SqlException
                ' Only SqlException is handled here; a summary line is logged first and each
                ' SqlError is then logged on its own line.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetActiveInvoice", "The stored procedure Billing_ActiveInvoiceGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_ActiveInvoiceGet"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    ' One SqlException can carry several errors from a single batch, so the loop
                    ' records the procedure, number and message of each.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetActiveInvoice", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' AdvancedErrors keeps the stack trace rather than the message; the per-error
                ' detail exists only in the log.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Active Invoice for Account Id {0}): {1}", AccountId, ex.StackTrace)
            Finally
                ' Needed because reader stays Nothing when Open or the wrapper throws before
                ' assigning it.
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
                ' Close and Dispose run only when the connection reached the Open state.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            ' After an SqlException the Result carries Failure and InvoiceRef keeps whatever value
            ' the caller passed in.
            Return result
        End Function 'GetActiveInvoice

        ''' <summary>
        ''' Loads one invoice by id through Billing_InvoiceGet and maps its row the same way
        ''' GetActiveInvoice does, so both constructor calls must be changed together when an
        ''' Invoice column is added or reordered. An id with no row yields Success with InvoiceRef
        ''' unchanged.
        ''' </summary>
        Friend Function GetInvoice(InvoiceId As Integer, _
                                   ByRef InvoiceRef As Invoice) As Result
            ' Declare us a result object.
            Dim result As New Result

            ' Create a new connection object.
            Dim conn As New SqlConnection
            Dim reader As System.Data.IDataReader = Nothing
            Dim rc As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoice", "Attempting to retrieve an Invoice from the database.")

            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoice", String.Format("Executing stored procedure Billing_InvoiceGet with parameters (@InvoiceId: {0}).", InvoiceId))

                ' The wrapper returns the reader through its last argument and the reader needs
                ' the connection open while rows are read, which is why the connection is closed
                ' only in Finally.
                rc = BillingDB.Billing_InvoiceGet(conn, InvoiceId, reader)

                If rc = 0 Then
                    ' For an InvoiceId that does not exist, Read returns False and nothing is
                    ' assigned.
                    If reader.Read() = True Then

                        ' Argument order: invoice id, account id, reference number and text, due
                        ' date, three VoidInteger placeholders for net, tax and discount, then
                        ' gross amount, discount, promotion, tax and payment fields, and finally
                        ' the three tick-based dates.
                        InvoiceRef = New Invoice( _
                            CType(reader("InvoiceId"), Integer), _
                            CType(reader("AccountId"), Integer), _
                            CType(reader("InvoiceReferenceNumber"), Integer), _
                            CType(reader("InvoiceReferenceText"), String), _
                            New Date(CType(reader("DueDate"), Long), DateTimeKind.Utc), _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            CType(reader("GrossAmount"), Decimal), _
                            CType(reader("DiscountPercentage"), Decimal), _
                            CType(reader("PromotionCode"), String), _
                            CType(reader("PromotionAccountId"), Integer), _
                            CType(reader("PromotionAmount"), Decimal), _
                            CType(reader("PromotionPercentage"), Decimal), _
                            CType(reader("TaxApplies"), Boolean), _
                            CType(reader("TaxBandName"), String), _
                            CType(reader("TaxRate"), Decimal), _
                            CType(reader("IsPaid"), Boolean), _
                            New Date(CType(reader("LastPaymentReminderDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))

                    End If
                    reader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoice", "The stored procedure Billing_InvoiceGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoice", "The stored procedure Billing_InvoiceGet failed with the following exceptions...")
                ' The failure response carries the procedure name in its detail argument so the
                ' caller can see which call failed.
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceGet"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoice", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Invoice Id {0}): {1}", InvoiceId, ex.StackTrace)
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return result
        End Function 'GetInvoice

        ''' <summary>
        ''' Appends every invoice row returned by Billing_InvoicesGet for the account to
        ''' InvoicesRef. SortOrder and DueDate are passed to the procedure unchanged; DueDate
        ''' arrives here already as a tick count, unlike GetActiveInvoice, which takes a DateTime.
        ''' The collection must already exist and is not cleared, so two calls with the same
        ''' collection accumulate both result sets.
        ''' </summary>
        Friend Function GetInvoices(AccountId As Integer, _
                                    SortOrder As Byte, _
                                    DueDate As Long, _
                                    ByRef InvoicesRef As InvoiceCollection) As Result
            ' Declare us a result object.
            Dim result As New Result

            ' Create a new connection object.
            Dim conn As New SqlConnection()
            Dim reader As System.Data.IDataReader = Nothing
            ' One variable is reused across rows, but each iteration assigns a new Invoice, so the
            ' collection receives distinct objects.
            Dim InvoiceRef As Invoice = Nothing
            Dim rc As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "Attempting to retrieve Invoices from the database.")

            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", String.Format("Executing stored procedure Billing_InvoicesGet with parameters (@AccountId: {0}, @SortOrder: {1}, @DueDate: {2}).", AccountId, SortOrder, DueDate))

                rc = BillingDB.Billing_InvoicesGet(conn, AccountId, SortOrder, DueDate, reader)

                If rc = 0 Then
                    ' Rows are added in the order the procedure returns them, so any ordering
                    ' comes from SortOrder on the database side.
                    Do While reader.Read() = True
                        InvoiceRef = New Invoice( _
                            CType(reader("InvoiceId"), Integer), _
                            CType(reader("AccountId"), Integer), _
                            CType(reader("InvoiceReferenceNumber"), Integer), _
                            CType(reader("InvoiceReferenceText"), String), _
                            New Date(CType(reader("DueDate"), Long), DateTimeKind.Utc), _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            CType(reader("GrossAmount"), Decimal), _
                            CType(reader("DiscountPercentage"), Decimal), _
                            CType(reader("PromotionCode"), String), _
                            CType(reader("PromotionAccountId"), Integer), _
                            CType(reader("PromotionAmount"), Decimal), _
                            CType(reader("PromotionPercentage"), Decimal), _
                            CType(reader("TaxApplies"), Boolean), _
                            CType(reader("TaxBandName"), String), _
                            CType(reader("TaxRate"), Decimal), _
                            CType(reader("IsPaid"), Boolean), _
                            New Date(CType(reader("LastPaymentReminderDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' If a cast fails partway through, the invoices already added stay in
                        ' InvoicesRef when the exception leaves the method.
                        InvoicesRef.Add(InvoiceRef)
                    Loop
                    reader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "The stored procedure Billing_InvoicesGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoicesGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "The stored procedure Billing_InvoicesGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_TaxBandsGet"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Invoices for Account Id {0}): {1}", AccountId, ex.StackTrace)
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return result
        End Function 'GetInvoices

        ''' <summary>
        ''' Same flow as GetInvoices but reads from Billing_InvoicesUnpaidGet, appending its rows to
        ''' InvoicesRef, which must already exist. Its log entries use the method name GetInvoices,
        ''' so they appear alongside those written by GetInvoices.
        ''' </summary>
        Friend Function GetUnpaidInvoices(AccountId As Integer, _
                                    SortOrder As Byte, _
                                    DueDate As Long, _
                                    ByRef InvoicesRef As InvoiceCollection) As Result
            ' Declare us a result object.
            Dim result As New Result

            ' Create a new connection object.
            Dim conn As New SqlConnection()
            Dim reader As System.Data.IDataReader = Nothing
            Dim InvoiceRef As Invoice = Nothing
            Dim rc As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "Attempting to retrieve Invoices from the database.")

            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", String.Format("Executing stored procedure Billing_InvoicesGet with parameters (@AccountId: {0}, @SortOrder: {1}, @DueDate: {2}).", AccountId, SortOrder, DueDate))

                ' This wrapper call is the one step that differs from GetInvoices; the parameters
                ' and the row mapping are the same.
                rc = BillingDB.Billing_InvoicesUnpaidGet(conn, AccountId, SortOrder, DueDate, reader)

                If rc = 0 Then
                    ' Each row must carry every column named below, since reading a column name
                    ' the reader does not have throws.
                    Do While reader.Read() = True
                        InvoiceRef = New Invoice( _
                            CType(reader("InvoiceId"), Integer), _
                            CType(reader("AccountId"), Integer), _
                            CType(reader("InvoiceReferenceNumber"), Integer), _
                            CType(reader("InvoiceReferenceText"), String), _
                            New Date(CType(reader("DueDate"), Long), DateTimeKind.Utc), _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            CType(reader("GrossAmount"), Decimal), _
                            CType(reader("DiscountPercentage"), Decimal), _
                            CType(reader("PromotionCode"), String), _
                            CType(reader("PromotionAccountId"), Integer), _
                            CType(reader("PromotionAmount"), Decimal), _
                            CType(reader("PromotionPercentage"), Decimal), _
                            CType(reader("TaxApplies"), Boolean), _
                            CType(reader("TaxBandName"), String), _
                            CType(reader("TaxRate"), Decimal), _
                            CType(reader("IsPaid"), Boolean), _
                            New Date(CType(reader("LastPaymentReminderDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' The collection is appended to, not replaced, so earlier contents stay in
                        ' front of these rows.
                        InvoicesRef.Add(InvoiceRef)
                    Loop
                    reader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "The stored procedure Billing_InvoicesGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoicesGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "The stored procedure Billing_InvoicesGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_TaxBandsGet"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Invoices for Account Id {0}): {1}", AccountId, ex.StackTrace)
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return result
        End Function 'GetUnpaidInvoices

        ''' <summary>
        ''' Loads the plan transaction debits of the given invoice and appends them to
        ''' TransactionDebitsRef, linking each to the invoice with SetParent. InvoiceRef must not be
        ''' Nothing and should carry its database InvoiceId, because that id is the only filter sent
        ''' to the procedure; an invoice fresh from Create has -1 here. Neither ByRef parameter is
        ''' replaced: only the collection's contents and each debit's parent change.
        ''' </summary>
        Friend Function GetPlanDebits(ByRef InvoiceRef As Invoice, ByRef TransactionDebitsRef As TransactionDebitCollection) As Result
            ' Declare us a result object.
            Dim result As New Result

            ' Create a new connection object.
            Dim conn As New SqlConnection()
            Dim reader As System.Data.IDataReader = Nothing
            Dim transactionDebitRef As PlanTransactionDebit = Nothing
            Dim rc As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPlanDebits", "Attempting to retrieve all Invoice Plan Debits from the database.")

            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPlanDebits", String.Format("Executing stored procedure Billing_InvoicePlanTransactionDebitsGet with parameters (@InvoiceId: {0}).", InvoiceRef.InvoiceId))

                ' InvoiceRef.InvoiceId is also read in the log and error messages, so InvoiceRef
                ' must be set before this method is called.
                rc = BillingDB.Billing_InvoicePlanTransactionDebitsGet(conn, InvoiceRef.InvoiceId, reader)

                If rc = 0 Then
                    Do While reader.Read() = True
                        ' RecurringFee is cast to Integer and then widened to Decimal, so the
                        ' column must hold a value CType can turn into an Integer; a stored 12
                        ' becomes 12D. RecurrenceType and Status are cast straight to their enums,
                        ' which accepts any integer even when no member has that value.
                        transactionDebitRef = New PlanTransactionDebit( _
                                CType(reader("DebitId"), Integer), _
                                CType(reader("InvoiceId"), Integer), _
                                CType(reader("PlanId"), Integer), _
                                CType(reader("PackageId"), Integer), _
                                CType(reader("Name"), String), _
                                CType(reader("OnlineServiceTypeCode"), Integer), _
                                CType(reader("Recurrence"), Integer), _
                                CType(reader("RecurrenceType"), CostIntervalTypeEnum), _
                                New Decimal(CType(reader("RecurringFee"), Integer)), _
                                CType(reader("RecurringTransactionId"), Integer), _
                                CType(reader("Description"), String), _
                                CType(reader("Status"), TransactionDebitStatusEnum), _
                                CType(reader("NetAmount"), Decimal), _
                                CType(reader("TaxAmount"), Decimal), _
                                CType(reader("PromotionAmount"), Decimal), _
                                CType(reader("GrossAmount"), Decimal), _
                                CType(reader("TaxPercentage"), Decimal), _
                                CType(reader("PromotionPercentage"), Decimal), _
                                CType(reader("PromotionCode"), String), _
                                CType(reader("AccountId"), Integer), _
                                CType(reader("Quantity"), Integer), _
                                CType(reader("CostId"), Integer), _
                                New Date(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                                New Date(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' SetParent runs before Add so the debit already points at its invoice
                        ' when it enters the shared collection.
                        transactionDebitRef.SetParent(InvoiceRef)
                        ' When called from GetDebits, this collection already holds the debits
                        ' from TransactionDebitEngine, so plan debits follow them.
                        TransactionDebitsRef.Add(transactionDebitRef)
                    Loop
                    reader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPlanDebits", "The stored procedure Billing_InvoicePlanTransactionDebitsGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoicePlanTransactionDebitsGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPlanDebits", "The stored procedure Billing_InvoicePlanTransactionDebitsGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoicePlanTransactionDebitsGet"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPlanDebits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' The message includes the invoice id so the failing invoice can be identified
                ' from the Result alone.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plan Transaction Debit's for Invoice Id: {0}: {1}", InvoiceRef.InvoiceId, ex.StackTrace)
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return result
        End Function 'GetPlanDebits

        ''' <summary>
        ''' Same pattern as GetPlanDebits for extra-feature debits from
        ''' Billing_InvoiceExtraFeatureTransactionDebitsGet. Each row also carries
        ''' PlanTransactionDebitId and PackageExtraFeatureId, which are passed to the debit as read;
        ''' nothing here checks that the referenced plan debit is in the collection.
        ''' </summary>
        Friend Function GetExtraFeatureDebits(ByRef InvoiceRef As Invoice, ByRef TransactionDebitsRef As TransactionDebitCollection) As Result
            ' Declare us a result object.
            Dim result As New Result

            ' Create a new connection object.
            Dim conn As New SqlConnection()
            Dim reader As System.Data.IDataReader = Nothing
            Dim transactionDebitRef As ExtraFeatureTransactionDebit = Nothing
            Dim rc As Integer

            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureDebits", String.Format("Executing stored procedure Billing_InvoiceExtraFeatureTransactionDebitsGet with parameters (@InvoiceId: {0}).", InvoiceRef.InvoiceId))

                ' The debit type is decided by which procedure is called rather than by any
                ' column, so every row from this call becomes an ExtraFeatureTransactionDebit.
                rc = BillingDB.Billing_InvoiceExtraFeatureTransactionDebitsGet(conn, InvoiceRef.InvoiceId, reader)

                If rc = 0 Then
                    Do While reader.Read() = True
                        ' The constructor order differs from the plan debit: ExtraFeatureId,
                        ' PackageExtraFeatureId and PlanTransactionDebitId come before PackageId,
                        ' and there is no Name or OnlineServiceTypeCode column.
                        transactionDebitRef = New ExtraFeatureTransactionDebit( _
                                CType(reader("DebitId"), Integer), _
                                CType(reader("InvoiceId"), Integer), _
                                CType(reader("ExtraFeatureId"), Integer), _
                                CType(reader("PackageExtraFeatureId"), Integer), _
                                CType(reader("PlanTransactionDebitId"), Integer), _
                                CType(reader("PackageId"), Integer), _
                                CType(reader("Recurrence"), Integer), _
                                CType(reader("RecurrenceType"), CostIntervalTypeEnum), _
                                New Decimal(CType(reader("RecurringFee"), Integer)), _
                                CType(reader("RecurringTransactionId"), Integer), _
                                CType(reader("Description"), String), _
                                CType(reader("Status"), TransactionDebitStatusEnum), _
                                CType(reader("NetAmount"), Decimal), _
                                CType(reader("TaxAmount"), Decimal), _
                                CType(reader("PromotionAmount"), Decimal), _
                                CType(reader("GrossAmount"), Decimal), _
                                CType(reader("TaxPercentage"), Decimal), _
                                CType(reader("PromotionPercentage"), Decimal), _
                                CType(reader("PromotionCode"), String), _
                                CType(reader("AccountId"), Integer), _
                                CType(reader("Quantity"), Integer), _
                                CType(reader("CostId"), Integer), _
                                New Date(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                                New Date(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        transactionDebitRef.SetParent(InvoiceRef)
                        ' Appended after whatever earlier loaders added, so within GetDebits the
                        ' order is generic, plan, then extra-feature debits.
                        TransactionDebitsRef.Add(transactionDebitRef)
                    Loop
                    reader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureDebits", "The stored procedure Billing_InvoiceExtraFeatureTransactionDebitsGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceExtraFeatureTransactionDebitsGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureDebits", "The stored procedure Billing_InvoiceExtraFeatureTransactionDebitsGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceExtraFeatureTransactionDebitsGet"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureDebits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Extra Feature Transaction Debit's for Invoice Id: {0}: {1}", InvoiceRef.InvoiceId, ex.StackTrace)
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return result
        End Function 'GetExtraFeatureDebits

        ''' <summary>
        ''' Loads domain registration debits for the invoice, parents them to InvoiceRef and appends
        ''' them to the shared collection. These rows have no recurrence, package or fee columns;
        ''' instead they carry the registration id, extension and period ids and a registration
        ''' type.
        ''' </summary>
        Friend Function GetDomainRegistrationDebits(ByRef InvoiceRef As Invoice, ByRef TransactionDebitsRef As TransactionDebitCollection) As Result
            ' Declare us a result object.
            Dim result As New Result

            ' Create a new connection object.
            Dim conn As New SqlConnection()
            Dim reader As System.Data.IDataReader = Nothing
            Dim transactionDebitRef As DomainRegistrationTransactionDebit = Nothing
            Dim rc As Integer

            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDomainRegistrationDebits", String.Format("Executing stored procedure Billing_InvoiceExtraFeatureTransactionDebitsGet with parameters (@InvoiceId: {0}).", InvoiceRef.InvoiceId))

                ' As with the other debit loaders, InvoiceRef.InvoiceId is the only value sent to
                ' the procedure.
                rc = BillingDB.Billing_InvoiceDomainRegistrationTransactionDebitsGet(conn, InvoiceRef.InvoiceId, reader)

                If rc = 0 Then
                    Do While reader.Read() = True
                        ' DomainRegistrationType is cast to DomainRegistrationTypeEnum without
                        ' range checking, so any stored number becomes an enum value.
                        transactionDebitRef = New DomainRegistrationTransactionDebit( _
                                CType(reader("DebitId"), Integer), _
                                CType(reader("InvoiceId"), Integer), _
                                CType(reader("DomainRegistrationId"), Integer), _
                                CType(reader("DomainRegistrationExtId"), Integer), _
                                CType(reader("DomainRegistrationExtPeriodId"), Integer), _
                                CType(reader("DomainRegistrationType"), DomainRegistrationTypeEnum), _
                                CType(reader("Description"), String), _
                                CType(reader("Status"), TransactionDebitStatusEnum), _
                                CType(reader("NetAmount"), Decimal), _
                                CType(reader("TaxAmount"), Decimal), _
                                CType(reader("PromotionAmount"), Decimal), _
                                CType(reader("GrossAmount"), Decimal), _
                                CType(reader("TaxPercentage"), Decimal), _
                                CType(reader("PromotionPercentage"), Decimal), _
                                CType(reader("PromotionCode"), String), _
                                CType(reader("AccountId"), Integer), _
                                CType(reader("Quantity"), Integer), _
                                CType(reader("CostId"), Integer), _
                                New Date(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                                New Date(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        transactionDebitRef.SetParent(InvoiceRef)
                        ' These debits end up last in the collection when called from GetDebits,
                        ' after the extra-feature debits.
                        TransactionDebitsRef.Add(transactionDebitRef)
                    Loop
                    reader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDomainRegistrationDebits", "The stored procedure Billing_InvoiceDomainRegistrationTransactionDebitsGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceDomainRegistrationTransactionDebitsGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDomainRegistrationDebits", "The stored procedure Billing_InvoiceDomainRegistrationTransactionDebitsGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceDomainRegistrationTransactionDebitsGet"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDomainRegistrationDebits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Domain Registration Transaction Debit's for Invoice Id: {0}: {1}", InvoiceRef.InvoiceId, ex.StackTrace)
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return result
        End Function 'GetDomainRegistrationDebits

        ''' <summary>
        ''' Fills TransactionDebitsRef with all debits of the invoice by calling four loaders in a
        ''' fixed order: TransactionDebitEngine.GetTransactionDebits, then plan, extra-feature and
        ''' domain registration debits. Each step runs only if the one before returned Success, and
        ''' all append to the same collection, so after a failure it holds whatever the earlier
        ''' steps added. The failing step's detailed Result is discarded; the caller gets a new
        ''' Result with message 6 on success or 7 on failure.
        ''' </summary>
        Friend Function GetDebits(ByRef InvoiceRef As Invoice, ByRef TransactionDebitsRef As TransactionDebitCollection) As Result
            Dim result As New Result

            ' Always holds the Result of the last step that ran, which is what the final status
            ' check tests.
            Dim tempResult As Result = Nothing


            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDebits", "Attempting to retrieve all Debits from the database.")

            ' The first loader belongs to TransactionDebitEngine; the other three are this class's
            ' own loaders.
            tempResult = TransactionDebitEngine.GetInstance.GetTransactionDebits(InvoiceRef, TransactionDebitsRef)

            If tempResult.Status = ResponseStatus.Success Then
                If tempResult.Status = ResponseStatus.Success Then
                    ' Calling through GetInstance reaches the same shared engine as Me, and the
                    ' class has no instance fields, so the choice has no effect on behaviour.
                    tempResult = GetInstance.GetPlanDebits(InvoiceRef, TransactionDebitsRef)
                    If tempResult.Status = ResponseStatus.Success Then
                        tempResult = GetInstance.GetExtraFeatureDebits(InvoiceRef, TransactionDebitsRef)
                        If tempResult.Status = ResponseStatus.Success Then
                            tempResult = GetInstance.GetDomainRegistrationDebits(InvoiceRef, TransactionDebitsRef)
                        End If
                    End If
                End If
            End If

            ' Example: if the plan step returns Failure, the extra-feature and domain steps are
            ' skipped, tempResult holds that Failure, and the method returns message 7.
            If tempResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDebits", String.Format("Successfully retrieved all Debits for Invoice Id {0}.", InvoiceRef.InvoiceId))
                result.SetResponse(ResponseStatus.Success, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDebits", String.Format("Failed to retrieve all Debits for Invoice Id {0}.", InvoiceRef.InvoiceId))
                result.SetResponse(ResponseStatus.Failure, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
            End If
            Return result
        End Function 'GetDebits


        ''' <summary>
        ''' Loads the vouchers linked to an invoice through Billing_InvoiceVouchersGet and appends
        ''' them to VouchersRef, which must already exist. It takes the invoice id as a plain
        ''' integer, so it can be called without an Invoice object; an id with no vouchers still
        ''' gives Success with the collection unchanged.
        ''' </summary>
        Friend Function GetVouchers(InvoiceId As Integer, ByRef VouchersRef As VoucherCollection) As Result

            Dim result As New Result
            Dim conn As New SqlConnection
            Dim reader As System.Data.IDataReader = Nothing
            Dim rc As Integer
            Dim VoucherRef As Voucher = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", "Attempting to retrieve Vouchers from the database.")

            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", String.Format("Executing stored procedure Billing_InvoiceVouchersGet with parameters (@InvoiceId: {0}).", InvoiceId))

                rc = BillingDB.Billing_InvoiceVouchersGet(conn, InvoiceId, reader)

                If rc = 0 Then
                    Do While reader.Read() = True
                        ' AvailableStartDate and AvailableEndDate are passed to the Voucher as raw
                        ' Long tick counts, whereas CreationDate and LastModifiedDate are
                        ' converted to UTC DateTime values before reaching the constructor.
                        VoucherRef = New Voucher(
                            CType(reader("VoucherCode"), String), _
                            CType(reader("AccountId"), Integer), _
                            CType(reader("Description"), String), _
                            CType(reader("MoneyWorth"), Decimal), _
                            CType(reader("PercentageWorth"), Decimal), _
                            CType(reader("IsEnabled"), Boolean), _
                            CType(reader("AvailableStartDate"), Long), _
                            CType(reader("AvailableEndDate"), Long), _
                            CType(reader("InvoiceIdUsed"), Integer), _
                            CType(reader("VoucherUsedTransactionCreditId"), Integer), _
                            New Date(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                            New Date(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' Vouchers are appended in the order the procedure returns them.
                        VouchersRef.Add(VoucherRef)
                    Loop
                    reader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", "The stored procedure Billing_InvoiceVouchersGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceVouchersGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", "The stored procedure Billing_InvoiceVouchersGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceVouchersGet"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Vouchers for Invoice Id {0}): {1}", InvoiceId, ex.StackTrace)
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return result
        End Function 'GetVouchers


#End Region 'Internal Functions

#Region " Friend Functions "
        ''' <summary>
        ''' Save Invoice data to the database.
        ''' </summary>
        ''' <param name="InvoiceRef">A referenceto the invoice to save.</param>
        ''' <returns>A result object.</returns>
        Friend Function Save(ByRef InvoiceRef As Invoice) As Result
            ' The result object.
            Dim result As New Result

            ' The SQL connection.
            Dim conn As New SqlConnection()

            ' The string builder used to log the method parameters.
            Dim sb As New StringBuilder()

            ' Used to hold the return code from the database.
            Dim rc As Integer
            ' These locals are handed to the BillingDB wrappers and read afterwards: invoiceId
            ' becomes the Result's integer after an insert and invoiceReferenceNumber is copied
            ' onto the invoice.
            Dim invoiceId As Integer
            Dim invoiceReferenceNumber As Integer
            Dim transactionId As Integer
            ' Placeholder text sent as the tax band name whenever the invoice's own TaxBandName is
            ' empty; the procedures receive this literal in that case.
            Dim TaxBandName As String = "!$%NULL%$!"

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Invoice data to the database.")

            ' Length is used as a Boolean, so any non-zero length counts as True: a band name of
            ' length 8 replaces the placeholder, an empty one keeps it. TaxBandName must not be
            ' Nothing, since reading Length on it would throw.
            If InvoiceRef.TaxBandName.Length Then
                TaxBandName = InvoiceRef.TaxBandName
            End If
            ' IsNew selects an insert through Billing_InvoiceAdd, otherwise IsDirty selects an
            ' update; an invoice that is neither skips the database and gets back a Result that
            ' was never given a response.
            If InvoiceRef.IsNew = True Then
                conn.ConnectionString = BillingData.GetInstance().GetConnStr()

                Try
                    ' The StringBuilder feeds only the Debug log line; the wrapper call below
                    ' passes its own, longer argument list.
                    sb.AppendFormat("(@AccountId: {0}, @DueDate: {1}, ", InvoiceRef.AccountId, InvoiceRef.DueDateUTC.Ticks)
                    sb.AppendFormat("@NetAmount: {0}, @TaxAmount: {1}, ", InvoiceRef.NetAmount, InvoiceRef.TaxAmount)
                    sb.AppendFormat("@DiscountAmount: {0}, @GrossAmount: {1}, ", InvoiceRef.DiscountAmount, InvoiceRef.GrossAmount)
                    sb.AppendFormat("@DiscountPercentage: {0}, @PromotionCode: {1}, ", InvoiceRef.DiscountPercentage, InvoiceRef.PromotionCode)
                    sb.AppendFormat("@PromotionAccountId: {0}, @IsPaid: {1}, ", InvoiceRef.PromotionAccountId, InvoiceRef.IsPaid)
                    sb.AppendFormat("@InvoiceReferenceText: {0}, CreationDate: {1})", InvoiceRef.ReferenceText, InvoiceRef.CreationDateUTC.Ticks)

                    ' Open the SqlConnection.
                    conn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_InvoiceAdd with parameters {0}.", sb.ToString()))


                    ' Call the stored procedure to insert a new invoice.
                    rc = BillingDB.Billing_InvoiceAdd(conn, InvoiceRef.AccountId, InvoiceRef.DueDateUTC.Ticks, InvoiceRef.NetAmount, InvoiceRef.TaxAmount, InvoiceRef.DiscountAmount, InvoiceRef.GrossAmount, InvoiceRef.DiscountPercentage, InvoiceRef.PromotionCode, InvoiceRef.PromotionAccountId, InvoiceRef.IsPaid, InvoiceRef.LastPaymentReminderDate.Ticks, InvoiceRef.ReferenceText, InvoiceRef.CreationDateUTC.Ticks, invoiceId, invoiceReferenceNumber, InvoiceRef.PromotionAmount, InvoiceRef.PromotionPercentage, InvoiceRef.TaxApplies, TaxBandName, InvoiceRef.TaxRate, transactionId)

                    ' On success the new id goes into the Result and the generated reference
                    ' number onto the object, then both flags are cleared so a second Save on the
                    ' same object makes no database call.
                    If rc = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The stored procedure Billing_InvoiceAdd executed successfully."))

                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceAdd"))

                        ' This method places the new id only in the Result; InvoiceRef.InvoiceId
                        ' is not assigned here.
                        result.SetInteger(invoiceId)

                        InvoiceRef.ReferenceNumber = invoiceReferenceNumber
                        InvoiceRef.IsNew = False
                        InvoiceRef.IsDirty = False
                    End If
                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_InvoiceAdd failed with the following exceptions...")
                    result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceAdd"))

                    Dim sqlError As SqlError
                    For Each sqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add an Invoice: {0}", ex.StackTrace)
                Finally
                    ' No reader is opened in Save, so only the connection needs cleanup.
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            ElseIf InvoiceRef.IsDirty = True Then
                conn.ConnectionString = BillingData.GetInstance().GetConnStr()

                Try
                    ' The update log lists a subset of the values the wrapper receives; the tax
                    ' and promotion values are passed but not logged.
                    sb.AppendFormat("(@InvoiceId: {0}, @AccountId: {1}, ", InvoiceRef.InvoiceId, InvoiceRef.AccountId)
                    sb.AppendFormat("@DueDate: {0}, @NetAmount: {1}, ", InvoiceRef.DueDateUTC.Ticks, InvoiceRef.NetAmount)
                    sb.AppendFormat("@TaxAmount: {0}, @DiscountAmount: {1}, ", InvoiceRef.TaxAmount, InvoiceRef.DiscountAmount)
                    sb.AppendFormat("@GrossAmount: {0} @DiscountPercentage: {1}, ", InvoiceRef.GrossAmount, InvoiceRef.DiscountPercentage)
                    sb.AppendFormat("@PromotionCode: {0} @PromotionAccountId: {1}, ", InvoiceRef.PromotionCode, InvoiceRef.PromotionAccountId)
                    sb.AppendFormat("@IsPaid: {0}, @LastModifiedDate: {1})", InvoiceRef.IsPaid, InvoiceRef.LastModifiedDateUTC.Ticks)

                    ' Open the SqlConnection.
                    conn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_InvoiceUpdate with parameters {0}.", sb.ToString()))

                    ' Call the stored procedure to update the invoice.
                    rc = BillingDB.Billing_InvoiceUpdate(conn, InvoiceRef.InvoiceId, InvoiceRef.AccountId, InvoiceRef.DueDateUTC.Ticks, InvoiceRef.NetAmount, InvoiceRef.TaxAmount, InvoiceRef.DiscountAmount, InvoiceRef.GrossAmount, InvoiceRef.DiscountPercentage, InvoiceRef.PromotionCode, InvoiceRef.PromotionAccountId, InvoiceRef.IsPaid, InvoiceRef.LastPaymentReminderDate.Ticks, InvoiceRef.LastModifiedDateUTC.Ticks, InvoiceRef.PromotionAmount, InvoiceRef.PromotionPercentage, InvoiceRef.TaxApplies, TaxBandName, InvoiceRef.TaxRate, transactionId)

                    ' A successful update reports the existing InvoiceId as the Result's integer,
                    ' so callers read the id the same way after an insert or an update.
                    If rc = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The stored procedure Billing_InvoiceUpdate executed successfully."))

                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceUpdate"))

                        result.SetInteger(InvoiceRef.InvoiceId)

                        ' IsNew is already False on this branch; clearing IsDirty is what stops
                        ' the same changes from being written again.
                        InvoiceRef.IsNew = False
                        InvoiceRef.IsDirty = False
                    End If
                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_InvoiceUpdate failed with the following exceptions...")
                    result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceUpdate"))

                    Dim sqlError As SqlError
                    For Each sqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update an Invoice: {0}", ex.StackTrace)
                Finally
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            End If
            ' If rc is non-zero on either branch, the flags stay as they were and the Result has
            ' no response set, so the next Save repeats the same insert or update.
            Return result
        End Function 'Save

        ''' <summary>
        ''' Delete Invoice data from the database.
        ''' </summary>
        ''' <param name="InvoiceRef">A reference to the invoice to delete.</param>
        ''' <returns>A result object.</returns>
        Friend Function Delete(ByRef InvoiceRef As Invoice) As Result
            ' The result object.
            Dim result As New Result

            ' The SQL connection.
            Dim conn As New SqlConnection()

            ' Used to hold the return code from the database.
            Dim rc As Integer

            ' Deletes the invoice row using only InvoiceRef.InvoiceId; the Invoice object itself
            ' is not modified, so its IsNew and IsDirty flags keep their values after deletion.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Invoice from the database.")

            conn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                ' Open the SqlConnection.
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_InvoiceDelete with parameters (@InvoiceId: {0}).", InvoiceRef.InvoiceId))

                ' Nothing is passed as the wrapper's third argument, so no value is read back from
                ' it.
                rc = BillingDB.Billing_InvoiceDelete(conn, InvoiceRef.InvoiceId, Nothing)

                If rc = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The stored procedure Billing_InvoiceDelete executed successfully."))

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceDelete"))

                    ' The deleted id is returned as the Result's integer, matching how Save
                    ' reports the id it touched.
                    result.SetInteger(InvoiceRef.InvoiceId)
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_InvoiceDelete failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename=Billing_InvoiceDelete"))

                Dim sqlError As SqlError
                For Each sqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' As elsewhere, only SqlException is caught; any other exception leaves the method
                ' after the connection cleanup in Finally.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Invoice: {0}", ex.StackTrace)
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return result
        End Function 'Delete
#End Region 'Friend Functions

    End Class 'InvoiceEngine
#End Region 'Class Definition

End Namespace 'SOLTAVIK.Helm.Core.Billing
