' Reads and writes recurring billing transactions in the billing database through stored procedure
' wrappers on BillingDB, using one shared engine instance handed out by GetInstance. Create fills
' promotion fields from an optional Promotion, builds a new RecurringTransaction and hands it to
' that object's own Save. The Save method here picks the add or the update procedure from the
' object's IsNew and IsDirty flags. The two read methods turn each reader row into a
' RecurringTransaction, converting tick columns back to UTC dates, and GetAllRecurringTransactions
' merges an account's rows with the plan and extra-feature recurring transactions fetched from
' their own engines. Each database method opens its own connection from BillingData's connection
' string and reports its outcome through a Response.Result, logging every SqlError one at a time.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Diagnostics


Namespace Billing

    ''' <summary>
    ''' The Recurring Transaction Engine class is responsible for managing Recurring Transaction data in the database. When a Recurring Transaction 
    ''' object is saved, deleted, or read by the application, this class is used to communicate with the Recurring Transaction database objects.
    ''' </summary>
    Friend NotInheritable Class RecurringTransactionEngine

#Region " Data Members "

        ''' <summary>
        ''' Holds the shared engine; it stays Nothing until the first GetInstance call creates it,
        ''' and the same object is returned after that.
        ''' </summary>
        Private Shared _engine As RecurringTransactionEngine
        ''' <summary>
        ''' Passed as the class-name argument of every Log call, so log entries from all methods
        ''' here carry the same source name.
        ''' </summary>
        Private Const ClassName As String = "RecurringTransactionEngine"

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Private so that instances can only come from GetInstance; the debug entry is written
        ''' once, when the shared instance is first built.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region " Methods "

        ''' <summary>
        ''' A static method designed to return an instance of the Recurring Transaction Engine object.
        ''' </summary>
        ''' <returns>An instance of the Recurring Transaction Engine object.</returns>
        ''' <remarks>
        ''' The Recurring Transaction Engine object uses a singleton pattern. The singleton pattern restricts access to the first and subsequent instances
        ''' of an object throughout the application scope.
        ''' </remarks>
        Friend Shared Function GetInstance() As RecurringTransactionEngine
            ' Lazy creation: the first caller builds the engine and later callers get the stored
            ' reference. The Nothing check and the assignment are not guarded by a lock.
            If _engine Is Nothing Then
                _engine = New RecurringTransactionEngine
            End If

            ' Every call after the first returns the same reference held in _engine.
            Return _engine
        End Function

        ''' <summary>
        ''' Creates a Recurring Transaction to record a future credit or debit to an Account.
        ''' </summary>
        ''' <param name="AccountId"></param>
        ''' <param name="Description">The description of the Recurring Transaction.</param>
        ''' <param name="StartDate">The start date of the recurrence.</param>
        ''' <param name="Recurrence">The recurrence amount.</param>
        ''' <param name="RecurrenceType">The type of recurrence.</param>
        ''' <param name="RecurringFee">The amount to bill when the transaction executes.</param>
        ''' <param name="NextRecurrence">The next recurrence; used to determine when this transaction will execute.</param>
        ''' <param name="PromotionRef">The promotion; used if this transaction is recording a promotional set of transactions.</param>
        ''' <param name="Quantity">Determines the quantity of the promo charge; used to determine if a percentage of the price should be charged and
        ''' the total recurring fee that will continue to be charged; not used if the promotion passed in is one-time only.</param>
        ''' <param name="RecurringTransactionRef">The Recurring Transaction object that will be updated upon call completion.</param>
        ''' <returns>A Result object.</returns>
        Friend Function Create(AccountId As Integer, Description As String, StartDate As Date, Recurrence As Integer, _
                                    RecurrenceType As Core.Enumerators.RecurringTransactionIntervalEnum, RecurringFee As Decimal, NextRecurrence As Date, ByRef PromotionRef As Promotion, _
                                    ByVal Quantity As Integer, ByRef RecurringTransactionRef As RecurringTransaction) As Response.Result

            ' Stays Nothing until the object's Save returns or the Catch block builds a failure
            ' Result, so one of those two paths always sets it before Return.
            Dim result As Response.Result = Nothing
            ' Read once so that the creation date and the last-modified date given to the new
            ' object are the same instant.
            Dim CreationDateUTC As Date = Date.UtcNow
            Dim PromotionCode As String
            ' The promotion values start at zero, or None for the interval, and keep these
            ' defaults when no promotion applies, so the new object always gets defined promotion
            ' fields.
            Dim PromotionDurationType As Integer = 0
            Dim PromotionDuration As Integer = 0
            Dim PromotionInterval As Core.Enumerators.CostIntervalTypeEnum = Core.Enumerators.CostIntervalTypeEnum.None
            Dim PromotionMoneyWorth As Decimal = 0D
            Dim PromotionPercentageWorth As Decimal = 0D

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Recurring Transaction.")

            Try

                ' A promotion is used only when the reference is set and its code is non-empty; a
                ' Promotion whose PromotionCode has length 0 is handled the same as passing
                ' Nothing.
                If PromotionRef IsNot Nothing AndAlso PromotionRef.PromotionCode.Length <> 0 Then
                    ' Copies the code and the duration, interval and worth values out of the
                    ' Promotion so they are stored on the transaction itself. PromotionRef is
                    ' passed ByRef but is never reassigned here.
                    PromotionCode = PromotionRef.PromotionCode
                    PromotionDurationType = PromotionRef.DurationType
                    PromotionDuration = PromotionRef.Duration
                    PromotionInterval = PromotionRef.Interval
                    PromotionMoneyWorth = PromotionRef.MoneyWorth
                    PromotionPercentageWorth = PromotionRef.PercentageWorth
                Else
                    ' With no usable promotion, this fixed marker string is stored as the code
                    ' instead of an empty value. The other promotion fields keep their zero or
                    ' None defaults.
                    PromotionCode = "!$%NULL%$!"
                End If

                'Create the new Recurring Transaction object.
                RecurringTransactionRef = New RecurringTransaction(-1, AccountId, Description, StartDate, Recurrence, RecurrenceType, RecurringFee, NextRecurrence, Structures.VoidValue.VoidInteger64, _
                                    PromotionCode, Quantity, CreationDateUTC, CreationDateUTC, PromotionDurationType, _
                                    PromotionDuration, PromotionInterval, PromotionMoneyWorth, PromotionPercentageWorth)

                'Save the new Recurring Transaction object using the Save function.
                result = RecurringTransactionRef.Save()

                ' Success and failure are only logged here; the Result returned to the caller is
                ' the one Save produced.
                If result.Status = Response.ResponseStatus.Success Then
                    ' The logged id is read from RecurringTransactionRef after Save, so it shows
                    ' whatever id the object holds at that point.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Recurring Transaction Id {0} for Account Id {1}.", RecurringTransactionRef.RecurringTransactionId, RecurringTransactionRef.AccountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Recurring Transaction for Account Id {0}.", AccountId))
                End If

            Catch ex As Exception

                ' Unlike the other methods, this catches every exception type, including any
                ' thrown while reading the Promotion or building the object. It turns the
                ' exception into a failure Result instead of rethrowing it.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Recurring Transaction.", ex.Message))
                ' A fresh Result replaces any partial one, so the caller always gets a Failure
                ' status on this path.
                result = New Response.Result()
                result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The stack trace, not the message, goes into AdvancedErrors; the message is
                ' written only to the error log above.
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Recurring Transaction: {0}.", ex.StackTrace)

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Fills the caller's collection in three stages: the account's own recurring transactions,
        ''' then plan recurring transactions, then extra-feature recurring transactions. Each stage
        ''' runs only if the one before it succeeded. The caller must pass a collection that already
        ''' exists, because items are added to it and it is never created here.
        ''' </summary>
        Friend Function GetAllRecurringTransactions(AccountId As Integer, ByRef RecurringTransactionsRef As RecurringTransactionCollection) As Response.Result

            ' result is the summary returned to the caller; getResult is overwritten by each
            ' stage, so after the chain it holds the first failing stage's Result or the last
            ' stage's success.
            Dim result As New Response.Result
            Dim getResult As Response.Result = Nothing
            Dim ptCollection As PlanRecurringTransactionCollection = Nothing
            Dim efCollection As ExtraFeatureRecurringTransactionCollection = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllRecurringTransactions", "Attempting to retrieve all Recurring Transactions from the database.")

            ' Calls the shared instance rather than Me. Both refer to the same object, because
            ' every engine comes from GetInstance.
            getResult = GetInstance.GetRecurringTransactions(AccountId, RecurringTransactionsRef)

            ' If this first stage fails, the plan and extra-feature stages are skipped, and the
            ' failure carried in getResult is handled by the final status check below.
            If getResult.Status = Response.ResponseStatus.Success Then

                'now let's get all of the plan recurring trans.

                ptCollection = New PlanRecurringTransactionCollection
                ' Plan rows are read into a separate collection first and copied one by one
                ' afterwards, so a failed plan read adds nothing to the caller's collection at
                ' this stage.
                getResult = PlanRecurringTransactionEngine.GetInstance.GetRecurringTransactions(AccountId, ptCollection)

                If getResult.Status = Response.ResponseStatus.Success Then
                    ' A defensive check: after the New on the line above and the ByRef call, the
                    ' collection is only Nothing if the plan engine set it that way.
                    If ptCollection IsNot Nothing Then
                        For Each item As PlanRecurringTransaction In ptCollection
                            RecurringTransactionsRef.Add(item)
                        Next
                    End If

                    'now let's get all of the extra feature recurring trans
                    efCollection = New ExtraFeatureRecurringTransactionCollection
                    ' Called on the ExtraFeatureRecurringTransactionEngine type directly, not
                    ' through a GetInstance call as the plan engine is.
                    getResult = ExtraFeatureRecurringTransactionEngine.GetRecurringTransactions(AccountId, efCollection)

                    If getResult.Status = Response.ResponseStatus.Success Then
                        If efCollection IsNot Nothing Then
                            ' Extra-feature items are appended after the plan items, so the final
                            ' order is account rows, then plan rows, then extra-feature rows.
                            For Each item As ExtraFeatureRecurringTransaction In efCollection
                                RecurringTransactionsRef.Add(item)
                            Next
                        End If

                    End If

                End If
            End If

            ' Checks only the last stage that ran. Example: if the plan read fails, getResult
            ' holds that failure, the extra-feature read is skipped, and this branch reports
            ' failure. The account rows already added stay in the caller's collection.
            If getResult.Status = Response.ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllRecurringTransactions", String.Format("Successfully retrieved all Recurring Transactions for Account Id {0}.", AccountId))
                ' The same code string appears on both branches; only the status, number and
                ' category differ between success and failure.
                result.SetResponse(Response.ResponseStatus.Success, 15, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllRecurringTransactions", String.Format("Failed to retrieve all Recurring Transactions for Account Id {0}.", AccountId))
                result.SetResponse(Response.ResponseStatus.Failure, 19, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                ' The failing stage's Result is attached as a child, so the caller can see which
                ' stage failed and why.
                result.AppendChild(getResult)
            End If

            Return result

        End Function

        ''' <summary>
        ''' Loads one recurring transaction by id through Billing_RecurringTransactionGet. It
        ''' replaces the caller's reference only when a row comes back; with no row,
        ''' RecurringTransactionRef keeps whatever it held before and the method still reports
        ''' success.
        ''' </summary>
        Friend Function GetRecurringTransaction(RecurringTransactionId As Integer, ByRef RecurringTransactionRef As RecurringTransaction) As Response.Result

            Dim result As New Response.Result
            ' The connection is created before the Try so that Finally can check its State even
            ' when Open throws.
            Dim conn As New SqlClient.SqlConnection
            Dim drResult As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", "Attempting to retrieve a Recurring Transaction from the database.")

            conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", String.Format("Executing stored procedure Billing_RecurringTransactionGet with parameters (@RecurringTransactionId: {0}).", RecurringTransactionId))

                ' A non-zero return code skips the read and leaves result exactly as constructed,
                ' because SetResponse is not called on that path.
                Dim RC As Integer = BillingDB.Billing_RecurringTransactionGet(conn, RecurringTransactionId, drResult)

                If RC = 0 Then

                    ' Only the first row is read. Each column is converted directly, so a DBNull
                    ' in any column raises a cast exception, which the SqlException handler does
                    ' not catch and which goes up to the caller after Finally runs.
                    If drResult.Read Then
                        ' Dates are stored as Int64 ticks and rebuilt as UTC. Example:
                        ' 621355968000000000 ticks becomes 1970-01-01 00:00 UTC. LastRecurrence
                        ' stays as raw ticks, and the two enum columns are read as bytes before
                        ' being cast.
                        RecurringTransactionRef = New RecurringTransaction(
                            CInt(drResult("RecurringTransactionId")),
                            CInt(drResult("AccountId")),
                            CStr(drResult("Description")),
                            New Date(CLng(drResult("StartDate")), DateTimeKind.Utc),
                            CInt(drResult("Recurrence")),
                            CType(CByte(drResult("RecurrenceType")), Core.Enumerators.RecurringTransactionIntervalEnum),
                            CDec(drResult("RecurringFee")),
                            New Date(CLng(drResult("NextRecurrence")), DateTimeKind.Utc),
                            CLng(drResult("LastRecurrence")),
                            CStr(drResult("PromotionCode")),
                            CInt(drResult("Quantity")),
                            New Date(CLng(drResult("CreationDate")), DateTimeKind.Utc),
                            New Date(CLng(drResult("LastModifiedDate")), DateTimeKind.Utc),
                            CInt(drResult("PromotionDurationType")),
                            CInt(drResult("PromotionDuration")),
                            CType(CByte(drResult("PromotionInterval")), Core.Enumerators.CostIntervalTypeEnum),
                            CDec(drResult("PromotionMoneyWorth")),
                            CDec(drResult("PromotionPercentageWorth")))
                    End If

                    ' The reader is closed as soon as the row is used; the Finally block still
                    ' disposes it on every path where it was returned.
                    drResult.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", "The stored procedure Billing_RecurringTransactionGet executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionGet")
                End If

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", "The stored procedure Billing_RecurringTransactionGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionGet")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next

                ' The record id is put into AdvancedErrors with the stack trace so the failing
                ' lookup can be identified from the Result alone.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Recurring Transaction Id: {0}: {1}", RecurringTransactionId, ex.StackTrace)

            Finally
                ' drResult is Nothing if the procedure threw before returning a reader, so the
                ' check avoids calling Dispose on Nothing.
                If drResult IsNot Nothing Then
                    drResult.Dispose()
                End If

                ' The connection is closed and disposed only if it reached the Open state; if Open
                ' itself failed, it is left as created.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Adds one RecurringTransaction per row of Billing_RecurringTransactionsGet for the
        ''' account to the caller's collection. Rows are appended, and existing items are neither
        ''' cleared nor checked for duplicates, so calling twice with the same collection doubles
        ''' the entries.
        ''' </summary>
        Friend Function GetRecurringTransactions(AccountId As Integer, ByRef RecurringTransactionsRef As RecurringTransactionCollection) As Response.Result

            Dim result As New Response.Result
            Dim conn As New SqlClient.SqlConnection
            Dim drResult As IDataReader = Nothing
            ' One variable is reused for every row; each pass builds a new object, so each item in
            ' the collection is a separate instance.
            Dim RT As RecurringTransaction = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "Attempting to retrieve a Recurring Transactions from the database.")

            conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", String.Format("Executing stored procedure Billing_RecurringTransactionsGet with parameters (@AccountId: {0}).", AccountId))

                Dim RC As Integer = BillingDB.Billing_RecurringTransactionsGet(conn, AccountId, drResult)

                ' As in GetRecurringTransaction, a non-zero return code leaves result as
                ' constructed and adds nothing.
                If RC = 0 Then

                    ' An account with no rows ends with the collection unchanged and a Success
                    ' status.
                    Do While drResult.Read

                        ' Same row-to-object mapping as GetRecurringTransaction, so a column
                        ' change has to be made in both places. Tick columns become UTC dates, and
                        ' a DBNull column raises a cast exception that is not caught here.
                        RT = New RecurringTransaction(
                            CInt(drResult("RecurringTransactionId")),
                            CInt(drResult("AccountId")),
                            CStr(drResult("Description")),
                            New Date(CLng(drResult("StartDate")), DateTimeKind.Utc),
                            CInt(drResult("Recurrence")),
                            CType(CByte(drResult("RecurrenceType")), Core.Enumerators.RecurringTransactionIntervalEnum),
                            CDec(drResult("RecurringFee")),
                            New Date(CLng(drResult("NextRecurrence")), DateTimeKind.Utc),
                            CLng(drResult("LastRecurrence")),
                            CStr(drResult("PromotionCode")),
                            CInt(drResult("Quantity")),
                            New Date(CLng(drResult("CreationDate")), DateTimeKind.Utc),
                            New Date(CLng(drResult("LastModifiedDate")), DateTimeKind.Utc),
                            CInt(drResult("PromotionDurationType")),
                            CInt(drResult("PromotionDuration")),
                            CType(CByte(drResult("PromotionInterval")), Core.Enumerators.CostIntervalTypeEnum),
                            CDec(drResult("PromotionMoneyWorth")),
                            CDec(drResult("PromotionPercentageWorth")))

                        ' A failure partway through the loop leaves the rows already added in the
                        ' caller's collection.
                        RecurringTransactionsRef.Add(RT)

                    Loop

                    drResult.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "The stored procedure Billing_RecurringTransactionsGet executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionsGet")
                End If

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "The stored procedure Billing_RecurringTransactionsGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionsGet")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Recurring Transactions for Account Id: {0}: {1}", AccountId, ex.StackTrace)

            Finally
                ' Disposes the reader on every path where the procedure returned one, including
                ' after the explicit Close above.
                If drResult IsNot Nothing Then
                    drResult.Dispose()
                End If

                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Writes the object to the database. A new object goes to Billing_RecurringTransactionAdd,
        ''' a dirty existing one goes to Billing_RecurringTransactionUpdate, and a clean existing
        ''' one causes no database call: the Result is then returned without SetResponse having been
        ''' called.
        ''' </summary>
        Friend Function Save(ByRef RecurringTransactionRef As RecurringTransaction) As Response.Result

            Dim result As New Response.Result
            Dim conn As New SqlClient.SqlConnection
            Dim sb As New StringBuilder

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Recurring Transaction data to the database.")

            ' IsNew is checked before IsDirty, so a new object is always inserted whatever its
            ' dirty flag says.
            If RecurringTransactionRef.IsNew Then 'we are in INSERT mode and will call add proc
                'now setup the connection for the database call to add the Recurring Transaction
                conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

                Try

                    ' The StringBuilder only builds the log text. It lists a subset of the values
                    ' sent, and the promotion duration, interval and worth values are left out of
                    ' the log.
                    sb.AppendFormat("(@AccountId: {0}, @Description: {1}, ", RecurringTransactionRef.AccountId, RecurringTransactionRef.Description)
                    ' Dates go to the database as Int64 ticks, the same form the read methods
                    ' convert back with New Date(ticks, DateTimeKind.Utc).
                    sb.AppendFormat("@StartDate: {0}, @Recurrence: {1}, ", RecurringTransactionRef.StartDateUTC.Ticks, RecurringTransactionRef.Recurrence)
                    sb.AppendFormat("@RecurrenceType: {0}, @RecurringFee: {1}, ", RecurringTransactionRef.RecurrenceType, RecurringTransactionRef.RecurringFee)
                    sb.AppendFormat("@NextRecurrence: {0}, @PromotionCode: {1}, ", RecurringTransactionRef.NextRecurrenceDateUTC.Ticks, RecurringTransactionRef.PromotionCode)
                    sb.AppendFormat("@Quantity: {0}, @CreationDate: {1})", RecurringTransactionRef.Quantity, RecurringTransactionRef.CreationDateUTC.Ticks)

                    conn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_RecurringTransactionAdd with parameters {0}.", sb.ToString))

                    Dim NewIdentity As Integer
                    Dim RowsAffected As Integer
                    ' Enum values are narrowed to Byte to match the columns that the read methods
                    ' read back with CByte. NewIdentity and RowsAffected are filled through the
                    ' wrapper's output arguments.
                    Dim RC As Integer = BillingDB.Billing_RecurringTransactionAdd(conn, RecurringTransactionRef.AccountId, RecurringTransactionRef.Description, RecurringTransactionRef.StartDateUTC.Ticks, RecurringTransactionRef.Recurrence, _
                        CByte(RecurringTransactionRef.RecurrenceType), RecurringTransactionRef.RecurringFee, RecurringTransactionRef.NextRecurrenceDateUTC.Ticks, RecurringTransactionRef.PromotionCode, RecurringTransactionRef.Quantity, _
                        RecurringTransactionRef.CreationDateUTC.Ticks, RecurringTransactionRef.PromotionDurationType, RecurringTransactionRef.PromotionDuration, CByte(RecurringTransactionRef.PromotionInterval), RecurringTransactionRef.PromotionMoneyWorth, _
                        RecurringTransactionRef.PromotionPercentageWorth, NewIdentity, RowsAffected)

                    ' Only the return code decides success; RowsAffected is filled but not
                    ' checked.
                    If RC = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_RecurringTransactionAdd executed successfully.")
                        result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionAdd")
                        ' The new identity goes back to the caller only inside the Result, through
                        ' SetInteger; this method does not assign it to RecurringTransactionRef.
                        result.SetInteger(NewIdentity)

                        ' The flags are cleared only when the runtime type is exactly
                        ' RecurringTransaction; for any other runtime type, IsNew and IsDirty are
                        ' left unchanged after a successful insert.
                        If RecurringTransactionRef.GetType() Is GetType(RecurringTransaction) Then

                            RecurringTransactionRef.IsNew = False
                            RecurringTransactionRef.IsDirty = False

                        End If

                    End If

                Catch ex As SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_RecurringTransactionAdd failed with the following exceptions...")
                    result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionAdd")

                    For Each err As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                    Next

                    ' Only SqlException is caught here; any other exception leaves the method
                    ' after Finally closes the connection.
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Recurring Transaction: {0}", ex.StackTrace)

                Finally
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try

            Else 'we are in EDIT mode and will call update proc
                ' A clean existing object skips the update entirely, so saving an unchanged object
                ' costs no round trip.
                If RecurringTransactionRef.IsDirty Then

                    'now setup the connection for the database call to update the Recurring Transaction
                    conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

                    Try

                        sb.AppendFormat("(@RecurringTransactionId: {0}, @AccountId: {1}, ", RecurringTransactionRef.RecurringTransactionId, RecurringTransactionRef.AccountId)
                        sb.AppendFormat("@Description: {0}, @StartDate: {1}, ", RecurringTransactionRef.Description, RecurringTransactionRef.StartDateUTC.Ticks)
                        sb.AppendFormat("@RecurrenceType: {0}, @RecurringFee: {1}, ", RecurringTransactionRef.RecurrenceType, RecurringTransactionRef.RecurringFee)
                        sb.AppendFormat("@NextRecurrence: {0}, @PromotionCode: {1}, ", RecurringTransactionRef.NextRecurrenceDateUTC.Ticks, RecurringTransactionRef.PromotionCode)
                        ' LastRecurrence is sent as raw ticks, matching how the read methods pass
                        ' the column through without turning it into a Date.
                        sb.AppendFormat("@LastRecurrence: {0}, @Quantity: {1}, ", RecurringTransactionRef.LastRecurrenceTicks, RecurringTransactionRef.Quantity)
                        sb.AppendFormat("@LastModifiedDate: {0})", RecurringTransactionRef.LastModifiedDateUTC.Ticks)

                        conn.Open()
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_RecurringTransactionUpdate with parameters {0}.", sb.ToString))

                        Dim RowsAffected As Integer
                        ' Unlike the insert, the update sends LastRecurrenceTicks and
                        ' LastModifiedDateUTC but not a creation date, so the stored creation date
                        ' is not changed by this call.
                        Dim RC As Integer = BillingDB.Billing_RecurringTransactionUpdate(conn, RecurringTransactionRef.RecurringTransactionId, RecurringTransactionRef.AccountId, RecurringTransactionRef.Description, RecurringTransactionRef.StartDateUTC.Ticks, _
                            RecurringTransactionRef.Recurrence, CByte(RecurringTransactionRef.RecurrenceType), RecurringTransactionRef.RecurringFee, RecurringTransactionRef.NextRecurrenceDateUTC.Ticks, RecurringTransactionRef.LastRecurrenceTicks, _
                            RecurringTransactionRef.PromotionCode, RecurringTransactionRef.Quantity, RecurringTransactionRef.LastModifiedDateUTC.Ticks, RecurringTransactionRef.PromotionDurationType, _
                            RecurringTransactionRef.PromotionDuration, CByte(RecurringTransactionRef.PromotionInterval), RecurringTransactionRef.PromotionMoneyWorth, RecurringTransactionRef.PromotionPercentageWorth, RowsAffected)

                        If RC = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_RecurringTransactionUpdate executed successfully.")
                            result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionUpdate")
                            ' For an update, the Result carries the object's existing id, so
                            ' callers get an id from SetInteger on both the insert and the update
                            ' path.
                            result.SetInteger(RecurringTransactionRef.RecurringTransactionId)

                            ' Same exact-type rule as the insert path: a successful update clears
                            ' the flags only for a plain RecurringTransaction.
                            If RecurringTransactionRef.GetType() Is GetType(RecurringTransaction) Then

                                RecurringTransactionRef.IsNew = False
                                RecurringTransactionRef.IsDirty = False
                            End If
                        End If

                    Catch ex As SqlException
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_RecurringTransactionUpdate failed with the following exceptions...")
                        result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionUpdate")

                        For Each err As SqlError In ex.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                        Next

                        result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Recurring Transaction: {0}", ex.StackTrace)

                    Finally
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                            conn.Dispose()
                        End If
                    End Try
                End If
            End If

            Return result

        End Function

        ''' <summary>
        ''' Removes a recurring transaction using only its RecurringTransactionId; no other field of
        ''' the object is read, and the object itself is not changed.
        ''' </summary>
        Friend Function Delete(ByRef RecurringTransactionRef As RecurringTransaction) As Response.Result

            Dim result As New Response.Result
            Dim conn As New SqlClient.SqlConnection

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Recurring Transaction from the database.")

            'now setup the connection for the database call to delete the Recurring Transaction
            conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            Try
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_RecurringTransactionDelete with parameters (@RecurringTransactionId: {0}).", RecurringTransactionRef.RecurringTransactionId))

                Dim RowsAffected As Integer
                Dim RC As Integer = BillingDB.Billing_RecurringTransactionDelete(conn, RecurringTransactionRef.RecurringTransactionId, RowsAffected)

                ' A return code of 0 is reported as success whatever RowsAffected holds. For
                ' example, deleting an id that has no row can still return Success if the
                ' procedure returns 0.
                If RC = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_RecurringTransactionDelete executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionDelete")
                End If

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_RecurringTransactionDelete failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_RecurringTransactionDelete")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next

                ' As in the other database methods, only SqlException is turned into a failure
                ' Result; other exceptions go to the caller once Finally has run.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Recurring Transaction: {0}", ex.StackTrace)

            Finally
                ' Same cleanup rule as the other methods: close and dispose only when the
                ' connection actually opened.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            ' On a non-zero return code, the Result goes back without SetResponse having been
            ' called, as in the read methods.
            Return result
        End Function

#End Region

    End Class
End Namespace
