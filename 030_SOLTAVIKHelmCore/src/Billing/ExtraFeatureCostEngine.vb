' Wraps billing stored procedures for extra-feature costs behind one shared engine instance:
' creating, fetching one or all costs of a feature, listing the recurring transactions tied to a
' cost, saving, and deleting. Each database method opens its own connection from the billing
' connection string, calls one BillingDB procedure, maps the reader rows into entity objects
' handed back through ByRef arguments, and reports the outcome as a Result. Success sets code 2, a
' SqlException sets Failure with code 3 plus per-error log lines and the stack trace in
' AdvancedErrors, and Create maps any other exception to code 1. Timestamps cross the database
' boundary as Long tick counts and are rebuilt as UTC DateTime values on read.
Option Strict On

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Namespace Billing
    ''' <summary>
    ''' Not inheritable and constructed only through GetInstance, so every caller in the assembly
    ''' works with the same engine object, which holds no per-call state.
    ''' </summary>
    Friend NotInheritable Class ExtraFeatureCostEngine

        ''' <summary>
        ''' Lazily filled by GetInstance on the first call and then reused for the life of the
        ''' process.
        ''' </summary>
        Private Shared _engine As ExtraFeatureCostEngine
        Private Const ClassName As String = "ExtraFeatureCostEngine"


#Region "Constructors"

        ''' <summary>
        ''' Private so that instances can only come from GetInstance; it only writes a debug log
        ''' line.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' Returns the shared engine, creating it on first use; later calls return the same object
        ''' without logging again.
        ''' </summary>
        Friend Shared Function GetInstance() As ExtraFeatureCostEngine
            If _engine Is Nothing Then
                _engine = New ExtraFeatureCostEngine
            End If

            Return _engine
        End Function

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Builds a new cost in memory and persists it through the entity's own Save, returning
        ''' that call's Result. AvailableStartDate and AvailableEndDate are tick counts and pass
        ''' through unchanged. The ByRef argument receives the new object before saving, so the
        ''' caller holds it even when the save reports failure.
        ''' </summary>
        Friend Function Create(ByVal ExtraFeatureId As Integer, ByVal Recurrence As Integer, ByVal RecurrenceType As CostIntervalTypeEnum,
                               ByVal SetupFee As Decimal, ByVal RecurringFee As Decimal, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long,
                               ByVal IsAvailable As Boolean, ByRef ExtraFeatureCostRef As ExtraFeatureCost) As Result
            Dim response As Result = Nothing
            ' Read once so the creation and last-modified stamps of a new cost are identical.
            Dim dateCreated As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Extra Feature Cost.")
            Try
                ' -1 marks an identifier not yet issued by the database; both date arguments take
                ' the same UTC instant captured above.
                ExtraFeatureCostRef = New ExtraFeatureCost(-1, ExtraFeatureId, Recurrence, RecurrenceType, SetupFee, RecurringFee, IsAvailable, AvailableStartDate, AvailableEndDate, dateCreated, dateCreated)
                ' Whatever Result the entity's Save returns becomes this method's Result
                ' unchanged, including its status and codes.
                response = ExtraFeatureCostRef.Save()
                ' Only the status is inspected here; the identifier logged on success is whatever
                ' the entity reports after its Save.
                If response.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Extra Feature Cost Id {0} for Extra Feature Id {1}.", ExtraFeatureCostRef.ExtraFeatureCostId, ExtraFeatureCostRef.ExtraFeatureId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Extra Feature Cost for Extra Feature Id {0}.", ExtraFeatureId))
                End If
            Catch ex As Exception
                ' Any exception type lands here, unlike the data methods below, which catch only
                ' SqlException.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create an Extra Feature Cost.", ex.Message))
                response = New Result()
                ' Code 1 distinguishes an unexpected exception in Create from the code 3 used for
                ' SQL failures elsewhere.
                response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' Only the stack trace goes into AdvancedErrors; the message text goes to the
                ' error log above.
                response.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Extra Feature Cost: {0}.", ex.StackTrace)
            End Try
            Return response
        End Function

        ''' <summary>
        ''' Loads one cost by its identifier into the ByRef argument. When the procedure returns 0
        ''' but yields no row, the argument keeps whatever value it had and the Result still reports
        ''' success, so callers must check the reference themselves.
        ''' </summary>
        Friend Function GetExtraFeatureCost(ByVal ExtraFeatureCostId As Integer, ByRef ExtraFeatureCostRef As ExtraFeatureCost) As Result
            Dim response As New Result()
            ' Created outside the Try so the Finally block can inspect its State even when Open
            ' throws.
            Dim conn As New SqlConnection()
            ' Starts as Nothing so cleanup can tell whether the data layer ever handed a reader
            ' back.
            Dim reader As IDataReader = Nothing
            Dim returnCode As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCost", "Attempting to retrieve an Extra Feature Cost from the database.")

            ' The connection string comes from the shared billing data singleton on every call;
            ' nothing is cached here.
            conn.ConnectionString = BillingData.GetInstance.GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCost", String.Format("Executing stored procedure Billing_ExtraFeatureCostGet with parameters (@ExtraFeatureCostId: {0}).", ExtraFeatureCostId))
                ' The reader is returned through the ByRef argument, and the procedure's return
                ' code decides whether it is read at all.
                returnCode = BillingDB.Billing_ExtraFeatureCostGet(conn, ExtraFeatureCostId, reader)

                ' A nonzero code leaves the Result as freshly constructed, with no status set by
                ' this method.
                If returnCode = 0 Then
                    ' Read is called once, so only the first row is used even if the procedure
                    ' returns more.
                    If reader.Read Then
                        ' Column order here must match the entity constructor's parameter order.
                        ' RecurrenceType is stored as a byte and cast to the enum, availability
                        ' bounds stay raw ticks, and creation and modification ticks become UTC
                        ' DateTime values. A DBNull in any column raises a cast exception that is
                        ' not caught here, though the Finally still runs.
                        ExtraFeatureCostRef = New ExtraFeatureCost(CInt(reader("ExtraFeatureCostId")),
                                                                   CInt(reader("ExtraFeatureId")),
                                                                   CInt(reader("Recurrence")),
                                                                   CType(CByte(reader("RecurrenceType")), CostIntervalTypeEnum),
                                                                   CDec(reader("SetupFee")),
                                                                   CDec(reader("RecurringFee")),
                                                                   CBool(reader("IsAvailable")),
                                                                   CLng(reader("AvailableStartDate")),
                                                                   CLng(reader("AvailableEndDate")),
                                                                   New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc),
                                                                   New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                    End If
                    ' Closed explicitly before logging success; the Finally block still disposes
                    ' it afterwards.
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCost", "The stored procedure Billing_ExtraFeatureCostGet executed successfully.")
                    ' Code 2 is the shared success code for every data method in this engine; the
                    ' trailing argument records which procedure ran.
                    response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostGet")
                End If
            Catch ex As SqlException
                ' Only SqlException is handled; any other exception type leaves the method after
                ' the Finally block runs.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCost", "The stored procedure Billing_ExtraFeatureCostGet failed with the following exceptions...")
                response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostGet")
                ' One SqlException can carry several SqlError entries, and each gets its own log
                ' line with procedure, number and message.
                For Each err As SqlError In ex.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCost", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next
                ' The stack trace, not the message, goes into AdvancedErrors, tagged with the
                ' requested identifier.
                response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Extra Feature Cost Id {0}): {1}", ExtraFeatureCostId, ex.StackTrace)
            Finally
                ' Runs on success, on a handled SqlException, and when an unhandled exception is
                ' leaving the method.
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                ' Close and Dispose are both tied to the Open state, so a connection that never
                ' opened skips both calls.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            ' Callers should read the status before trusting the ByRef output.
            Return response
        End Function

        ''' <summary>
        ''' Appends every cost row for one extra feature to a collection the caller supplies. The
        ''' method calls Add on it without creating one, so a non-null collection must be passed in.
        ''' Existing items are kept, and an empty result set leaves the collection as it was while
        ''' still reporting success.
        ''' </summary>
        Friend Function GetExtraFeatureCosts(ByVal ExtraFeatureId As Integer, ByRef ExtraFeatureCostsRef As ExtraFeatureCostCollection) As Result
            Dim response As New Result()
            Dim conn As New SqlConnection()
            Dim reader As IDataReader = Nothing
            Dim extraFeatureCostItem As ExtraFeatureCost = Nothing
            Dim returnCode As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCosts", "Attempting to retrieve Extra Feature Costs from the database.")

            conn.ConnectionString = BillingData.GetInstance.GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCosts", String.Format("Executing stored procedure Billing_ExtraFeatureCostsGet with parameters (@ExtraFeatureId: {0}).", ExtraFeatureId))
                ' Same ByRef reader and return-code pattern as the single-cost lookup, keyed by
                ' the feature identifier instead.
                returnCode = BillingDB.Billing_ExtraFeatureCostsGet(conn, ExtraFeatureId, reader)

                If returnCode = 0 Then
                    ' Each row becomes a new entity; for example, three rows returned for feature
                    ' 12 add three items, in the order the procedure yields them.
                    While reader.Read
                        extraFeatureCostItem = New ExtraFeatureCost(CInt(reader("ExtraFeatureCostId")),
                                                                    CInt(reader("ExtraFeatureId")),
                                                                    CInt(reader("Recurrence")),
                                                                    CType(CByte(reader("RecurrenceType")), CostIntervalTypeEnum),
                                                                    CDec(reader("SetupFee")),
                                                                    CDec(reader("RecurringFee")),
                                                                    CBool(reader("IsAvailable")),
                                                                    CLng(reader("AvailableStartDate")),
                                                                    CLng(reader("AvailableEndDate")),
                                                                    New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc),
                                                                    New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                        ' The collection is only appended to, so calling twice with the same
                        ' collection duplicates the rows.
                        ExtraFeatureCostsRef.Add(extraFeatureCostItem)
                    End While
                    ' Reached only after the last row, so a cast failure midway leaves the rows
                    ' already added in the caller's collection.
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCosts", "The stored procedure Billing_ExtraFeatureCostsGet executed successfully.")
                    ' Success is reported whether zero or many rows were read.
                    response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostsGet")
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCosts", "The stored procedure Billing_ExtraFeatureCostsGet failed with the following exceptions...")
                response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostsGet")
                For Each err As SqlError In ex.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatureCosts", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next
                response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Extra Feature Costs for Extra Feature Id {0}): {1}", ExtraFeatureId, ex.StackTrace)
            Finally
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return response
        End Function

        ''' <summary>
        ''' Fills a caller-supplied collection with the recurring transactions that reference one
        ''' cost, for example to see which accounts are billed against it before changing or
        ''' deleting that cost. As with the costs list, the collection must be non-null and is
        ''' appended to, never cleared.
        ''' </summary>
        Friend Function GetRecurringTransactions(ByVal ExtraFeatureCostId As Integer, ByRef ExtraFeatureRecurringTransactionsRef As ExtraFeatureRecurringTransactionCollection) As Result
            Dim response As New Result()
            Dim conn As New SqlConnection()
            Dim reader As IDataReader = Nothing
            Dim recurringTransaction As ExtraFeatureRecurringTransaction = Nothing
            Dim returnCode As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "Attempting to retrieve Extra Feature Recurring Transactions from the database.")

            conn.ConnectionString = BillingData.GetInstance.GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", String.Format("Executing stored procedure Billing_ExtraFeatureRecurringTransactionsByCostGet with parameters (@ExtraFeatureCostId: {0}).", ExtraFeatureCostId))
                ' Keyed by the cost identifier, so the rows can span many accounts and package
                ' features.
                returnCode = BillingDB.Billing_ExtraFeatureRecurringTransactionsByCostGet(conn, ExtraFeatureCostId, reader)

                If returnCode = 0 Then
                    While reader.Read
                        ' Most tick columns become UTC DateTime values, but LastRecurrence is
                        ' passed on as a raw Long. RecurrenceType casts to the transaction
                        ' interval enum while PromotionInterval casts to the cost interval enum,
                        ' both from stored bytes. CStr on Description and PromotionCode throws if
                        ' either column is DBNull.
                        recurringTransaction = New ExtraFeatureRecurringTransaction(CInt(reader("RecurringTransactionId")),
                                                                                    CInt(reader("PackageExtraFeatureId")),
                                                                                    CInt(reader("ExtraFeatureCostId")),
                                                                                    CInt(reader("AccountId")),
                                                                                    CStr(reader("Description")),
                                                                                    New DateTime(CLng(reader("StartDate")), DateTimeKind.Utc),
                                                                                    CInt(reader("Recurrence")),
                                                                                    CType(CByte(reader("RecurrenceType")), Core.Enumerators.RecurringTransactionIntervalEnum),
                                                                                    CDec(reader("RecurringFee")),
                                                                                    New DateTime(CLng(reader("NextRecurrence")), DateTimeKind.Utc),
                                                                                    CLng(reader("LastRecurrence")),
                                                                                    CStr(reader("PromotionCode")),
                                                                                    CInt(reader("Quantity")),
                                                                                    New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc),
                                                                                    New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc),
                                                                                    CInt(reader("PromotionDurationType")),
                                                                                    CInt(reader("PromotionDuration")),
                                                                                    CType(CByte(reader("PromotionInterval")), Core.Enumerators.CostIntervalTypeEnum),
                                                                                    CDec(reader("PromotionMoneyWorth")),
                                                                                    CDec(reader("PromotionPercentageWorth")))
                        ' The order of the added items follows the procedure's result order.
                        ExtraFeatureRecurringTransactionsRef.Add(recurringTransaction)
                    End While
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "The stored procedure Billing_ExtraFeatureRecurringTransactionsByCostGet executed successfully.")
                    response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionsByCostGet")
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "The stored procedure Billing_ExtraFeatureRecurringTransactionsByCostGet failed with the following exceptions...")
                response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionsByCostGet")
                For Each err As SqlError In ex.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next
                response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Extra Feature Recurring Transactions for Extra Feature Cost Id: {0}: {1}", ExtraFeatureCostId, ex.StackTrace)
            Finally
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return response
        End Function

        ''' <summary>
        ''' Persists the entity according to its flags. IsNew=True goes to the add procedure
        ''' regardless of IsDirty; IsNew=False with IsDirty=True goes to the update procedure; both
        ''' False makes no database call and returns a Result with no status set. On success both
        ''' flags are cleared, and on failure they stay as they were, so a retry takes the same
        ''' branch.
        ''' </summary>
        Friend Function Save(ByRef ExtraFeatureCostRef As ExtraFeatureCost) As Result
            Dim response As New Result()
            Dim conn As New SqlConnection()
            ' Builds only the parameter text written to the debug log; the procedure receives
            ' typed arguments, not this string.
            Dim sql As New StringBuilder()
            Dim newExtraFeatureCostId, returnValue, returnCode As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Extra Feature Cost data to the database.")
            ' A new entity is inserted even if it is also marked dirty, because this test comes
            ' before the dirty check.
            If ExtraFeatureCostRef.IsNew Then
                conn.ConnectionString = BillingData.GetInstance.GetConnStr()

                Try
                    ' Numbers and booleans are formatted with the current culture, so decimal
                    ' separators in the log can vary by machine.
                    sql.AppendFormat("(@ExtraFeatureId: {0}, @Recurrence: {1}, ",
                                     ExtraFeatureCostRef.ExtraFeatureId,
                                     ExtraFeatureCostRef.Recurrence)
                    sql.AppendFormat("@SetupFee: {0}, @RecurringFee: {1}, ",
                                     ExtraFeatureCostRef.SetupFee,
                                     ExtraFeatureCostRef.RecurringFee)
                    sql.AppendFormat("@IsAvailable: {0}, @AvailableStartDate: {1}, ",
                                     ExtraFeatureCostRef.IsAvailable,
                                     ExtraFeatureCostRef.AvailableStartDateTicks)
                    sql.AppendFormat("@AvailableEndDate: {0}, @CreationDate: {1}, ",
                                     ExtraFeatureCostRef.AvailableEndDateTicks,
                                     ExtraFeatureCostRef.CreationDateUTC.Ticks)
                    sql.AppendFormat("@CreationDate: {0})",
                                     ExtraFeatureCostRef.CreationDateUTC.Ticks)

                    ' Opened only after the log text is built, so a formatting problem never
                    ' leaves a connection open.
                    conn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_ExtraFeatureCostAdd with parameters {0}.", sql.ToString()))
                    ' newExtraFeatureCostId and returnValue are ByRef outputs filled by the
                    ' procedure; only the return code is tested afterwards. The creation ticks
                    ' supply the initial stamp for the new row.
                    returnCode = BillingDB.Billing_ExtraFeatureCostAdd(conn,
                                                                       ExtraFeatureCostRef.ExtraFeatureId,
                                                                       ExtraFeatureCostRef.Recurrence,
                                                                       ExtraFeatureCostRef.RecurrenceType,
                                                                       ExtraFeatureCostRef.SetupFee,
                                                                       ExtraFeatureCostRef.RecurringFee,
                                                                       ExtraFeatureCostRef.IsAvailable,
                                                                       ExtraFeatureCostRef.AvailableStartDateTicks,
                                                                       ExtraFeatureCostRef.AvailableEndDateTicks,
                                                                       ExtraFeatureCostRef.CreationDateUTC.Ticks,
                                                                       newExtraFeatureCostId,
                                                                       returnValue)

                    ' The entity itself is not given the new identifier here; the caller gets it
                    ' from the Result's integer.
                    If returnCode = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureCostAdd executed successfully.")
                        response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostAdd")
                        ' Carries the identifier issued by the database, for example 57 for the
                        ' row just inserted.
                        response.SetInteger(newExtraFeatureCostId)
                        ' Clearing IsNew means a later Save of the same object takes the update
                        ' branch instead of inserting again.
                        ExtraFeatureCostRef.IsNew = False
                        ExtraFeatureCostRef.IsDirty = False
                    End If
                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureCostAdd failed with the following exceptions...")
                    response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostAdd")
                    For Each err As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                    Next
                    response.AdvancedErrors = String.Format("An exception occurred while attempting to add an Extra Feature Cost: {0}", ex.StackTrace)
                Finally
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            ElseIf ExtraFeatureCostRef.IsDirty Then
                ' Reached only for an existing entity with pending changes.
                conn.ConnectionString = BillingData.GetInstance.GetConnStr()

                Try
                    ' The identifier comes first because it selects the row the update changes.
                    sql.AppendFormat("(@ExtraFeatureCostId: {0}, @ExtraFeatureId: {1}, ",
                                     ExtraFeatureCostRef.ExtraFeatureCostId,
                                     ExtraFeatureCostRef.ExtraFeatureId)
                    sql.AppendFormat("@Recurrence: {0} @SetupFee: {1}, ",
                                     ExtraFeatureCostRef.Recurrence,
                                     ExtraFeatureCostRef.SetupFee)
                    sql.AppendFormat("@RecurringFee: {0}, @IsAvailable: {1}, ",
                                     ExtraFeatureCostRef.RecurringFee,
                                     ExtraFeatureCostRef.IsAvailable)
                    sql.AppendFormat("@AvailableStartDate: {0}, @AvailableEndDate: {1}, ",
                                     ExtraFeatureCostRef.AvailableStartDateTicks,
                                     ExtraFeatureCostRef.AvailableEndDateTicks)
                    ' Only the last-modified stamp is sent on update; the creation stamp is left
                    ' as stored.
                    sql.AppendFormat("@LastModifiedDate: {0})",
                                     ExtraFeatureCostRef.LastModifiedDateUTC.Ticks)

                    conn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_ExtraFeatureCostUpdate with parameters {0}.", sql.ToString()))
                    ' The entity's current LastModifiedDateUTC is sent as is; this method does not
                    ' refresh it before saving.
                    returnCode = BillingDB.Billing_ExtraFeatureCostUpdate(conn,
                                                                          ExtraFeatureCostRef.ExtraFeatureCostId,
                                                                          ExtraFeatureCostRef.ExtraFeatureId,
                                                                          ExtraFeatureCostRef.Recurrence,
                                                                          ExtraFeatureCostRef.RecurrenceType,
                                                                          ExtraFeatureCostRef.SetupFee,
                                                                          ExtraFeatureCostRef.RecurringFee,
                                                                          ExtraFeatureCostRef.IsAvailable,
                                                                          ExtraFeatureCostRef.AvailableStartDateTicks,
                                                                          ExtraFeatureCostRef.AvailableEndDateTicks,
                                                                          ExtraFeatureCostRef.LastModifiedDateUTC.Ticks,
                                                                          returnValue)

                    ' On success the Result's integer echoes the existing identifier, so callers
                    ' read it the same way for inserts and updates.
                    If returnCode = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureCostUpdate executed successfully.")
                        response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostUpdate")
                        ' Returning the unchanged identifier keeps the Result shape the same as in
                        ' the insert branch.
                        response.SetInteger(ExtraFeatureCostRef.ExtraFeatureCostId)
                        ExtraFeatureCostRef.IsNew = False
                        ExtraFeatureCostRef.IsDirty = False
                    End If
                Catch ex As SqlException
                    ' Same logging and code 3 as the insert branch, distinguished only by the
                    ' procedure name.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureCostUpdate failed with the following exceptions...")
                    response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostUpdate")
                    For Each err As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                    Next
                    response.AdvancedErrors = String.Format("An exception occurred while attempting to update an Extra Feature Cost: {0}", ex.StackTrace)
                Finally
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            End If
            ' When neither flag is set, this returns the untouched Result without opening a
            ' connection.
            Return response
        End Function

        ''' <summary>
        ''' Removes the stored row by the entity's identifier. The entity's IsNew and IsDirty flags
        ''' are left as they were, so the object itself does not record that it was deleted.
        ''' </summary>
        Friend Function Delete(ByRef ExtraFeatureCostRef As ExtraFeatureCost) As Result
            Dim response As New Result()
            Dim conn As New SqlConnection()
            Dim returnValue As Integer
            Dim returnCode As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Extra Feature Cost from the database.")

            conn.ConnectionString = BillingData.GetInstance.GetConnStr()

            Try
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_ExtraFeatureCostDelete with parameters (@ExtraFeatureCostId: {0}).", ExtraFeatureCostRef.ExtraFeatureCostId))
                ' Only the identifier is sent, so an entity with the placeholder -1 sends -1 to
                ' the procedure.
                returnCode = BillingDB.Billing_ExtraFeatureCostDelete(conn,
                                                                      ExtraFeatureCostRef.ExtraFeatureCostId,
                                                                      returnValue)

                ' returnValue is filled by the procedure but only the return code decides success.
                If returnCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_ExtraFeatureCostDelete executed successfully.")
                    response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostDelete")
                    ' Echoes the deleted identifier, for example 57, so callers can confirm which
                    ' row the call targeted.
                    response.SetInteger(ExtraFeatureCostRef.ExtraFeatureCostId)
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_ExtraFeatureCostDelete failed with the following exceptions...")
                ' A SQL failure here, such as rows that still reference this cost, is reported
                ' with code 3 like the other procedures.
                response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureCostDelete")
                For Each err As SqlError In ex.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next
                response.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Extra Feature Cost: {0}", ex.StackTrace)
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            ' Callers must check the status; a nonzero return code leaves the Result with no
            ' status set by this method.
            Return response
        End Function

#End Region

    End Class

End Namespace
