' Persists extra-feature transaction debits through billing stored procedures, using one shared
' engine instance handed out by GetInstance. Create builds a new in-memory debit for an invoice,
' links it to that invoice and calls the debit's own Save. The two Get methods run a single-row or
' per-invoice procedure and rebuild debits from the reader columns, turning stored tick counts
' into UTC dates. Save chooses between add and update from the debit's IsNew and IsDirty flags and
' clears both on success, while Delete removes a row by DebitId and ExtraFeatureId. Each method
' that reaches the database opens its own connection, turns a SqlException into a Failure result
' with every SQL error logged, and returns a Result instead of throwing.
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Data.SqlClient

Namespace Billing
#Region " Extra Feature Transaction Debit Engine Class "
    ''' <summary>This class supports data persistence.</summary>
    Friend NotInheritable Class ExtraFeatureTransactionDebitEngine

#Region " Class Members "
        ' The name of this class.  Used by the logger.
        Const ClassName As String = "ExtraFeatureTransactionDebitEngine"
        ''' <summary>
        ''' The single shared instance, filled lazily by GetInstance on its first call and reused by
        ''' every later call.
        ''' </summary>
        Private Shared _engine As ExtraFeatureTransactionDebitEngine
#End Region

#Region " Constructor "
        ''' <summary>Create a new instance of the persistence engine.</summary>
        Private Sub New()
            ' The constructor is private, so GetInstance is the only way callers outside the class
            ' get an engine.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region " Instance Method "
        ''' <summary>Get an instance of this engine.</summary>
        Friend Shared Function GetInstance() As ExtraFeatureTransactionDebitEngine
            ' Check that it exists.
            If Not _engine Is Nothing Then Return _engine

            ' It doesn't exist, create it.
            _engine = New ExtraFeatureTransactionDebitEngine
            ' Return it.
            Return _engine
        End Function
#End Region

#Region " Create Method "
        ''' <summary>Creates a basic TransactionDebit in the database.</summary>
        ''' <param name="InvoiceRef">The invoice to create the ExtraFeatureTransactionDebit in.</param>
        ''' <param name="ExtraFeatureId">The extra feature Id to identify the feature attached to the package by.</param>
        ''' <param name="PackageExtraFeatureId">Represents the table that this relationship exists for.</param>
        ''' <param name="PlanTransactionDebitId">The transaction debit Id, usually found in Billing_PlanTransactionDebit.</param>
        ''' <param name="PackageId">The package in which this Extra Feature was added to.  It is possible that it was already owned.</param>
        ''' <param name="Recurrence">This value is used in conjunction with the RecurrenceType.  Ensures that the Client always gets the correct Recurrence, even if the Recurrence Type changes.</param>
        ''' <param name="RecurrenceType">How often does this expire?  This is important, because eventually we'll remove commitment based expiry periods.</param>
        ''' <param name="RecurringFee">When this price recurs, this is the amount.</param>
        ''' <param name="RecurringTransactionId">If this is a recurring transaction, these are the related recurring transaction.</param>
        ''' <param name="Description">A friendly version of what this debit is for.</param>
        ''' <param name="Status">The status of the debit.</param>
        ''' <param name="GrossAmount">The amount of this debit according to the supplied plan.</param>
        ''' <param name="TaxPercentage">The tax percentage applied to this debit based on the org id.</param>
        ''' <param name="Quantity">The quantity of this debit.  This value will normally only be more than 1 if this project debit is for a heavily scaled down package/feature.</param>
        ''' <param name="CostId">The cost Id to use to bill this debit.  This depends on the plan being used.</param>
        ''' <param name="ExtraFeatureTransactionDebitRef">Returns a valid instance if successful.</param>
        Friend Function Create(ByRef InvoiceRef As Invoice, ByVal ExtraFeatureId As Integer, ByVal PackageExtraFeatureId As Integer, ByVal PlanTransactionDebitId As Integer, ByVal PackageId As Integer, ByVal Recurrence As Integer, ByVal RecurrenceType As Core.Enumerators.CostIntervalTypeEnum, ByVal RecurringFee As Decimal, ByVal RecurringTransactionId As Integer, ByVal Description As String, ByVal Status As TransactionDebitStatusEnum, ByVal GrossAmount As Decimal, ByVal TaxPercentage As Decimal, ByVal Quantity As Integer, ByVal CostId As Integer, ByRef ExtraFeatureTransactionDebitRef As ExtraFeatureTransactionDebit) As Result

            ' Some working variables.
            Dim r As Result = Nothing
            ' One timestamp is taken once and passed as both the creation and the last-modified
            ' date, so a new debit starts with the two values exactly equal.
            Dim creationDate As Date = Date.UtcNow

            ' Create opens no connection of its own; all database work happens inside the debit's
            ' Save call below.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Extra Feature Transaction Debit.")

            ' The catch below takes any exception, not only SQL ones, so a null InvoiceRef or a
            ' failure inside Save becomes a Failure result rather than escaping to the caller.
            Try

                ' Bang.
                ExtraFeatureTransactionDebitRef = New ExtraFeatureTransactionDebit(-1, InvoiceRef.InvoiceId, ExtraFeatureId, PackageExtraFeatureId, PlanTransactionDebitId, PackageId, Recurrence, RecurrenceType, RecurringFee, RecurringTransactionId, Description, Status, 0D, 0D, 0D, GrossAmount, TaxPercentage, 0D, "!$%NULL%$!", Structures.VoidValue.VoidInteger, Quantity, CostId, creationDate, creationDate)
                ' The new debit is linked to InvoiceRef before Save is called, so it already has
                ' that parent when it is persisted.
                ExtraFeatureTransactionDebitRef.SetParent(InvoiceRef)
                ' Whatever Result Save returns is passed straight back to the caller, including
                ' its status and any Integer it carries.
                r = ExtraFeatureTransactionDebitRef.Save

                ' Success?
                If r.Status = ResponseStatus.Success Then
                    ' DebitId is read after Save, so this message shows whatever value the debit
                    ' holds once saving has finished.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Successfully created Extra Feature Transaction Debit Id " & ExtraFeatureTransactionDebitRef.DebitId & " for Invoice Id " & ExtraFeatureTransactionDebitRef.InvoiceId & ".")
                Else
                    ' A non-success status from Save is only logged here; the caller still
                    ' receives Save's own Result unchanged.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Failed to create Extra Feature Transaction Debit for Invoice Id " & InvoiceRef.InvoiceId & ".")
                End If

            Catch ex As Exception

                ' Only the exception message goes to the log; the stack trace is kept on the
                ' Result for the caller.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "The exception " & ex.Message & " occurred while attempting to create an Extra Feature Transaction Debit.")

                ' A fresh Result replaces anything Save may have set, because the exception may
                ' have happened before r was assigned.
                r = New Result
                ' Code 1 marks a general exception in Create, apart from code 2 for success and
                ' code 3 for SQL failures used by the other methods; the same identifier string is
                ' passed in every response this class builds.
                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' AdvancedErrors holds the stack trace, not the message, so a caller needs both
                ' the log and the Result to get the full picture.
                r.AdvancedErrors = "The following exception occurred while attempting to create an Extra Feature Transaction Debit: " & ex.StackTrace & "."

            End Try

            ' r is either Save's result or the failure built in the catch;
            ' ExtraFeatureTransactionDebitRef stays set even when saving failed.
            Return r

        End Function
#End Region

#Region " Get Method "
        ''' <summary>Gets a single Transaction Debit from the database.</summary>
        ''' <param name="DebitId">The Id of the Debit to retrieve.</param>
        ''' <param name="ExtraFeatureId">The extra feature Id to identify the feature attached to the package by.</param>
        ''' <param name="ExtraFeatureTransactionDebitRef">If successful will contain an instance, else Nothing.</param>
        Friend Function GetTransactionDebit(ByVal DebitId As Integer, ByVal ExtraFeatureId As Integer, ByRef ExtraFeatureTransactionDebitRef As ExtraFeatureTransactionDebit) As Result

            ' The instance of the return value.
            Dim r As Result = New Result
            ' The connection instance.
            Dim conn As SqlConnection = New SqlConnection
            ' The data reader.
            Dim sdr As IDataReader = Nothing
            ' The return value.
            Dim intRet As Integer
            ' Error object.
            Dim err As SqlError
            ' Database values.
            Dim intDebitId As Integer
            Dim intInvoiceId As Integer
            Dim intExtraFeatureId As Integer
            Dim intPackageExtraFeatureId As Integer
            Dim intPlanTransactionDebitId As Integer
            Dim intPackageId As Integer
            Dim intRecurrence As Integer
            Dim intRecurrenceType As Core.Enumerators.CostIntervalTypeEnum
            Dim decRecurringFee As Decimal
            Dim intRecurringTransactionId As Integer
            Dim strDescription As String
            Dim intStatus As TransactionDebitStatusEnum
            Dim decRecurringNetAmount As Decimal
            Dim decRecurringTaxAmount As Decimal
            Dim decRecurringDiscountAmount As Decimal
            Dim decRecurringGrossAmount As Decimal
            Dim decRecurringTaxPercentage As Decimal
            Dim decRecurringDiscountPercentage As Decimal
            Dim strRecurringPromotionCode As String
            Dim intRecurringAccountId As Integer
            Dim intQuantity As Integer
            Dim intCostId As Integer
            Dim dtCreationDate As Date
            Dim dtLastModifiedDate As Date
            Dim blnRead As Boolean

            ' The connection string is set outside the Try, so an exception from
            ' BillingData.GetInstance.GetConnStr is not caught here and goes to the caller.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "Attempting to retrieve an Extra Feature Transaction Debit from the database.")

            ' Configure.
            conn.ConnectionString = BillingData.GetInstance.GetConnStr

            ' Only SqlException is caught here; a cast error on a column, such as CStr or CInt
            ' meeting a database null, passes to the caller after the Finally block has cleaned
            ' up.
            Try

                ' Open the connection.
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "Executing stored procedure Billing_ExtraFeatureTransactionDebitGet with parameters (@DebitId: " & DebitId & ", @ExtraFeatureId: " & ExtraFeatureId & ").")
                ' A zero return code means the procedure succeeded and sdr holds a reader; any
                ' other code leaves r as created, with no response set.
                intRet = BillingDB.Billing_ExtraFeatureTransactionDebitGet(conn, DebitId, ExtraFeatureId, sdr)

                If intRet = 0 Then

                    ' Only the first row is read, so if the procedure returns more than one row
                    ' the others are ignored.
                    blnRead = sdr.Read()

                    ' When no row matches, ExtraFeatureTransactionDebitRef is left exactly as the
                    ' caller passed it in and the result is still marked Success below, so callers
                    ' must check the reference as well as the status.
                    If blnRead Then

                        ' Load variables.
                        intDebitId = CInt(sdr("DebitId"))
                        intInvoiceId = CInt(sdr("InvoiceId"))
                        intExtraFeatureId = CInt(sdr("ExtraFeatureId"))
                        intPackageExtraFeatureId = CInt(sdr("PackageExtraFeatureId"))
                        intPlanTransactionDebitId = CInt(sdr("PlanTransactionDebitId"))
                        intPackageId = CInt(sdr("PackageId"))
                        intRecurrence = CInt(sdr("Recurrence"))
                        ' RecurrenceType is read as a byte and widened into the enum; a column
                        ' value outside 0 to 255 makes CByte throw OverflowException, which the
                        ' SqlException catch does not handle.
                        intRecurrenceType = CByte(sdr("RecurrenceType"))
                        decRecurringFee = CDec(sdr("RecurringFee"))
                        intRecurringTransactionId = CInt(sdr("RecurringTransactionId"))
                        ' CStr on a database null throws InvalidCastException, so Description and
                        ' PromotionCode must be non-null in every row this procedure returns.
                        strDescription = CStr(sdr("Description"))
                        ' Status goes through the same byte-to-enum conversion as RecurrenceType,
                        ' with the same range limit.
                        intStatus = CByte(sdr("Status"))
                        decRecurringNetAmount = CDec(sdr("NetAmount"))
                        decRecurringTaxAmount = CDec(sdr("TaxAmount"))
                        decRecurringDiscountAmount = CDec(sdr("DiscountAmount"))
                        decRecurringGrossAmount = CDec(sdr("GrossAmount"))
                        decRecurringTaxPercentage = CDec(sdr("TaxPercentage"))
                        decRecurringDiscountPercentage = CDec(sdr("DiscountPercentage"))
                        strRecurringPromotionCode = CStr(sdr("PromotionCode"))
                        intRecurringAccountId = CInt(sdr("AccountId"))
                        intQuantity = CInt(sdr("Quantity"))
                        intCostId = CInt(sdr("CostId"))
                        ' Dates are stored as tick counts and rebuilt as UTC values; for example
                        ' 864000000000 ticks, one day, gives midnight UTC on 2 January of year 1.
                        dtCreationDate = New Date(CLng(sdr("CreationDate")), DateTimeKind.Utc)
                        dtLastModifiedDate = New Date(CLng(sdr("LastModifiedDate")), DateTimeKind.Utc)

                        ' Every column value is passed in the constructor's parameter order, so a
                        ' change to that constructor must be matched here, in GetTransactionDebits
                        ' and in Create.
                        ExtraFeatureTransactionDebitRef = New ExtraFeatureTransactionDebit(intDebitId, intInvoiceId, intExtraFeatureId, intPackageExtraFeatureId, intPlanTransactionDebitId, intPackageId, intRecurrence, intRecurrenceType, decRecurringFee, intRecurringTransactionId, strDescription, intStatus, decRecurringNetAmount, decRecurringTaxAmount, decRecurringDiscountAmount, decRecurringGrossAmount, decRecurringTaxPercentage, decRecurringDiscountPercentage, strRecurringPromotionCode, intRecurringAccountId, intQuantity, intCostId, dtCreationDate, dtLastModifiedDate)

                    End If

                    ' The reader is closed before the success response is set; the Finally block
                    ' disposes it again whichever path is taken.
                    sdr.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "The stored procedure Billing_ExtraFeatureTransactionDebitGet executed successfully.")
                    ' Code 2 marks success, and the procedure name is passed as the extra argument
                    ' so the response can name it.
                    r.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitGet")

                End If

            Catch sqlex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "The stored procedure Billing_ExtraFeatureTransactionDebitGet failed with the following exceptions...")
                ' Code 3 marks a SQL failure for this procedure; the loop below logs each entry in
                ' the exception's error collection.
                r.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitGet")

                For Each err In sqlex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "Procedure: " & err.Procedure & ", Error Number: " & err.Number & ", Message: " & err.Message & ".")
                Next

                ' DebitId is written into AdvancedErrors so a failed lookup can be traced to the
                ' requested record.
                r.AdvancedErrors = "An exception occurred while attempting to retrieve an Extra Feature Transaction Debit Id: " & DebitId & ": " & sqlex.StackTrace

            Finally

                ' Cleanup.
                If Not sdr Is Nothing Then
                    ' Disposing the reader is needed on the paths that skip sdr.Close, such as a
                    ' SqlException or a non-zero return code.
                    sdr.Dispose()
                End If

                ' Close and Dispose run only when the connection reached the Open state.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

            ' r reports Success, Failure, or whatever state it held when created if the procedure
            ' returned a non-zero code.
            Return r
        End Function
#End Region

#Region " Get Multiple Method "
        ''' <summary>Gets multiple Extra Feature Transaction Debits from the database.</summary>
        ''' <param name="InvoiceId">Identifies the Invoice to retrieve collection elements from.</param>
        Friend Function GetTransactionDebits(ByVal InvoiceId As Integer, ByRef ExtraFeatureTransactionDebitsRef As ExtraFeatureTransactionDebitCollection) As Result

            ' The instance of the return value.
            Dim r As Result = New Result
            ' The connection instance.
            Dim conn As SqlConnection = New SqlConnection
            ' The data reader.
            Dim sdr As IDataReader = Nothing
            ' Working variable.
            Dim eftd As ExtraFeatureTransactionDebit = Nothing
            ' The return value.
            Dim intRet As Integer
            ' Error object.
            Dim err As SqlError
            ' Database values.
            Dim intDebitId As Integer
            Dim intInvoiceId As Integer
            Dim intExtraFeatureId As Integer
            Dim intPackageExtraFeatureId As Integer
            Dim intPlanTransactionDebitId As Integer
            Dim intPackageId As Integer
            Dim intRecurrence As Integer
            Dim intRecurrenceType As Core.Enumerators.CostIntervalTypeEnum
            Dim decRecurringFee As Decimal
            Dim intRecurringTransactionId As Integer
            Dim strDescription As String
            Dim intStatus As TransactionDebitStatusEnum
            Dim decRecurringNetAmount As Decimal
            Dim decRecurringTaxAmount As Decimal
            Dim decRecurringDiscountAmount As Decimal
            Dim decRecurringGrossAmount As Decimal
            Dim decRecurringTaxPercentage As Decimal
            Dim decRecurringDiscountPercentage As Decimal
            Dim strRecurringPromotionCode As String
            Dim intRecurringAccountId As Integer
            Dim intQuantity As Integer
            Dim intCostId As Integer
            Dim dtCreationDate As Date
            Dim dtLastModifiedDate As Date

            ' Same pattern as GetTransactionDebit, except all rows for the invoice are read and
            ' appended to the caller's collection.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "Attempting to retrieve Extra Feature Transaction Debits from the database.")
            ' Configure.
            conn.ConnectionString = BillingData.GetInstance.GetConnStr

            Try

                ' Open the connection.
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "Executing stored procedure Billing_ExtraFeatureTransactionDebitsGet with parameters (@InvoiceId: " & InvoiceId & ").")
                ' The procedure is selected by InvoiceId alone, so the collection receives every
                ' extra-feature debit stored against that invoice.
                intRet = BillingDB.Billing_ExtraFeatureTransactionDebitsGet(conn, InvoiceId, sdr)

                ' On a non-zero return code the method leaves at once with r unchanged; the
                ' Finally block still runs, so the reader and connection are disposed.
                If Not intRet = 0 Then Return r

                ' The loop appends to ExtraFeatureTransactionDebitsRef without clearing it first,
                ' so the caller must pass a non-null collection, and any items already in it stay
                ' ahead of the new ones.
                While sdr.Read()
                    ' Load variables
                    intDebitId = CInt(sdr("DebitId"))
                    intInvoiceId = CInt(sdr("InvoiceId"))
                    intExtraFeatureId = CInt(sdr("ExtraFeatureId"))
                    intPackageExtraFeatureId = CInt(sdr("PackageExtraFeatureId"))
                    intPlanTransactionDebitId = CInt(sdr("PlanTransactionDebitId"))
                    intPackageId = CInt(sdr("PackageId"))
                    intRecurrence = CInt(sdr("Recurrence"))
                    ' The byte conversions and the CStr reads below carry the same range and null
                    ' limits as in GetTransactionDebit, and a failure partway through leaves the
                    ' collection holding the rows already added.
                    intRecurrenceType = CByte(sdr("RecurrenceType"))
                    decRecurringFee = CDec(sdr("RecurringFee"))
                    intRecurringTransactionId = CInt(sdr("RecurringTransactionId"))
                    strDescription = CStr(sdr("Description"))
                    intStatus = CByte(sdr("Status"))
                    decRecurringNetAmount = CDec(sdr("NetAmount"))
                    decRecurringTaxAmount = CDec(sdr("TaxAmount"))
                    decRecurringDiscountAmount = CDec(sdr("DiscountAmount"))
                    decRecurringGrossAmount = CDec(sdr("GrossAmount"))
                    decRecurringTaxPercentage = CDec(sdr("TaxPercentage"))
                    decRecurringDiscountPercentage = CDec(sdr("DiscountPercentage"))
                    strRecurringPromotionCode = CStr(sdr("PromotionCode"))
                    intRecurringAccountId = CInt(sdr("AccountId"))
                    intQuantity = CInt(sdr("Quantity"))
                    intCostId = CInt(sdr("CostId"))
                    ' Both dates are stored as ticks and rebuilt with DateTimeKind.Utc, matching
                    ' the UTC time Create uses.
                    dtCreationDate = New Date(CLng(sdr("CreationDate")), DateTimeKind.Utc)
                    dtLastModifiedDate = New Date(CLng(sdr("LastModifiedDate")), DateTimeKind.Utc)

                    ' A new object is created for each row, so each element of the collection is a
                    ' separate debit instance.
                    eftd = New ExtraFeatureTransactionDebit(intDebitId, intInvoiceId, intExtraFeatureId, intPackageExtraFeatureId, intPlanTransactionDebitId, intPackageId, intRecurrence, intRecurrenceType, decRecurringFee, intRecurringTransactionId, strDescription, intStatus, decRecurringNetAmount, decRecurringTaxAmount, decRecurringDiscountAmount, decRecurringGrossAmount, decRecurringTaxPercentage, decRecurringDiscountPercentage, strRecurringPromotionCode, intRecurringAccountId, intQuantity, intCostId, dtCreationDate, dtLastModifiedDate)

                    ' Now add this to the collection.
                    ExtraFeatureTransactionDebitsRef.Add(eftd)

                End While

                ' The reader is closed only after the last row; an invoice with no debits reaches
                ' here with the collection untouched and still reports Success.
                sdr.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "The stored procedure Billing_ExtraFeatureTransactionDebitsGet executed successfully.")
                ' Success here means the procedure ran and every row was converted; the number of
                ' rows is not checked.
                r.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitsGet")

            Catch sqlex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "The stored procedure Billing_ExtraFeatureTransactionDebitsGet failed with the following exceptions...")
                ' On a SQL failure the collection may already hold the rows read before the error,
                ' because appended items are not removed.
                r.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitsGet")

                For Each err In sqlex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "Procedure: " & err.Procedure & ", Error Number: " & err.Number & ", Message: " & err.Message & ".")
                Next

                ' The InvoiceId goes into AdvancedErrors so the failed invoice can be found from
                ' the result alone.
                r.AdvancedErrors = "An exception occurred while attempting to retrieve Extra Feature Transaction Debit's for Invoice Id: " & InvoiceId & ": " & sqlex.StackTrace

            Finally

                ' Cleanup.
                If Not sdr Is Nothing Then
                    ' The reader is disposed here on every exit path, including the early return
                    ' after a non-zero code.
                    sdr.Dispose()
                End If

                ' As in the other methods, the connection is closed and disposed only if it is
                ' still open.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

            ' The caller's collection is filled in place, so r carries only the outcome and not
            ' the data.
            Return r
        End Function
#End Region

#Region " Save Method "
        ''' <summary>Saves Extra Feature Transaction Debit attributes to the database.</summary>
        ''' <param name="ExtraFeatureTransactionDebitRef">The ExtraFeatureTransactionDebit to save.</param>
        Friend Function Save(ByRef ExtraFeatureTransactionDebitRef As ExtraFeatureTransactionDebit) As Result

            ' The instance of the return value.
            Dim r As Result = New Result
            ' The connection instance.
            Dim conn As SqlConnection = New SqlConnection
            ' The return value of the justification id if saving is successful.
            Dim intRet As Integer
            ' The output value of the stored procedure.
            Dim intOutput As Integer
            ' Error object.
            Dim err As SqlError
            ' The text string.
            Dim strText As New Text.StringBuilder

            ' Save is driven by the flags on the debit: IsNew selects an insert, otherwise IsDirty
            ' selects an update, and a debit with neither flag set causes no database call and
            ' returns r as created.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save an Extra Feature Transaction Debit data to the database.")
            ' Check what kind of save is required.
            With ExtraFeatureTransactionDebitRef

                ' IsNew is checked first, so a debit that is both new and dirty is always inserted
                ' rather than updated.
                If .IsNew Then
                    ' Is new.

                    ' Configure the connection.
                    conn.ConnectionString = BillingData.GetInstance.GetConnStr

                    Try

                        ' The StringBuilder only builds the log message; it lists the identifying
                        ' fields, not every value passed to the procedure.
                        strText.AppendFormat("(@DebitId: {0}, @ExtraFeatureId: {1}, ", .DebitId, .ExtraFeatureId)
                        strText.AppendFormat("@PackageExtraFeatureId: {0})", .PackageExtraFeatureId)

                        ' Open the connection.
                        conn.Open()
                        ' The connection is opened before logging, so an open failure raises a
                        ' SqlException that is caught below.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Executing stored procedure Billing_ExtraFeatureTransactionDebitAdd with parameters " & strText.ToString & ".")

                        ' We do an output of DebitId since it is an identity column.
                        intRet = BillingDB.Billing_ExtraFeatureTransactionDebitAdd(conn, .DebitId, .ExtraFeatureId, .PackageExtraFeatureId, .PlanTransactionDebitId, .PackageId, .Recurrence, .RecurrenceType, .RecurringFee, .RecurringTransactionId, intOutput)

                        ' Success?
                        If intRet = 0 Then
                            ' Only a zero return code counts as success; any other code leaves r
                            ' unchanged and the flags as they were, so the debit can be saved
                            ' again.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureTransactionDebitAdd executed successfully.")
                            r.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitAdd")

                            ' In the add branch the Integer placed on the result is intRet, which
                            ' is zero whenever this branch runs.
                            r.SetInteger(intRet)

                            ' We are no longer new.
                            .IsNew = False
                            ' Clearing IsNew and IsDirty together makes a later Save with no
                            ' further changes a no-op, and a later change goes through the update
                            ' branch.
                            .IsDirty = False
                        End If

                    Catch sqlex As SqlException

                        ' On failure the flags are not changed, so the debit stays new and a retry
                        ' will try the insert again.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureTransactionDebitAdd failed with the following exceptions...")
                        r.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitAdd")

                        For Each err In sqlex.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Procedure: " & err.Procedure & ", Error Number: " & err.Number & ", Message: " & err.Message & ".")
                        Next

                        ' Only the stack trace is stored on the result; the individual SQL errors
                        ' go to the log through the loop above.
                        r.AdvancedErrors = "An exception occurred while attempting to add an Extra Feature Transaction Debit: " & sqlex.StackTrace

                    Finally

                        ' Cleanup.
                        If conn.State = ConnectionState.Open Then
                            ' The add and update branches each clean up their own connection,
                            ' since each one opens its own.
                            conn.Close()
                            conn.Dispose()
                        End If

                    End Try

                ' Only a debit already saved or loaded and then marked dirty reaches the update
                ' procedure.
                ElseIf .IsDirty Then
                    ' Is dirty.

                    ' Configure the connection.
                    conn.ConnectionString = BillingData.GetInstance.GetConnStr

                    Try

                        ' The same identifying fields are logged for updates as for inserts.
                        strText.AppendFormat("(@DebitId: {0}, @ExtraFeatureId: {1}, ", .DebitId, .ExtraFeatureId)
                        strText.AppendFormat("@PackageExtraFeatureId: {0})", .PackageExtraFeatureId)

                        ' Open the connection.
                        conn.Open()
                        ' The update sends the same set of fields as the add, keyed by the
                        ' existing DebitId.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Executing stored procedure Billing_ExtraFeatureTransactionDebitUpdate with parameters " & strText.ToString & ".")

                        ' The DebitId should not have changed.
                        intRet = BillingDB.Billing_ExtraFeatureTransactionDebitUpdate(conn, .DebitId, .ExtraFeatureId, .PackageExtraFeatureId, .PlanTransactionDebitId, .PackageId, .Recurrence, .RecurrenceType, .RecurringFee, .RecurringTransactionId, intOutput)

                        ' Success?
                        If intRet = 0 Then
                            ' As with the add, a non-zero return code leaves r unchanged and
                            ' IsDirty still set.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureTransactionDebitUpdate executed successfully.")
                            r.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitUpdate")

                            ' Return the identity value.
                            r.SetInteger(.DebitId)

                            ' We are no longer new.
                            .IsNew = False
                            ' After a successful update the debit counts as clean, so only a later
                            ' change will make Save call the database again.
                            .IsDirty = False
                        End If

                    Catch sqlex As SqlException

                        ' On a failed update IsDirty stays set, so the changes remain pending for
                        ' a later Save.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureTransactionDebitUpdate failed with the following exceptions...")
                        r.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitUpdate")

                        For Each err In sqlex.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Procedure: " & err.Procedure & ", Error Number: " & err.Number & ", Message: " & err.Message & ".")
                        Next

                        ' The wording differs from the add branch so the log and AdvancedErrors
                        ' show which operation failed.
                        r.AdvancedErrors = "An exception occurred while attempting to update an Extra Feature Transaction Debit: " & sqlex.StackTrace

                    Finally

                        ' Cleanup.
                        If conn.State = ConnectionState.Open Then
                            ' This cleanup runs whether the update succeeded, returned a non-zero
                            ' code or raised a SqlException.
                            conn.Close()
                            conn.Dispose()
                        End If

                    End Try

                End If

            End With

            ' r holds the add or update outcome, or is returned as created when the debit was
            ' neither new nor dirty.
            Return r

        End Function
#End Region

#Region " Delete Method "
        ''' <summary>Delete an ExtraFeatureTransactionDebit from the database.</summary>
        ''' <param name="ExtraFeatureTransactionDebitRef">The Extra Feature Transaction Debit to delete.</param>
        Friend Function Delete(ByRef ExtraFeatureTransactionDebitRef As ExtraFeatureTransactionDebit) As Result

            ' The instance of the return value.
            Dim r As Result = New Result
            ' The connection instance.
            Dim conn As SqlConnection = New SqlConnection
            ' The return value.
            Dim intRet As Integer
            ' Error object.
            Dim err As SqlError

            ' Delete needs only DebitId and ExtraFeatureId from the debit; the in-memory object is
            ' not changed or detached afterwards.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Extra Feature Transaction Debit from the database.")
            ' Configure.
            conn.ConnectionString = BillingData.GetInstance.GetConnStr

            ' As in the other methods, only SqlException is caught, and any other exception
            ' reaches the caller after the Finally block.
            Try

                ' Open the connection.
                conn.Open()
                ' Only DebitId is logged, though ExtraFeatureId is passed to the procedure as
                ' well.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Executing stored procedure Billing_ExtraFeatureTransactionDebitDelete with parameters (@DebitId: " & ExtraFeatureTransactionDebitRef.DebitId & ").")

                ' We don't bother about the output value.
                intRet = BillingDB.Billing_ExtraFeatureTransactionDebitDelete(conn, ExtraFeatureTransactionDebitRef.DebitId, ExtraFeatureTransactionDebitRef.ExtraFeatureId, intRet)

                ' Success?
                If intRet = 0 Then
                    ' Success depends only on a zero return code, not on whether a row was
                    ' actually removed.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_ExtraFeatureTransactionDebitDelete executed successfully.")
                    ' A non-zero return code leaves r as created, with no success or failure
                    ' response set.
                    r.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitDelete")
                End If

            Catch sqlex As SqlException

                ' A SQL failure is logged once here, and the loop below logs each individual SQL
                ' error.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_ExtraFeatureTransactionDebitDelete failed with the following exceptions...")
                r.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureTransactionDebitDelete")

                For Each err In sqlex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Procedure: " & err.Procedure & ", Error Number: " & err.Number & ", Message: " & err.Message & ".")
                Next

                ' AdvancedErrors gets the stack trace so the caller can see where the delete
                ' failed.
                r.AdvancedErrors = "An exception occurred while attempting to delete an Extra Feature Transaction Debit: " & sqlex.StackTrace

            Finally

                ' Cleanup.
                If conn.State = ConnectionState.Open Then
                    ' The connection is released here on every path that opened it.
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

            ' The caller decides what to do with the in-memory debit from the returned status.
            Return r
        End Function
#End Region

    End Class
#End Region

End Namespace
