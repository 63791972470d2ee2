' Manages plan recurring transaction records for billing through one shared engine instance.
' Create fills a new PlanRecurringTransaction from its arguments and an optional promotion, then
' asks that object to save itself. The read, save and delete paths each open their own
' SqlConnection from BillingData's connection string and call one BillingDB stored-procedure
' wrapper, where a return code of 0 counts as success. Results report status code 2 on success, 3
' when a SqlException is caught, and 1 when Create catches any exception. Connections are closed
' in Finally blocks, and stored dates come back as tick counts read as UTC.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Core.Enumerators
Imports System.Text
Imports System.Data.SqlClient

Namespace Billing

    ''' <summary>
    ''' Sealed and reachable only through GetInstance, because the constructor is private; it holds
    ''' no per-call state, so one instance serves every caller.
    ''' </summary>
    Friend NotInheritable Class PlanRecurringTransactionEngine

#Region "Declarations"

        ''' <summary>
        ''' Holds the lazily created single instance; it stays Nothing until the first GetInstance
        ''' call.
        ''' </summary>
        Private Shared _engine As PlanRecurringTransactionEngine

        ''' <summary>
        ''' Passed as the source name in every log call so log lines from this engine can be grouped
        ''' together.
        ''' </summary>
        Private Const ClassName As String = "PlanRecurringTransactionEngine"

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Private, so new instances come only from GetInstance; the debug line is written once per
        ''' instance created.
        ''' </summary>
        Private Sub New()
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Creates the instance on the first call and returns that same object on every later call,
        ''' as long as the shared field is still set.
        ''' </summary>
        Friend Shared Function GetInstance() As PlanRecurringTransactionEngine

            If _engine Is Nothing Then
                _engine = New PlanRecurringTransactionEngine()
            End If

            Return _engine

        End Function

        ''' <summary>
        ''' Builds a new PlanRecurringTransaction, hands it back through
        ''' PlanRecurringTransactionRef, and returns the Result of that object's own Save.
        ''' PromotionRef may be Nothing, in which case promotion defaults are stored.
        ''' </summary>
        Friend Function Create(ByVal PlanCostId As Integer, _
                               ByVal PackageId As Integer, _
                               ByVal AccountId As Integer, _
                               ByVal Description As String, _
                               ByVal StartDate As DateTime, _
                               ByVal Recurrence As Integer, _
                               ByVal RecurrenceType As RecurringTransactionIntervalEnum, _
                               ByVal RecurringFee As Decimal, _
                               ByVal NextRecurrence As DateTime, _
                               ByRef PromotionRef As Promotion, _
                               ByVal Quantity As Integer, _
                               ByRef PlanRecurringTransactionRef As PlanRecurringTransaction) As Result

            Dim result As Result = Nothing

            ' One UtcNow value is read once and used for both the creation and last-modified
            ' dates, so a new record starts with the two equal.
            Dim currentDate As DateTime = DateTime.UtcNow
            ' This marker string is stored as the promotion code whenever no promotion is passed.
            ' The other promotion fields default to zero and CostIntervalTypeEnum.None.
            Dim promotionCode As String = "!$%NULL%$!"
            Dim promotionDurationType As Integer = 0
            Dim promotionDuration As Integer = 0
            Dim promotionInterval As CostIntervalTypeEnum = CostIntervalTypeEnum.None
            Dim promotionMoneyWorth As Decimal = 0
            Dim promotionPercentageWorth As Decimal = 0

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Plan Recurring Transaction.")

            ' Only the promotion's field values are copied; the Promotion object itself is not
            ' kept on the new transaction.
            If (Not PromotionRef Is Nothing) Then

                promotionCode = PromotionRef.PromotionCode
                promotionDurationType = PromotionRef.DurationType
                promotionDuration = PromotionRef.Duration
                promotionInterval = PromotionRef.Interval
                promotionMoneyWorth = PromotionRef.MoneyWorth
                promotionPercentageWorth = PromotionRef.PercentageWorth

            End If

            Try

                ' An id of -1 and VoidInteger64 for the last recurrence are the values a
                ' transaction that has not yet been stored is created with.
                PlanRecurringTransactionRef = New PlanRecurringTransaction(-1, _
                                                                           PlanCostId, _
                                                                           PackageId, _
                                                                           AccountId, _
                                                                           Description, _
                                                                           StartDate, _
                                                                           Recurrence, _
                                                                           RecurrenceType, _
                                                                           RecurringFee, _
                                                                           NextRecurrence, _
                                                                           Structures.VoidValue.VoidInteger64, _
                                                                           promotionCode, _
                                                                           Quantity, _
                                                                           currentDate, _
                                                                           currentDate, _
                                                                           promotionDurationType, _
                                                                           promotionDuration, _
                                                                           promotionInterval, _
                                                                           promotionMoneyWorth, _
                                                                           promotionPercentageWorth)

                ' Persisting is left to the object's own Save. A non-success result is returned as
                ' is and only logged, not turned into an exception.
                result = PlanRecurringTransactionRef.Save()

                ' Only the log message depends on the status; the same result is returned either
                ' way.
                If result.Status = ResponseStatus.Success Then
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Plan Recurring Transaction Id {0} for Account Id {1}.", PlanRecurringTransactionRef.RecurringTransactionId, PlanRecurringTransactionRef.AccountId))
                Else
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Plan Recurring Transaction for Account Id {0}.", AccountId))
                End If

            Catch ex As Exception

                ' Any exception lands here, including one from the constructor. If the constructor
                ' threw, the ByRef argument still holds what the caller passed in. If Save threw,
                ' it already holds the new object.
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Plan Recurring Transaction.", ex.Message))
                ' A fresh Result replaces whatever Save might have produced, and code 1 marks this
                ' catch-all failure.
                result = New Result()
                result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' Only the stack trace goes into AdvancedErrors; the message appears in the log
                ' line above.
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Recurring Transaction: {0}.", ex.StackTrace)

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Loads one transaction by id into PlanRecurringTransactionRef. The caller's variable is
        ''' replaced only when a row comes back.
        ''' </summary>
        Friend Function GetRecurringTransaction(ByVal RecurringTransactionId As Integer, ByRef PlanRecurringTransactionRef As PlanRecurringTransaction) As Result

            Dim result As New Result()

            ' Each call opens its own connection, which the Finally block closes and disposes.
            Dim conn As New SqlConnection()
            Dim sqlRead As IDataReader = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                 "GetRecurringTransaction", "Attempting to retrieve a Plan Recurring Transaction from the database.")

            conn.ConnectionString = BillingData.GetInstance.GetConnStr

            Try

                conn.Open()
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", String.Format("Executing stored procedure Billing_PlanRecurringTransactionGet with parameters (@RecurringTransactionId: {0}).", RecurringTransactionId))

                ' The wrapper takes the open connection and fills sqlRead. Only return code 0 is
                ' handled. Any other code leaves the result as constructed, with no response set,
                ' and nothing is assigned to the ByRef argument.
                Select Case BillingDB.Billing_PlanRecurringTransactionGet(conn, _
                    RecurringTransactionId, sqlRead)

                    Case 0 'success

                        ' At most one row is read. If none comes back, the ByRef argument keeps
                        ' its old value but the call still reports success. Date columns hold tick
                        ' counts, so a stored 10,000,000 becomes one second after
                        ' DateTime.MinValue, marked as UTC. A DBNull in any column makes CType
                        ' throw InvalidCastException, which the SqlException handler does not
                        ' catch, so it reaches the caller after Finally runs.
                        If sqlRead.Read() Then

                            'create new modRecTransObject from data returned from datareader first
                            PlanRecurringTransactionRef = New PlanRecurringTransaction(CType(sqlRead("RecurringTransactionId"), Integer), _
                                                                                       CType(sqlRead("PlanCostId"), Integer), _
                                                                                       CType(sqlRead("PackageId"), Integer), _
                                                                                       CType(sqlRead("AccountId"), Integer), _
                                                                                       CType(sqlRead("Description"), String), _
                                                                                       New DateTime(CType(sqlRead("StartDate"), Long), DateTimeKind.Utc), _
                                                                                       CType(sqlRead("Recurrence"), Integer), _
                                                                                       CType(sqlRead("RecurrenceType"), Byte), _
                                                                                       CType(sqlRead("RecurringFee"), Decimal), _
                                                                                       New DateTime(CType(sqlRead("NextRecurrence"), Long), DateTimeKind.Utc), _
                                                                                       CType(sqlRead("LastRecurrence"), Long), _
                                                                                       CType(sqlRead("PromotionCode"), String), _
                                                                                       CType(sqlRead("Quantity"), Integer), _
                                                                                       New DateTime(CType(sqlRead("CreationDate"), Long), DateTimeKind.Utc), _
                                                                                       New DateTime(CType(sqlRead("LastModifiedDate"), Long), DateTimeKind.Utc), _
                                                                                       CType(sqlRead("PromotionDurationType"), Integer), _
                                                                                       CType(sqlRead("PromotionDuration"), Integer), _
                                                                                       CType(sqlRead("PromotionInterval"), Byte), _
                                                                                       CType(sqlRead("PromotionMoneyWorth"), Decimal), _
                                                                                       CType(sqlRead("PromotionPercentageWorth"), Decimal))

                        End If

                        ' The reader is closed once the row is mapped. The Finally block still
                        ' disposes it.
                        sqlRead.Close()

                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", "The stored procedure Billing_PlanRecurringTransactionGet executed successfully.")

                        ' Code 2 is the success code used throughout this engine, and the
                        ' procedure name is attached as extra detail.
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionGet")

                        Exit Select

                End Select

            Catch sex As SqlException

                ' Only SqlException is handled. It sets failure code 3 and logs each individual
                ' server error below.
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", "The stored procedure Billing_PlanRecurringTransactionGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionGet")

                ' A SqlException can carry several errors, and each is logged with its procedure,
                ' number and message.
                For Each sqlErr As SqlError In sex.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                ' The stack trace is kept alongside the requested id so the failing lookup can be
                ' identified.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Plan Recurring Transaction Id: {0}: {1}", RecurringTransactionId, sex.StackTrace)

            Finally

                ' The reader is disposed even when mapping threw partway through a row.
                If Not sqlRead Is Nothing Then
                    sqlRead.Dispose()
                End If

                ' The close and dispose run only when the connection is open. If Open itself
                ' threw, the state is not Open and this step is skipped.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

            Return result
        End Function

        ''' <summary>
        ''' Reads every transaction for an account and appends each one to the collection the caller
        ''' passes. That collection must already exist, because Add is called on it directly.
        ''' </summary>
        Friend Function GetRecurringTransactions(ByVal AccountId As Integer, ByRef PlanRecurringTransactionsRef As PlanRecurringTransactionCollection) As Result

            Dim result As New Result()

            Dim conn As New SqlConnection()
            Dim sqlRead As IDataReader = Nothing
            ' Reused for each row; every iteration builds a new object before adding it.
            Dim recurringTransaction As PlanRecurringTransaction = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                 "GetRecurringTransactions", "Attempting to retrieve Plan Recurring Transactions from the database.")

            conn.ConnectionString = BillingData.GetInstance.GetConnStr

            Try

                conn.Open()
                ' Only the account id is sent to the procedure, so filtering by account happens on
                ' the database side.
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", String.Format("Executing stored procedure Billing_PlanRecurringTransactionsGet with parameters (@AccountId: {0}).", AccountId))

                Select Case BillingDB.Billing_PlanRecurringTransactionsGet(conn, _
                    AccountId, sqlRead)

                    Case 0 'success

                        ' Rows are mapped the same way as in GetRecurringTransaction. Nothing
                        ' clears the collection first, so earlier entries stay, and calling twice
                        ' with the same collection adds each row twice.
                        While sqlRead.Read()

                            'create new modRecTransObject from data returned from datareader first
                            recurringTransaction = New PlanRecurringTransaction(CType(sqlRead("RecurringTransactionId"), Integer), _
                                                                                CType(sqlRead("PlanCostId"), Integer), _
                                                                                CType(sqlRead("PackageId"), Integer), _
                                                                                CType(sqlRead("AccountId"), Integer), _
                                                                                CType(sqlRead("Description"), String), _
                                                                                New DateTime(CType(sqlRead("StartDate"), Long), DateTimeKind.Utc), _
                                                                                CType(sqlRead("Recurrence"), Integer), _
                                                                                CType(sqlRead("RecurrenceType"), Byte), _
                                                                                CType(sqlRead("RecurringFee"), Decimal), _
                                                                                New DateTime(CType(sqlRead("NextRecurrence"), Long), DateTimeKind.Utc), _
                                                                                CType(sqlRead("LastRecurrence"), Long), _
                                                                                CType(sqlRead("PromotionCode"), String), _
                                                                                CType(sqlRead("Quantity"), Integer), _
                                                                                New DateTime(CType(sqlRead("CreationDate"), Long), DateTimeKind.Utc), _
                                                                                New DateTime(CType(sqlRead("LastModifiedDate"), Long), DateTimeKind.Utc), _
                                                                                CType(sqlRead("PromotionDurationType"), Integer), _
                                                                                CType(sqlRead("PromotionDuration"), Integer), _
                                                                                CType(sqlRead("PromotionInterval"), Byte), _
                                                                                CType(sqlRead("PromotionMoneyWorth"), Decimal), _
                                                                                CType(sqlRead("PromotionPercentageWorth"), Decimal))

                            ' If a row fails to map, the rows already added stay in the collection
                            ' while the exception leaves this method.
                            PlanRecurringTransactionsRef.Add(recurringTransaction)

                        End While

                        sqlRead.Close()

                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "The stored procedure Billing_PlanRecurringTransactionsGet executed successfully.")

                        ' Success is reported even when the account has no rows and the collection
                        ' is left unchanged.
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionsGet")

                        Exit Select

                End Select

            Catch sex As SqlException

                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "The stored procedure Billing_PlanRecurringTransactionsGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionsGet")

                For Each sqlErr As SqlError In sex.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                ' The account id is included so the failing query can be matched to its input.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plan Recurring Transactions for Account Id: {0}: {1}", AccountId, sex.StackTrace)

            Finally

                If Not sqlRead Is Nothing Then
                    sqlRead.Dispose()
                End If

                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

            Return result
        End Function

        ''' <summary>
        ''' Inserts the object when IsNew is set, updates it when only IsDirty is set, and does
        ''' nothing when neither flag is set. On success both flags are cleared.
        ''' </summary>
        Friend Function Save(ByRef PlanRecurringTransactionRef As PlanRecurringTransaction) As Result

            Dim result As New Result()

            Dim conn As New SqlConnection()
            ' Builds only the parameter text for the debug log; it is not sent to the database.
            Dim sb As New StringBuilder()
            Dim recurringTransactionId As Integer

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                "Save", "Attempting to save Plan Recurring Transaction data to the database.")

            ' IsNew is checked first, so a new object goes to the add procedure even if it is also
            ' marked dirty.
            If PlanRecurringTransactionRef.IsNew Then

                conn.ConnectionString = BillingData.GetInstance.GetConnStr

                Try

                    ' The logged parameters are the same three values passed to the add procedure
                    ' below.
                    sb.AppendFormat("(@RecurringTransactionId: {0}, @PlanCostId: {1}, ", PlanRecurringTransactionRef.RecurringTransactionId, PlanRecurringTransactionRef.PlanCostId)
                    sb.AppendFormat("@PackageId: {0})", PlanRecurringTransactionRef.PackageId)

                    conn.Open()
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_PlanRecurringTransactionAdd with parameters {0}.", sb.ToString()))

                    ' The wrapper receives the object's RecurringTransactionId, PlanCostId and
                    ' PackageId, plus the local integer for its output. Other fields of the object
                    ' are not passed here.
                    Select Case BillingDB.Billing_PlanRecurringTransactionAdd(conn, _
                        PlanRecurringTransactionRef.RecurringTransactionId, _
                        PlanRecurringTransactionRef.PlanCostId, _
                        PlanRecurringTransactionRef.PackageId, _
                        recurringTransactionId)

                        Case 0 'success

                            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PlanRecurringTransactionAdd executed successfully.")

                            result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionAdd")
                            ' The integer placed on the result is the object's
                            ' RecurringTransactionId as it stands, not the local value filled by
                            ' the procedure.
                            result.SetInteger(PlanRecurringTransactionRef.RecurringTransactionId)

                            ' Clearing both flags means a later Save with no changes makes no
                            ' database call.
                            PlanRecurringTransactionRef.IsNew = False
                            PlanRecurringTransactionRef.IsDirty = False

                            Exit Select

                    End Select

                Catch sex As SqlException

                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PlanRecurringTransactionAdd failed with the following exceptions...")
                    result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionAdd")

                    For Each sqlErr As SqlError In sex.Errors
                        Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan Recurring Transaction: {0} : {1}", sex.Message, sex.StackTrace)

                Finally

                    ' The same close-if-open rule applies here as in the read methods.
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If

                End Try

            Else

                ' When the object is neither new nor dirty, no connection is opened, and the
                ' result is returned as constructed with no response set.
                If PlanRecurringTransactionRef.IsDirty Then

                    conn.ConnectionString = BillingData.GetInstance.GetConnStr

                    Try

                        ' The log text and the procedure arguments match the insert branch; only
                        ' the procedure called differs.
                        sb.AppendFormat("(@RecurringTransactionId: {0}, @PlanCostId: {1}, ", PlanRecurringTransactionRef.RecurringTransactionId, PlanRecurringTransactionRef.PlanCostId)
                        sb.AppendFormat("@PackageId: {0})", PlanRecurringTransactionRef.PackageId)

                        conn.Open()
                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_PlanRecurringTransactionUpdate with parameters {0}.", sb.ToString()))

                        ' The update wrapper receives the same three values and output variable as
                        ' the add call.
                        Select Case BillingDB.Billing_PlanRecurringTransactionUpdate(conn, _
                            PlanRecurringTransactionRef.RecurringTransactionId, _
                            PlanRecurringTransactionRef.PlanCostId, _
                            PlanRecurringTransactionRef.PackageId, _
                            recurringTransactionId)

                            Case 0 'success

                                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PlanRecurringTransactionUpdate executed successfully.")

                                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionUpdate")
                                result.SetInteger(PlanRecurringTransactionRef.RecurringTransactionId)

                                ' IsNew is already False on this branch. Setting it again keeps
                                ' both branches leaving the object in the same clean state.
                                PlanRecurringTransactionRef.IsNew = False
                                PlanRecurringTransactionRef.IsDirty = False

                                Exit Select

                        End Select

                    Catch sex As SqlException

                        Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PlanRecurringTransactionUpdate failed with the following exceptions...")
                        result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionUpdate")

                        For Each sqlErr As SqlError In sex.Errors
                            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                        Next

                        ' The failure is recorded with code 3 and the procedure name set above;
                        ' this text includes the exception message as well as its stack trace.
                        result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan Recurring Transaction: {0} : {1}", sex.Message, sex.StackTrace)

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
        ''' Deletes the stored row identified by the object's RecurringTransactionId. The object
        ''' itself is neither cleared nor flagged as deleted here.
        ''' </summary>
        Friend Function Delete(ByRef PlanRecurringTransactionRef As PlanRecurringTransaction) As Result

            Dim result As New Result()

            Dim conn As New SqlConnection()
            ' Receives the wrapper's output value; nothing after the call reads it.
            Dim recurringTransactionId As Integer

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Plan Recurring Transaction from the database.")

            conn.ConnectionString = BillingData.GetInstance.GetConnStr

            Try

                conn.Open()
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_PlanRecurringTransactionDelete with parameters (@RecurringTransactionId: {0}).", PlanRecurringTransactionRef.RecurringTransactionId))

                ' Only the id is sent. As in the other methods, a return code other than 0 leaves
                ' the result with no response set.
                Select Case BillingDB.Billing_PlanRecurringTransactionDelete(conn, _
                    PlanRecurringTransactionRef.RecurringTransactionId, recurringTransactionId)

                    Case 0 'success

                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_PlanRecurringTransactionDelete executed successfully.")

                        ' Success does not change IsNew or IsDirty, so a later Save on the same
                        ' object still takes whichever branch its flags select.
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionDelete")

                        Exit Select

                End Select

            Catch sex As SqlException

                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_PlanRecurringTransactionDelete failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanRecurringTransactionDelete")

                For Each sqlErr As SqlError In sex.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                ' Unlike Save, this message carries only the stack trace, not the exception
                ' message, which is logged per error above.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan Recurring Transaction: {0}", sex.StackTrace)

            Finally

                ' There is no reader here, so the connection is the only resource released.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

            ' The result returns with its response set by the success branch or the SqlException
            ' handler, or with none set for an unhandled return code.
            Return result

        End Function

#End Region

    End Class

End Namespace
