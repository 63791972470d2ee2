' Creates, reads, updates, deletes and marks as affiliated transaction debit rows by calling
' stored-procedure wrappers from the billing data layer. Each outcome is turned into a Result
' object rather than thrown. A single shared engine is handed out through GetInstance. Each data
' method opens its own SqlConnection from the billing connection string, runs one procedure, and
' closes the connection in a Finally block. The two Create overloads build a TransactionDebit and
' hand persistence to its own Save method, while this engine's Save picks an insert when IsNew is
' set and an update when IsDirty is set. Readers rebuild TransactionDebit objects row by row,
' converting stored tick counts back into UTC DateTime values.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Core.Billing.BillingDB
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' Sealed and given a private constructor, so GetInstance is the only way to obtain an engine;
    ''' the class keeps no per-call state, so one shared instance serves every caller.
    ''' </summary>
    Friend NotInheritable Class TransactionDebitEngine

#Region " Class Variables "
        ''' <summary>
        ''' Filled by GetInstance on its first call and reused by every later call.
        ''' </summary>
        Private Shared _engine As TransactionDebitEngine

        ''' <summary>
        ''' Passed as the class argument of every Log call so entries from this engine can be
        ''' grouped together.
        ''' </summary>
        Private Const ClassName As String = "TransactionDebitEngine"
#End Region

#Region " Constructors and Initializers "
        ''' <summary>
        ''' Private so that instances come only from GetInstance.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' Returns the shared engine, constructing it only when the field is still Nothing; later
        ''' calls return the same object, so the constructor's debug entry is written once.
        ''' </summary>
        Friend Shared Function GetInstance() As TransactionDebitEngine
            If _engine Is Nothing Then
                _engine = New TransactionDebitEngine
            End If
            Return _engine
        End Function
#End Region

#Region " Methods "
        ''' <summary>
        ''' Builds a new debit tied to an in-memory Invoice and persists it. Net and tax amounts
        ''' start at zero, AccountId is set to the void integer marker, and the promotion values
        ''' fill the constructor's discount positions. TransactionDebitRef is replaced with the new
        ''' object before saving, so the caller receives it even when the save fails.
        ''' </summary>
        Friend Function Create(ByRef InvoiceRef As Invoice, ByVal Description As String, ByVal Status As TransactionDebitStatusEnum, ByVal GrossAmount As Decimal, ByVal TaxPercentage As Decimal, ByVal Quantity As Integer, ByVal CostId As Integer, ByVal PromotionCode As String, ByVal PromotionAmount As Decimal, ByVal PromotionPercentage As Decimal, ByRef TransactionDebitRef As TransactionDebit) As Result

            ' One UtcNow reading feeds both the creation and the last-modified time, so a freshly
            ' created debit has identical timestamps.
            Dim NowUTC As DateTime = DateTime.UtcNow
            Dim outcome As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Transaction Debit.")
            ' Unlike the data methods below, this Try catches every Exception, so a failure while
            ' constructing the debit or inside Save comes back as a failure Result instead of
            ' being thrown.
            Try
                'Create the custom object
                TransactionDebitRef = New TransactionDebit(-1, InvoiceRef.InvoiceId, Description, Status, Decimal.Zero, Decimal.Zero, PromotionAmount, GrossAmount, TaxPercentage, PromotionPercentage, PromotionCode, Structures.VoidValue.VoidInteger, Quantity, CostId, NowUTC, NowUTC)
                ' Links the debit to the invoice object it was built from; the id-based overload
                ' below has no Invoice object and does not do this.
                TransactionDebitRef.SetParent(InvoiceRef)

                'Attempt to save the data into the DB.
                outcome = TransactionDebitRef.Save()

                'Log/Modify the result object
                If outcome.Status = ResponseStatus.Success Then
                    ' On success the Result from Save is returned unchanged; this entry only adds
                    ' the new debit id and invoice id to the debug log.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Transaction Debit Id {0} for Invoice Id {1}.", TransactionDebitRef.DebitId, TransactionDebitRef.InvoiceId))
                Else
                    'We don't need to do anything here, TransactionDebitRef.Save() already logged the error appropriately.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Transaction Debit for Invoice Id {0}.", InvoiceRef.InvoiceId))
                End If

                ' Save's own Result is returned on both success and failure, so failure details
                ' come from Save rather than from this method.
                Return outcome

            Catch ex As Exception
                'Log
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Transaction Debit.", ex.Message))

                'Build Return object
                outcome = New Result
                ' Exception failures carry the same identifier string used throughout this engine
                ' together with the Generic component area.
                outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic)
                ' The stack trace goes into AdvancedErrors for diagnostics, while the log entry
                ' above records only the message.
                outcome.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Transaction Debit: {0}.", ex.StackTrace)

                'Return the response
                Return outcome
            End Try

        End Function


        ''' <summary>
        ''' Builds a debit from fully specified values, including net amount, tax amount and
        ''' account, and saves it. No parent invoice is attached, so only InvoiceId links it to an
        ''' invoice. DiscountAmount and DiscountPercentage fill the same constructor positions that
        ''' the Invoice-based overload fills with the promotion values. Logging, exception handling
        ''' and return otherwise behave as in that overload.
        ''' </summary>
        Friend Function Create(ByVal InvoiceId As Integer, ByVal Description As String, ByVal Status As TransactionDebitStatusEnum, ByVal NetAmount As Decimal, ByVal TaxAmount As Decimal, ByVal DiscountAmount As Decimal, ByVal GrossAmount As Decimal, ByVal TaxPercentage As Decimal, ByVal DiscountPercentage As Decimal, ByVal PromotionCode As String, ByVal AccountId As Integer, ByVal Quantity As Integer, ByVal CostId As Integer, ByRef TransactionDebitRef As TransactionDebit) As Result

            ' Same single timestamp for creation and last modification as in the Invoice-based
            ' overload.
            Dim NowUTC As DateTime = DateTime.UtcNow
            Dim outcome As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Transaction Debit.")
            Try
                'Create the custom object
                TransactionDebitRef = New TransactionDebit(-1, InvoiceId, Description, Status, NetAmount, TaxAmount, DiscountAmount, GrossAmount, TaxPercentage, DiscountPercentage, PromotionCode, AccountId, Quantity, CostId, NowUTC, NowUTC)

                'Attempt to save the data into the DB.
                outcome = TransactionDebitRef.Save()

                'Log/Modify the result object
                If outcome.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Transaction Debit Id {0} for Invoice Id {1}.", TransactionDebitRef.DebitId, TransactionDebitRef.InvoiceId))
                Else
                    'We don't need to do anything here, TransactionDebitRef.Save() already logged the error appropriately.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Transaction Debit for Invoice Id {0}.", InvoiceId))
                End If

                ' As in the other overload, the Result from Save is passed straight back.
                Return outcome

            Catch ex As Exception
                'Log
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Transaction Debit.", ex.Message))

                'Build Return object
                outcome = New Result
                outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic)
                outcome.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Transaction Debit: {0}.", ex.StackTrace)

                'Return the response
                Return outcome
            End Try

        End Function


        ''' <summary>
        ''' Loads one debit by id into TransactionDebitRef. When the procedure returns 0 and a row
        ''' exists, a new object replaces the reference. When no row comes back, the reference is
        ''' left as passed in and the success response is still set, so callers need to check the
        ''' reference as well as the status. A non-zero status leaves the Result with no response
        ''' set. Only SqlException is caught; other exceptions leave the method after the Finally
        ''' block has released the reader and connection.
        ''' </summary>
        Friend Function GetTransactionDebit(ByVal DebitId As Integer, ByRef TransactionDebitRef As TransactionDebit) As Result

            ' Starts without a response; only the status-zero path or the SqlException handler
            ' sets one.
            Dim outcome As New Result
            Dim cnn As New SqlConnection
            ' Stays Nothing until the wrapper assigns it, which is why the Finally block checks it
            ' before disposing.
            Dim reader As IDataReader = Nothing
            Dim Status As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "Attempting to retrieve a Transaction Debit from the database.")

            'Get a connection string
            cnn.ConnectionString = BillingData.GetInstance().GetConnStr

            'Get a new DB connection and try to retrieve the data from the DB.
            Try

                'Open the connection and create the reader.
                cnn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", String.Format("Executing stored procedure Billing_TransactiondebitGet with parameters (@DebitId: {0}).", DebitId))
                ' The wrapper returns an integer status and assigns the reader it opened; 0 is the
                ' only value treated as success.
                Status = Billing_TransactionDebitGet(cnn, DebitId, reader)

                'Check the response status
                If Status = 0 Then
                    'Create the custom Transaction Debit object.
                    If reader.Read() Then
                        ' Column values are cast directly, so a DBNull in any column raises an
                        ' InvalidCastException, which the SqlException handler does not catch.
                        ' Dates are stored as tick counts of 100 nanoseconds since
                        ' DateTime.MinValue, so a stored 10,000,000 becomes one second past
                        ' MinValue, tagged as UTC. Status arrives as a Byte.
                        TransactionDebitRef = New TransactionDebit(CType(reader("DebitId"), Integer), CType(reader("InvoiceId"), Integer), CType(reader("Description"), String), CType(reader("Status"), Byte), CType(reader("NetAmount"), Decimal), CType(reader("TaxAmount"), Decimal), CType(reader("PromotionAmount"), Decimal), CType(reader("GrossAmount"), Decimal), CType(reader("TaxPercentage"), Decimal), CType(reader("PomotionPercentage"), Decimal), CType(reader("PromotionCode"), String), CType(reader("AccountId"), Integer), CType(reader("Quantity"), Integer), CType(reader("CostId"), Integer), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                    End If

                    'Close the reader.
                    reader.Close()

                    'Log
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "The stored procedure Billing_TransactionDebitGet executed successfully.")

                    'Build Success Message
                    outcome.SetResponse(ResponseStatus.Success, MessageType.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitGet")
                End If


            Catch ex As SqlException
                Dim sqlErr As SqlError

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "The stored procedure Billing_TransactionDebitGet failed with the following exceptions...")
                outcome.SetResponse(ResponseStatus.Failure, MessageType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitGet")

                ' A SqlException can carry several SqlError entries; each one is logged separately
                ' with its procedure name and error number.
                For Each sqlErr In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next
                ' AdvancedErrors records the requested id with the stack trace, while the
                ' individual SQL errors go only to the log above.
                outcome.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Transaction Debit Id: {0}: {1}", DebitId, ex.StackTrace)

            Finally
                ' The reader is disposed even when reading threw, but only if the wrapper got far
                ' enough to assign it.
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                ' The connection is closed and disposed here when it is open, including after an
                ' exception.
                If cnn.State = ConnectionState.Open Then
                    cnn.Close()
                    cnn.Dispose()
                End If

            End Try

            ' There is a single exit point, so the Finally cleanup has already run before the
            ' Result is handed back.
            Return outcome

        End Function


        ''' <summary>
        ''' Appends every debit the procedure returns for InvoiceRef's invoice to
        ''' TransactionDebitsRef, which must already exist. The collection is not cleared first, so
        ''' items already in it stay. If no rows come back, the collection is unchanged and success
        ''' is still reported. A non-zero status leaves the Result with no response set.
        ''' </summary>
        Friend Function GetTransactionDebits(ByRef InvoiceRef As Invoice, ByRef TransactionDebitsRef As TransactionDebitCollection) As Result

            Dim outcome As New Result
            Dim cnn As New SqlConnection
            Dim reader As IDataReader = Nothing
            Dim status As Integer
            ' Reused for each row; every iteration assigns a new object, so each entry added to
            ' the collection is distinct.
            Dim tmpDebit As TransactionDebit = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "Attempting to retrieve Transaction Debits from the database.")

            'Get a connection string
            cnn.ConnectionString = BillingData.GetInstance().GetConnStr

            'Get a new DB connection and try to retrieve the data from the DB.
            Try

                'Open the connection and create the reader.
                cnn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", String.Format("Executing stored procedure Billing_TransactionDebitsGet with parameters (@InvoiceId: {0}).", InvoiceRef.InvoiceId))
                ' The invoice id is read from InvoiceRef, so InvoiceRef must not be Nothing.
                status = Billing_TransactionDebitsGet(cnn, InvoiceRef.InvoiceId, reader)

                'Check the response status
                If status = 0 Then
                    'Create the custom Transaction Debit's.
                    While reader.Read()
                        ' Uses the same column mapping and tick-to-UTC conversion as
                        ' GetTransactionDebit. For example, three rows for an invoice add three
                        ' debits in the order the reader returns them.
                        tmpDebit = New TransactionDebit(CType(reader("DebitId"), Integer), CType(reader("InvoiceId"), Integer), CType(reader("Description"), String), CType(reader("Status"), Byte), CType(reader("NetAmount"), Decimal), CType(reader("TaxAmount"), Decimal), CType(reader("PromotionAmount"), Decimal), CType(reader("GrossAmount"), Decimal), CType(reader("TaxPercentage"), Decimal), CType(reader("PromotionPercentage"), Decimal), CType(reader("PromotionCode"), String), CType(reader("AccountId"), Integer), CType(reader("Quantity"), Integer), CType(reader("CostId"), Integer), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' The parent is set before the debit enters the collection, so every debit
                        ' added here already points back to InvoiceRef.
                        tmpDebit.SetParent(InvoiceRef)
                        TransactionDebitsRef.Add(tmpDebit)
                    End While

                    'Close the reader.
                    reader.Close()

                    'Log
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "The stored procedure Billing_TransactionDebitsGet executed successfully.")

                    'Build Success Message
                    outcome.SetResponse(ResponseStatus.Success, MessageType.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitsGet")
                End If

            Catch ex As SqlException
                Dim sqlErr As SqlError

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "The stored procedure Billing_TransactionDebitsGet failed with the following exceptions...")
                outcome.SetResponse(ResponseStatus.Failure, MessageType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitsGet")

                For Each sqlErr In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next
                ' Includes the invoice id so the failed lookup can be matched to its invoice.
                outcome.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Transaction Debit's for Invoice Id: {0}: {1}", InvoiceRef.InvoiceId, ex.StackTrace)

            Finally
                ' Disposal runs even when an exception interrupted the read loop.
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                If cnn.State = ConnectionState.Open Then
                    cnn.Close()
                    cnn.Dispose()
                End If

            End Try

            ' Items added before an exception stay in the caller's collection, because nothing
            ' removes them on failure.
            Return outcome

        End Function


        ''' <summary>
        ''' Persists a debit, choosing the insert procedure when IsNew is set and otherwise the
        ''' update procedure when IsDirty is set; IsNew wins when both flags are set. A debit that
        ''' is neither new nor dirty causes no database call and gets back a Result with no response
        ''' set. On success the Result carries an integer: the id produced by the insert, or the
        ''' existing DebitId after an update. Only SqlException is caught.
        ''' </summary>
        Friend Function Save(ByRef TransactionDebitRef As TransactionDebit) As Result

            Dim outcome As New Result
            Dim cnn As New SqlConnection
            ' Builds a readable copy of the parameters for the debug log only; it is never sent to
            ' the database.
            Dim paramInfo As StringBuilder = New StringBuilder
            Dim status As Integer
            ' Receives the id generated by the insert procedure; it is handed out through the
            ' Result rather than written into the debit here.
            Dim newId As Integer
            Dim rowCount As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Transaction Debit data to the database.")

            ' Each branch fetches its own connection string, so nothing is opened when neither
            ' flag is set.
            If TransactionDebitRef.IsNew Then
                'Get a connection string
                cnn.ConnectionString = BillingData.GetInstance().GetConnStr

                'Get a new DB connection and try to insert the data into the DB.
                Try
                    ' The log labels follow the procedure's parameter names, so the promotion
                    ' amount and percentage appear as @DiscountAmount and @DiscountPercentage.
                    paramInfo.AppendFormat("(@InvoiceId: {0}, @Description: {1}, ", TransactionDebitRef.InvoiceId, TransactionDebitRef.Description)
                    paramInfo.AppendFormat("@Status: {0}, @NetAmount: {1}, ", TransactionDebitRef.Status, TransactionDebitRef.NetAmount)
                    paramInfo.AppendFormat("@TaxAmount: {0}, @DiscountAmount: {1}, ", TransactionDebitRef.TaxAmount, TransactionDebitRef.PromotionAmount)
                    paramInfo.AppendFormat("@GrossAmount: {0}, @TaxPercentage: {1}, ", TransactionDebitRef.GrossAmount, TransactionDebitRef.TaxPercentage)
                    paramInfo.AppendFormat("@DiscountPercentage: {0}, @PromotionCode: {1}, ", TransactionDebitRef.PromotionPercentage, TransactionDebitRef.PromotionCode)
                    paramInfo.AppendFormat("@AccountId: {0}, @Quantity : {1}, ", TransactionDebitRef.AccountId, TransactionDebitRef.Quantity)
                    ' Creation time is logged as ticks, the same form in which it is stored.
                    paramInfo.AppendFormat("@CreationDate: {0})", TransactionDebitRef.CreationDateUTC.Ticks)

                    cnn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TransactionDebitAdd with parameters {0}.", paramInfo.ToString))
                    ' CreationDateUTC is sent as a Long tick count, the same form the read methods
                    ' turn back into a UTC DateTime; no last-modified value is passed on insert.
                    status = Billing_TransactionDebitAdd(cnn, TransactionDebitRef.InvoiceId, TransactionDebitRef.Description, TransactionDebitRef.Status, TransactionDebitRef.NetAmount, TransactionDebitRef.TaxAmount, TransactionDebitRef.PromotionAmount, TransactionDebitRef.GrossAmount, TransactionDebitRef.TaxPercentage, TransactionDebitRef.PromotionPercentage, TransactionDebitRef.PromotionCode, TransactionDebitRef.AccountId, TransactionDebitRef.Quantity, TransactionDebitRef.CostId, TransactionDebitRef.CreationDateUTC.Ticks, newId, rowCount)

                    'Check the response status
                    If status = 0 Then
                        'Log
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TransactionDebitAdd executed successfully.")

                        'Build Success Message
                        outcome.SetResponse(ResponseStatus.Success, MessageType.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitAdd")
                        ' Hands the new id to the caller through the Result's integer slot.
                        outcome.SetInteger(newId)

                        ' Flags are cleared only when the object's type is exactly
                        ' TransactionDebit; an instance of a derived type keeps IsNew and IsDirty
                        ' as they were.
                        If TransactionDebitRef.GetType Is GetType(TransactionDebit) Then
                            TransactionDebitRef.IsNew = False
                            TransactionDebitRef.IsDirty = False
                        End If
                    End If

                Catch ex As SqlException
                    Dim sqlErr As SqlError
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TransactionDebitAdd failed with the following exceptions...")
                    outcome.SetResponse(ResponseStatus.Failure, MessageType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitAdd")

                    For Each sqlErr In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                    Next
                    ' Unlike the read methods, this message carries no id, because a new debit has
                    ' none yet.
                    outcome.AdvancedErrors = String.Format("An exception occurred while attempting to add a Transaction Debit: {0}", ex.StackTrace)

                Finally
                    ' Runs on success, on a handled SqlException, and when any other exception
                    ' propagates out of the Try.
                    If cnn.State = ConnectionState.Open Then
                        cnn.Close()
                        cnn.Dispose()
                    End If
                End Try


            ElseIf TransactionDebitRef.IsDirty Then
                'Get a connection string
                cnn.ConnectionString = BillingData.GetInstance().GetConnStr

                'Get a new DB connection and try to update the data in the DB.
                Try
                    ' The update log adds DebitId and the last-modified ticks, and leaves out the
                    ' creation time.
                    paramInfo.AppendFormat("(@DebitId: {0}, @InvoiceId: {1}, ", TransactionDebitRef.DebitId, TransactionDebitRef.InvoiceId)
                    paramInfo.AppendFormat("@Description: {0}, @Status: {1}, ", TransactionDebitRef.Description, TransactionDebitRef.Status)
                    paramInfo.AppendFormat("@NetAmount: {0}, @TaxAmount: {1}, ", TransactionDebitRef.NetAmount, TransactionDebitRef.TaxAmount)
                    paramInfo.AppendFormat("@DiscountAmount: {0}, @GrossAmount: {1}, ", TransactionDebitRef.PromotionAmount, TransactionDebitRef.GrossAmount)
                    paramInfo.AppendFormat("@TaxPercentage: {0}, @DiscountPercentage: {1}, ", TransactionDebitRef.TaxPercentage, TransactionDebitRef.PromotionPercentage)
                    paramInfo.AppendFormat("@PromotionCode: {0}, @AccountId: {1}, ", TransactionDebitRef.PromotionCode, TransactionDebitRef.AccountId)
                    paramInfo.AppendFormat("@Quantity: {0}, @LastModifiedDate: {1})", TransactionDebitRef.Quantity, TransactionDebitRef.LastModifiedDateUTC.Ticks)

                    cnn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TransactionDebitUpdate with parameters {0}.", paramInfo.ToString))
                    ' DebitId selects the row to change. LastModifiedDateUTC is sent as it
                    ' currently stands on the object, so it is not refreshed here. The creation
                    ' time is not resent.
                    status = Billing_TransactionDebitUpdate(cnn, TransactionDebitRef.DebitId, TransactionDebitRef.InvoiceId, TransactionDebitRef.Description, TransactionDebitRef.Status, TransactionDebitRef.NetAmount, TransactionDebitRef.TaxAmount, TransactionDebitRef.PromotionAmount, TransactionDebitRef.GrossAmount, TransactionDebitRef.TaxPercentage, TransactionDebitRef.PromotionPercentage, TransactionDebitRef.PromotionCode, TransactionDebitRef.AccountId, TransactionDebitRef.Quantity, TransactionDebitRef.CostId, TransactionDebitRef.LastModifiedDateUTC.Ticks, rowCount)


                    'Check the response status
                    If status = 0 Then
                        'Log
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TransactionDebitUpdate executed successfully.")

                        'Build Success Message
                        outcome.SetResponse(ResponseStatus.Success, MessageType.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitUpdate")
                        ' After an update the Result's integer is the existing DebitId, so callers
                        ' read an id the same way after either branch.
                        outcome.SetInteger(TransactionDebitRef.DebitId)

                        ' Same exact-type check as in the insert branch.
                        If TransactionDebitRef.GetType Is GetType(TransactionDebit) Then
                            TransactionDebitRef.IsNew = False
                            TransactionDebitRef.IsDirty = False
                        End If
                    End If

                Catch ex As SqlException
                    Dim sqlErr As SqlError
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TransactionDebitUpdate failed with the following exceptions...")
                    outcome.SetResponse(ResponseStatus.Failure, MessageType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitUpdate")

                    For Each sqlErr In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                    Next
                    outcome.AdvancedErrors = String.Format("An exception occurred while attempting to update a Transaction Debit: {0}", ex.StackTrace)

                Finally
                    If cnn.State = ConnectionState.Open Then
                        cnn.Close()
                        cnn.Dispose()
                    End If
                End Try

            End If

            ' Reached by all three paths, including the no-op case where neither flag is set.
            Return outcome

        End Function


        ''' <summary>
        ''' Removes the row whose id is TransactionDebitRef.DebitId. Success is reported whenever
        ''' the procedure returns status 0, whatever row count it fills in. The in-memory object,
        ''' including its IsNew and IsDirty flags, is not modified. Only SqlException is caught.
        ''' </summary>
        Friend Function Delete(ByRef TransactionDebitRef As TransactionDebit) As Result

            Dim outcome As New Result
            Dim cnn As New SqlConnection
            Dim status As Integer
            Dim rowCount As Integer
            ' Declared up front as the loop variable for the error loop in the handler.
            Dim innerError As SqlError

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Transaction Debit from the database.")

            'Get a connection string
            cnn.ConnectionString = BillingData.GetInstance().GetConnStr

            'Get a new DB connection and try to delete the data from the DB.
            Try
                cnn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_TransactionDebitDelete with parameters (@DebitId: {0}).", TransactionDebitRef.DebitId))
                ' Only DebitId is read from the object, so its other fields play no part in the
                ' delete.
                status = Billing_TransactionDebitDelete(cnn, TransactionDebitRef.DebitId, rowCount)

                'Check the response status
                If status = 0 Then
                    'Log
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TransactionDebitDelete executed successfully.")

                    'Build Success Message
                    outcome.SetResponse(ResponseStatus.Success, MessageType.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitDelete")
                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TransactionDebitDelete failed with the following exceptions...")
                outcome.SetResponse(ResponseStatus.Failure, MessageType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_TransactionDebitDelete")

                For Each innerError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", innerError.Procedure, innerError.Number, innerError.Message))
                Next
                ' The stack trace is stored without the debit id, which appears only in the
                ' earlier debug entry.
                outcome.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Transaction Debit: {0}", ex.StackTrace)

            Finally
                ' Closes and disposes the open connection, including after an exception.
                If cnn.State = ConnectionState.Open Then
                    cnn.Close()
                    cnn.Dispose()
                End If
            End Try

            Return outcome

        End Function


        ''' <summary>
        ''' Loads the debits returned by Billing_NotAffiliatedTransactionsGet for the account and
        ''' appends them to TransactionDebitsRef without clearing it. Unlike GetTransactionDebits,
        ''' no parent is set on these debits, so only their InvoiceId and AccountId fields tie them
        ''' to other objects. When no rows come back, the collection is unchanged and success is
        ''' still reported.
        ''' </summary>
        Friend Function GetNotAffiliatedTransactionDebits(ByRef AccountRef As Account, ByRef TransactionDebitsRef As TransactionDebitCollection) As Result

            Dim outcome As New Result
            Dim cnn As New SqlConnection
            Dim reader As IDataReader = Nothing
            Dim status As Integer
            Dim tmpDebit As TransactionDebit = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotAffiliatedTransactionDebits", "Attempting to retrieve not affiliated Transaction Debits from the database.")

            'Get a connection string
            cnn.ConnectionString = BillingData.GetInstance().GetConnStr

            'Get a new DB connection and try to retrieve the data from the DB.
            Try

                'Open the connection and create the reader.
                cnn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotAffiliatedTransactionDebits", String.Format("Executing stored procedure Billing_NotAffiliatedTransactionsGet with parameters (@AccountId: {0}).", AccountRef.AccountId))
                ' AccountRef must not be Nothing, since its AccountId is read for the call.
                status = Billing_NotAffiliatedTransactionsGet(cnn, AccountRef.AccountId, reader)

                'Check the response status
                If status = 0 Then
                    'Create the custom Transaction Debit's.
                    While reader.Read()
                        ' Uses the same column mapping and tick-to-UTC conversion as the
                        ' invoice-based reader.
                        tmpDebit = New TransactionDebit(CType(reader("DebitId"), Integer), CType(reader("InvoiceId"), Integer), CType(reader("Description"), String), CType(reader("Status"), Byte), CType(reader("NetAmount"), Decimal), CType(reader("TaxAmount"), Decimal), CType(reader("PromotionAmount"), Decimal), CType(reader("GrossAmount"), Decimal), CType(reader("TaxPercentage"), Decimal), CType(reader("PromotionPercentage"), Decimal), CType(reader("PromotionCode"), String), CType(reader("AccountId"), Integer), CType(reader("Quantity"), Integer), CType(reader("CostId"), Integer), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        TransactionDebitsRef.Add(tmpDebit)
                    End While

                    'Close the reader.
                    reader.Close()

                    'Log
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotAffiliatedTransactionDebits", "The stored procedure Billing_NotAffiliatedTransactionsGet executed successfully.")

                    'Build Success Message
                    outcome.SetResponse(ResponseStatus.Success, MessageType.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_NotAffiliatedTransactionsGet")
                End If

            Catch ex As SqlException
                Dim sqlErr As SqlError

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotAffiliatedTransactionDebits", "The stored procedure Billing_NotAffiliatedTransactionsGet failed with the following exceptions...")
                outcome.SetResponse(ResponseStatus.Failure, MessageType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_NotAffiliatedTransactionsGet")

                For Each sqlErr In ex.Errors
                    ' This handler logs each SqlError through ToString instead of its Message
                    ' property.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotAffiliatedTransactionDebits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.ToString))
                Next
                ' Exception.ToString gives the exception type, message and stack trace in one
                ' string, which is more than the stack-trace-only text stored by the other
                ' methods.
                outcome.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Not Affiliated Transaction Debit's for Account Id: {0}: {1}", AccountRef.AccountId, ex.ToString)

            Finally
                ' Disposes the reader only if the wrapper assigned one, even after an exception.
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                If cnn.State = ConnectionState.Open Then
                    cnn.Close()
                    cnn.Dispose()
                End If

            End Try

            Return outcome

        End Function


        ''' <summary>
        ''' Records the debit as affiliated by passing its DebitId to the
        ''' Billing_AffiliatedTransactionAdd wrapper. The wrapper returns only a status, so no id or
        ''' row count is reported, and success means status 0. The TransactionDebit object itself is
        ''' not modified. Non-SQL exceptions propagate after the connection has been closed.
        ''' </summary>
        Friend Function MarkAsAffiliated(ByRef TransactionDebitRef As TransactionDebit) As Result

            Dim outcome As New Result
            Dim cnn As New SqlConnection
            Dim status As Integer
            Dim innerError As SqlError

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "MarkAsAffiliated", "Attempting to mark a Transaction Debit as affiliated in database.")

            'Get a connection string
            cnn.ConnectionString = BillingData.GetInstance().GetConnStr

            'Get a new DB connection and try to insert the data into the DB.
            Try
                cnn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "MarkAsAffiliated", String.Format("Executing stored procedure Billing_AffiliatedTransactionsAdd with parameters (@DebitId: {0}).", TransactionDebitRef.DebitId))
                ' Only DebitId is sent, so the object's other fields play no part in this
                ' operation.
                status = Billing_AffiliatedTransactionAdd(cnn, TransactionDebitRef.DebitId)

                'Check the response status
                If status = 0 Then
                    'Log
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "MarkAsAffiliated", "The stored procedure Billing_AffiliatedTransactionsAdd executed successfully.")

                    'Build Success Message
                    outcome.SetResponse(ResponseStatus.Success, MessageType.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_AffiliatedTransactionsAdd")
                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "MarkAsAffiliated", "The stored procedure Billing_AffiliatedTransactionsAdd failed with the following exceptions...")
                outcome.SetResponse(ResponseStatus.Failure, MessageType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ComponentArea.Generic, "storedprocedurename=Billing_AffiliatedTransactionsAdd")

                For Each innerError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "MarkAsAffiliated", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", innerError.Procedure, innerError.Number, innerError.ToString))
                Next
                ' Uses Exception.ToString, so the stored text includes the exception type and
                ' message as well as the stack trace.
                outcome.AdvancedErrors = String.Format("An exception occurred while attempting to mark a Transaction Debit as affiliate: {0}", ex.ToString)

            Finally
                ' Closes and disposes the open connection on every path, as in the other data
                ' methods.
                If cnn.State = ConnectionState.Open Then
                    cnn.Close()
                    cnn.Dispose()
                End If
            End Try

            ' A non-zero status leaves the Result with no response set.
            Return outcome

        End Function
#End Region

    End Class

End Namespace
