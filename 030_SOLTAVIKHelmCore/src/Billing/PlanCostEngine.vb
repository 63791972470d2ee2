' Loads and saves plan cost records and their recurring transactions by calling stored procedure
' wrappers on BillingDB. Each call returns a Response.Result carrying a status, a message and, on
' writes, the affected id. Every database method follows the same pattern: read the connection
' string from BillingData, open a new SqlConnection, call one wrapper, compare its integer return
' value with the success code, then map reader rows or output values onto PlanCost or
' PlanRecurringTransaction objects. Create builds a PlanCost stamped with the current UTC time and
' calls the object's own Save. Save here adds, updates or does nothing, depending on the IsNew and
' IsDirty flags. The database methods catch only SqlException, so other exceptions, such as cast
' failures while mapping columns, reach the caller after Finally has run.
#Region " Namespaces "

Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Diagnostics

#End Region

Namespace Billing
    ''' <summary>
    ''' Every member is Shared, and the class is Friend and NotInheritable, so it works as a static
    ''' helper inside this assembly. Dates travel to and from the database as Long tick counts and
    ''' are rebuilt here as UTC Date values.
    ''' </summary>
    Friend NotInheritable Class PlanCostEngine

#Region " Member Variables "

        Private Shared _engine As PlanCostEngine
        ''' <summary>
        ''' Passed as the class argument to every Log call, so all entries from these methods are
        ''' grouped under one source name.
        ''' </summary>
        Private Const ClassName As String = "PlanCostEngine"

#End Region

#Region " Constructor(s) "

        ''' <summary>
        ''' A Shared constructor runs once, before the first use of any Shared member. The debug
        ''' message therefore marks the first use of the type, not the creation of an object.
        ''' </summary>
        Shared Sub New()

            Log.Debug(CORE_DLL_NAME, ClassName, "Constructor", "Creating a new object instance.")

        End Sub

#End Region

#Region " Methods: Factory "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Creates a new <see cref="PlanCost">Plan Cost</see>.
        ''' </summary>
        ''' <param name="PlanCostRef">An uninitialized <see cref="PlanCost">Plan Cost</see> object.</param>
        ''' <remarks>
        ''' The properties for the <see cref="PlanCost">Plan Cost</see> are assumed to have been
        ''' provided.  This method will populate the remaining property values according to
        ''' default rules.  The only two properties that will explicitly set are the CreationDate
        ''' and LastModifiedSate.
        ''' </remarks>
        ''' <history>
        ''' 	05/28/2006	Created
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function Create(ByVal PlanId As Integer, _
                                      ByVal Recurrence As Integer, _
                                      ByVal RecurrenceType As Core.Enumerators.CostIntervalTypeEnum, _
                                      ByVal SetupFee As Decimal, _
                                      ByVal RecurringFee As Decimal, _
                                      ByVal AvailableStartDate As Long, _
                                      ByVal AvailableEndDate As Long, _
                                      ByVal IsAvailable As Boolean, _
                                      ByRef PlanCostRef As PlanCost) As Response.Result

            ' Read once so that CreationDate and LastModifiedDate get the same timestamp. Two
            ' separate UtcNow reads could differ by a few ticks.
            Dim currentDate As Date = Date.UtcNow
            ' Assigned either by the object's Save or by the Catch block before it is returned.
            Dim result As Response.Result = Nothing

            Log.Debug(CORE_DLL_NAME, ClassName, "Create", "Attempting to create a Plan Cost.")

            Try
                ' The constructor takes IsAvailable before the two availability tick values, which
                ' is not the order of this method's own parameters. Any change to these arguments
                ' must follow the constructor's order. PlanCostRef is assigned before saving, so
                ' the caller gets the object back even when the save fails.
                PlanCostRef = New PlanCost(PLANCOST_DEFAULT_NEW_PLANCOSTID, _
                                           PlanId, _
                                           Recurrence, _
                                           RecurrenceType, _
                                           SetupFee, _
                                           RecurringFee, _
                                           IsAvailable, _
                                           AvailableStartDate, _
                                           AvailableEndDate, _
                                           currentDate, _
                                           currentDate)

                ' Saving is delegated to the PlanCost object itself. Whatever result it gives,
                ' success or failure, is what this method returns.
                result = PlanCostRef.Save

                ' The status only chooses which log message is written. The result is returned
                ' unchanged in both branches.
                If result.Status = Response.ResponseStatus.Success Then
                    Log.Debug(CORE_DLL_NAME, _
                              ClassName, _
                              "Create", _
                              String.Format("Successfully created Plan Cost Id {0} for Plan Id {1}.", PlanCostRef.PlanCostId, PlanCostRef.PlanId))
                Else
                    Log.Debug(CORE_DLL_NAME, _
                              ClassName, _
                              "Create", _
                              String.Format("Failed to create Plan Cost for Plan Id {0}.", PlanId))
                End If
            Catch ex As Exception
                ' This Catch takes any Exception, not only SqlException, so a failure in
                ' construction or saving becomes a Failure result instead of propagating.
                Log.Error(CORE_DLL_NAME, _
                          ClassName, _
                          "Create", _
                          String.Format("The exception {0} occurred while attempting to create a Plan Cost.", ex.Message))
                ' A new result is built here, replacing any result Save may already have returned,
                ' because an exception means the outcome is unknown.
                result = New Response.Result

                result.SetResponse(Response.ResponseStatus.Failure, _
                                       CoreMessages.ErrorGeneral, _
                                       GENERIC_ERROR_GUID, _
                                       GENERIC_ERROR_SECTION)
                ' AdvancedErrors receives the stack trace. The exception message goes only to the
                ' log above.
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Cost: {0}.", ex.StackTrace)
            End Try

            Return result

        End Function

#End Region

#Region " Methods: Retrieval "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retrieves a <see cref="PlanCost">Plan Cost</see> from the database.
        ''' </summary>
        ''' <param name="PlanCostId">The Id of the <see cref="PlanCost">Plan Cost</see> that unique identifies
        ''' it in the database.</param>
        ''' <param name="PlanCostRef">The <see cref="PlanCost">Plan Cost</see> to be populated.</param>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' 	5/8/2006	Created
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function GetPlanCost(ByVal PlanCostId As Integer, _
                                           ByRef PlanCostRef As PlanCost) As Response.Result

            ' Starts with no status set. SetResponse is called only when the procedure returns 0
            ' or a SqlException is raised, so any other return value gives back this unset result.
            Dim result As New Response.Result
            Dim cn As New SqlClient.SqlConnection
            ' Starts as Nothing so the Finally block can tell whether the wrapper ever supplied a
            ' reader.
            Dim reader As IDataReader = Nothing
            Dim returnValue As Integer
            Dim currentError As SqlClient.SqlError

            Log.Debug(CORE_DLL_NAME, ClassName, "GetPlanCost", "Attempting to retrieve a Plan Cost from the database.")

            ' Each call opens its own connection from the BillingData connection string. No
            ' connection is kept on the class between calls.
            cn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                cn.Open()

                Log.Debug(CORE_DLL_NAME, _
                          ClassName, _
                          "GetPlanCost", _
                          String.Format("Executing stored procedure Billing_PlanCostGet with parameters (@PlanCostId: {0}).", PlanCostId))

                ' The reader comes back through the wrapper's reference parameter. Here the return
                ' value is compared with the literal 0, while the write methods compare it with
                ' Response.ProcedureReturnValueIfSuccessful.
                returnValue = BillingDB.Billing_PlanCostGet(cn, PlanCostId, reader)

                If returnValue = 0 Then
                    ' Only the first row is mapped. If the procedure returns no rows, PlanCostRef
                    ' keeps whatever the caller passed in and the method still reports Success.
                    ' Callers must inspect the object, not only the status, to detect a missing
                    ' record.
                    If reader.Read Then
                        ' Creation and modification dates are stored as ticks of 100 nanoseconds
                        ' and rebuilt as UTC. For example, 864000000000 ticks is one day (86,400
                        ' seconds times 10,000,000). The availability dates stay as raw Long
                        ' ticks. The CInt, CDec, CBool and CLng conversions throw
                        ' InvalidCastException on a DBNull column, and the SqlException handler
                        ' below does not catch that.
                        PlanCostRef = New PlanCost( _
                                        CInt(reader("PlanCostId")), _
                                        CInt(reader("PlanId")), _
                                        CInt(reader("Recurrence")), _
                                        CType(reader("RecurrenceType"), Core.Enumerators.CostIntervalTypeEnum), _
                                        CDec(reader("SetupFee")), _
                                        CDec(reader("RecurringFee")), _
                                        CBool(reader("IsAvailable")), _
                                        CLng(reader("AvailableStartDate")), _
                                        CLng(reader("AvailableEndDate")), _
                                        New Date(CLng(reader("CreationDate")), DateTimeKind.Utc), _
                                        New Date(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                    End If

                    ' Closed here on the success path. The Finally block still disposes the reader
                    ' on every path, including when it is already closed.
                    reader.Close()

                    Log.Debug(CORE_DLL_NAME, ClassName, "GetPlanCost", "The stored procedure Billing_PlanCostGet executed successfully.")
                    ' The last argument names the procedure as a key=value detail next to the
                    ' generic success message.
                    result.SetResponse(Response.ResponseStatus.Success, CoreMessages.SprocExecuteSuccess, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostGet")
                End If

            Catch exSql As SqlClient.SqlException

                Log.Error(CORE_DLL_NAME, ClassName, "GetPlanCost", "The stored procedure Billing_PlanCostGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, CoreMessages.SprocExecuteFailed, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostGet")

                ' Each SqlError carried by the exception is logged on its own line. A batch with
                ' several server errors therefore keeps the procedure and error number of each.
                For Each currentError In exSql.Errors
                    Log.Error(CORE_DLL_NAME, ClassName, "GetPlanCost", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentError.Procedure, currentError.Number, currentError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plan Cost Id {0}): {1}", PlanCostId, exSql.StackTrace)
            Finally
                ' Disposal also covers paths where the reader was never closed, such as an
                ' exception raised while a row was being mapped.
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If

                ' Close and Dispose run only when the connection is still in the Open state.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            ' Holds Success, Failure or no status at all, as set by the branches above.
            Return result

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retrieves a collection of <see cref="PlanCost">Plan Costs</see> from the database.
        ''' </summary>
        ''' <param name="PlanId">The Id of the <see cref="Plan">Plan</see> that we want to retrieve all of the 
        ''' associated <see cref="PlanCost">Plan Costs</see> for.</param>
        ''' <param name="PlanCostsRef">A <see cref="PlanCostCollection">Collection</see> of <see cref="PlanCost">Plans Costs</see>
        ''' objects to be populated.</param>
        ''' <remarks></remarks>
        ''' <history>
        ''' 	6/1/2006	Created
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function GetPlanCosts(ByVal PlanId As Integer, _
                                            ByRef PlanCostsRef As PlanCostCollection) As Response.Result

            ' As in GetPlanCost, no status is set unless the procedure returns 0 or a SqlException
            ' is raised.
            Dim result As New Response.Result
            Dim cn As New SqlClient.SqlConnection
            Dim reader As IDataReader = Nothing
            Dim returnValue As Integer
            Dim currentError As SqlClient.SqlError
            ' Reassigned for every row with a new PlanCost, so the collection holds a separate
            ' object per row.
            Dim planCost As PlanCost = Nothing

            Log.Debug(CORE_DLL_NAME, ClassName, "GetPlanCosts", "Attempting to retrieve Plan Costs from the database.")

            cn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                cn.Open()

                Log.Debug(CORE_DLL_NAME, _
                          ClassName, _
                          "GetPlanCosts", _
                          String.Format("Executing stored procedure Billing_PlanCostsGet with parameters (@PlanId: {0}).", PlanId))

                ' Requests every plan cost linked to PlanId. The rows come back through the reader
                ' the wrapper assigns.
                returnValue = BillingDB.Billing_PlanCostsGet(cn, PlanId, reader)

                If returnValue = 0 Then
                    ' If there are zero rows, nothing is added and the method still reports
                    ' Success.
                    While reader.Read
                        planCost = New PlanCost( _
                                        CInt(reader("PlanCostId")), _
                                        CInt(reader("PlanId")), _
                                        CInt(reader("Recurrence")), _
                                        CType(reader("RecurrenceType"), Core.Enumerators.CostIntervalTypeEnum), _
                                        CDec(reader("SetupFee")), _
                                        CDec(reader("RecurringFee")), _
                                        CBool(reader("IsAvailable")), _
                                        CLng(reader("AvailableStartDate")), _
                                        CLng(reader("AvailableEndDate")), _
                                        New Date(CLng(reader("CreationDate")), DateTimeKind.Utc), _
                                        New Date(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                        ' PlanCostsRef must already exist. Rows are appended without clearing, so
                        ' items already in the collection stay ahead of the new ones. Passing
                        ' Nothing raises NullReferenceException on the first row, and that
                        ' exception is not caught here.
                        PlanCostsRef.Add(planCost)
                    End While

                    reader.Close()

                    Log.Debug(CORE_DLL_NAME, ClassName, "GetPlanCosts", "The stored procedure Billing_PlanCostsGet executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, CoreMessages.SprocExecuteSuccess, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostsGet")
                End If

            Catch exSql As SqlClient.SqlException

                Log.Error(CORE_DLL_NAME, ClassName, "GetPlanCosts", "The stored procedure Billing_PlanCostsGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, CoreMessages.SprocExecuteFailed, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostsGet")

                For Each currentError In exSql.Errors
                    Log.Error(CORE_DLL_NAME, ClassName, "GetPlanCosts", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentError.Procedure, currentError.Number, currentError.Message))
                Next

                ' PlanId is written into AdvancedErrors together with the stack trace, so the
                ' failing request can be identified from the result alone.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plan Costs for Plan Id {0}): {1}", PlanId, exSql.StackTrace)
            Finally
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            ' The collection itself is filled in place. The result only reports how the procedure
            ' call went.
            Return result

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the recurring transactions associated with a Plan Cost.
        ''' </summary>
        ''' <param name="PlanCostId">The id of the <see cref="PlanCost">Plan Cost</see> that we want
        ''' to retrieve all associated <see cref="PlanRecurringTransaction">Plan Recurring Transactions</see>.</param>
        ''' <param name="PlanRecurringTransactionsRef">A <see cref="PlanRecurringTransactionCollection">Collection</see> of 
        ''' <see cref="PlanRecurringTransaction">Plan Recurring Transactions</see></param>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' 	5/26/2006	Created
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function GetRecurringTransactions(ByVal PlanCostId As Integer, _
                                                        ByRef PlanRecurringTransactionsRef As PlanRecurringTransactionCollection) As Response.Result

            ' As in the other retrieval methods, no status is set unless the procedure returns 0
            ' or a SqlException is raised.
            Dim result As New Response.Result
            Dim cn As New SqlClient.SqlConnection
            Dim reader As IDataReader = Nothing
            Dim returnValue As Integer
            Dim currentError As SqlClient.SqlError
            Dim planRecurringTransaction As PlanRecurringTransaction = Nothing
            ' These four dates are converted from tick columns before the constructor call and
            ' passed as UTC Date values.
            Dim startDate, nextRecurrence, creationDate, lastModifiedDate As Date

            Log.Debug(CORE_DLL_NAME, ClassName, "GetRecurringTransactions", "Attempting to retrieve Plan Recurring Transactions from the database.")

            cn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                cn.Open()

                Log.Debug(CORE_DLL_NAME, _
                          ClassName, _
                          "GetRecurringTransactions", _
                          String.Format("Executing stored procedure Billing_PlanRecurringTransactionsByCostGet with parameters (@AccountId: {0}).", PlanCostId))

                ' Selects the recurring transactions by PlanCostId. The rows come back through the
                ' reader the wrapper assigns.
                returnValue = BillingDB.Billing_PlanRecurringTransactionsByCostGet(cn, PlanCostId, reader)

                If returnValue = 0 Then
                    While reader.Read
                        ' Each tick column becomes a UTC Date. For example, a StartDate of
                        ' 864000000000 becomes one day after Date.MinValue.
                        startDate = New Date(CLng(reader("StartDate")), DateTimeKind.Utc)
                        nextRecurrence = New Date(CLng(reader("NextRecurrence")), DateTimeKind.Utc)
                        creationDate = New Date(CLng(reader("CreationDate")), DateTimeKind.Utc)
                        lastModifiedDate = New Date(CLng(reader("LastModifiedDate")), DateTimeKind.Utc)

                        ' LastRecurrence is passed as a raw Long, while the other four dates are
                        ' passed as Date values. RecurrenceType is cast to
                        ' RecurringTransactionIntervalEnum, but PromotionInterval is cast to
                        ' CostIntervalTypeEnum. Every conversion here, including CStr on
                        ' Description and PromotionCode, requires a non-null column, or an
                        ' InvalidCastException escapes the method.
                        planRecurringTransaction = New PlanRecurringTransaction( _
                                                        CInt(reader("RecurringTransactionId")), _
                                                        CInt(reader("PlanCostId")), _
                                                        CInt(reader("PackageId")), _
                                                        CInt(reader("AccountId")), _
                                                        CStr(reader("Description")), _
                                                        startDate, _
                                                        CInt(reader("Recurrence")), _
                                                        CType(reader("RecurrenceType"), Core.Enumerators.RecurringTransactionIntervalEnum), _
                                                        CDec(reader("RecurringFee")), _
                                                        nextRecurrence, _
                                                        CLng(reader("LastRecurrence")), _
                                                        CStr(reader("PromotionCode")), _
                                                        CInt(reader("Quantity")), _
                                                        creationDate, _
                                                        lastModifiedDate, _
                                                        CInt(reader("PromotionDurationType")), _
                                                        CInt(reader("PromotionDuration")), _
                                                        CType(reader("PromotionInterval"), Core.Enumerators.CostIntervalTypeEnum), _
                                                        CDec(reader("PromotionMoneyWorth")), _
                                                        CDec(reader("PromotionPercentageWorth")))
                        ' Appends to the caller's collection, which must already exist. Existing
                        ' items are kept.
                        PlanRecurringTransactionsRef.Add(planRecurringTransaction)
                    End While

                    reader.Close()

                    Log.Debug(CORE_DLL_NAME, ClassName, "GetRecurringTransactions", "The stored procedure Billing_PlanRecurringTransactionsByCostGet executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, CoreMessages.SprocExecuteSuccess, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanRecurringTransactionsByCostGet")
                End If

            Catch exSql As SqlClient.SqlException

                Log.Error(CORE_DLL_NAME, ClassName, "GetRecurringTransactions", "The stored procedure Billing_PlanRecurringTransactionsByCostGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, CoreMessages.SprocExecuteFailed, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanRecurringTransactionsByCostGet")

                For Each currentError In exSql.Errors
                    Log.Error(CORE_DLL_NAME, ClassName, "GetRecurringTransactions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentError.Procedure, currentError.Number, currentError.Message))
                Next

                ' The plan cost id and stack trace go into AdvancedErrors. The individual SQL
                ' errors appear only in the log.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plan Recurring Transactions for Plan Cost Id: {0}: {1}", PlanCostId, exSql.StackTrace)
            Finally
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return result

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Checks to see if the plan cost is associated w/ any orders.
        ''' </summary>
        ''' <param name="PlanCostId">The id of the <see cref="PlanCost">Plan Cost</see> that we want
        ''' to check and see if it is in use</param>
        ''' <returns>True if the specified <see cref="PlanCost">Plan Cost</see> is associated with any
        ''' <see cref="Order">Orders</see>, otherwise False.</returns>
        ''' <remarks></remarks>
        ''' <history>
        ''' 	6/20/2006	Created
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function HasOrders(ByVal PlanCostId As Integer) As Boolean

            ' Starts as False and changes only through the procedure's output, so any failure
            ' leaves the answer False.
            Dim inUse As Boolean
            ' Receives an order id from the procedure, but it plays no part in the returned value.
            Dim orderId As Integer
            Dim cn As New SqlClient.SqlConnection
            Dim returnValue As Integer
            Dim currentError As SqlClient.SqlError

            Log.Debug(CORE_DLL_NAME, ClassName, "HasOrders", String.Format("Attempting to determine if the Plan Cost Id {0} is in use.", PlanCostId))

            cn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                cn.Open()

                Log.Debug(CORE_DLL_NAME, ClassName, "HasOrders", String.Format("Executing stored procedure Billing_OrderCostsGet with parameters (@PlanCostId: {0}).", PlanCostId))
                ' inUse and orderId are filled by the wrapper through its reference parameters.
                returnValue = BillingDB.Billing_OrderCostsGet(cn, PlanCostId, inUse, orderId)

                ' The return value only decides whether the success message is logged. inUse is
                ' returned whether or not this check passes.
                If returnValue = Response.ProcedureReturnValueIfSuccessful Then
                    Log.Debug(CORE_DLL_NAME, ClassName, "HasOrders", "The stored procedure Billing_OrderCostsGet executed successfully.")
                End If
            Catch exSql As SqlClient.SqlException
                ' Errors are logged and not rethrown. No result object exists in this method, so
                ' the caller sees only the Boolean, which stays False unless the procedure set it
                ' before failing.
                Log.Error(CORE_DLL_NAME, ClassName, "HasOrders", "The stored procedure Billing_OrderCostsGet failed with the following exceptions...")

                For Each currentError In exSql.Errors
                    Log.Error(CORE_DLL_NAME, ClassName, "HasOrders", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentError.Procedure, currentError.Number, currentError.Message))
                Next
            Finally
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            ' True only when the procedure reported the plan cost as in use.
            Return inUse

        End Function

#End Region

#Region " Methods: Save, Update, Delete "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Saves a <see cref="PlanCost">Plan Cost</see> to the database..
        ''' </summary>
        ''' <param name="PlanCostRef">A <see cref="PlanCost">Plan Cost</see> to be created/updated in the database.</param>
        ''' <remarks>
        ''' Adds the existing or updates a record in the database.  If IsNew is true then this
        ''' method will attempt to create a record for the PlanCost, otherwise it will attempt to 
        ''' update the existing PlanCost in the database.
        ''' </remarks>
        ''' <history>
        ''' 	05/08/2006	Created
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function Save(ByRef PlanCostRef As PlanCost) As Response.Result

            ' Returned untouched when the object is neither new nor dirty, so in that case no
            ' status or id is set.
            Dim result As New Response.Result
            Dim cn As New SqlClient.SqlConnection
            ' Used only to build the debug log text. The wrapper receives its values directly.
            Dim paramsList As New Text.StringBuilder
            Dim returnValue As Integer
            Dim newPlanCostId As Integer
            ' An output value of both the add and update procedures. It is received but not
            ' returned to the caller.
            Dim newBillingResourceActionId As Integer
            Dim currentError As SqlClient.SqlError

            Log.Debug(CORE_DLL_NAME, ClassName, "Save", "Attempting to save Plan Cost data to the database.")

            ' IsNew is checked before IsDirty. A new object is always inserted, whatever its
            ' IsDirty flag.
            If PlanCostRef.IsNew Then
                cn.ConnectionString = BillingData.GetInstance().GetConnStr()

                Try
                    paramsList.AppendFormat("(@PlanId: {0}, @Recurrence: {1}, ", PlanCostRef.PlanId, PlanCostRef.Recurrence)
                    paramsList.AppendFormat("@SetupFee: {0}, @RecurringFee: {1}, ", PlanCostRef.SetupFee, PlanCostRef.RecurringFee)
                    paramsList.AppendFormat("@IsAvailable: {0}, @AvailableStartDate: {1}, ", PlanCostRef.IsAvailable, PlanCostRef.AvailableStartDateTicks)
                    paramsList.AppendFormat("@AvailableEndDate: {0}, @CreationDate: {1}, ", PlanCostRef.AvailableEndDateTicks, PlanCostRef.CreationDateUTC.Ticks)
                    paramsList.AppendFormat("@CreationDate: {0})", PlanCostRef.CreationDateUTC.Ticks)

                    'Open a connection to the databse.
                    cn.Open()

                    'Execute the stored procedure.
                    Log.Debug(CORE_DLL_NAME, _
                                     ClassName, _
                                     "Save", _
                                     String.Format("Executing stored procedure Billing_PlanCostAdd with parameters {0}.", paramsList.ToString))
                    ' newPlanCostId comes back through the wrapper's reference parameter and is
                    ' exposed only through result.SetInteger. This method does not assign it to
                    ' PlanCostRef.PlanCostId. Only the creation ticks are sent; no separate
                    ' last-modified value is passed to the add procedure.
                    returnValue = BillingDB.Billing_PlanCostAdd(cn, PlanCostRef.PlanId, _
                                                                PlanCostRef.Recurrence, _
                                                                PlanCostRef.RecurrenceType, _
                                                                PlanCostRef.SetupFee, _
                                                                PlanCostRef.RecurringFee, _
                                                                PlanCostRef.IsAvailable, _
                                                                PlanCostRef.AvailableStartDateTicks, _
                                                                PlanCostRef.AvailableEndDateTicks, _
                                                                PlanCostRef.CreationDateUTC.Ticks, _
                                                                newPlanCostId, _
                                                                newBillingResourceActionId)

                    If returnValue = Response.ProcedureReturnValueIfSuccessful Then
                        Log.Debug(CORE_DLL_NAME, ClassName, "Save", "The stored procedure Billing_PlanCostAdd executed successfully.")
                        result.SetResponse(Response.ResponseStatus.Success, CoreMessages.SprocExecuteSuccess, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostAdd")
                        result.SetInteger(newPlanCostId)

                        ' The flags are cleared only after a successful return. A failed add
                        ' leaves IsNew True, so a later Save tries the insert again rather than an
                        ' update.
                        PlanCostRef.IsNew = False
                        PlanCostRef.IsDirty = False
                    End If

                Catch exSql As SqlClient.SqlException
                    Log.Error(CORE_DLL_NAME, ClassName, "Save", "The stored procedure Billing_PlanCostAdd failed with the following exceptions...")
                    result.SetResponse(Response.ResponseStatus.Failure, CoreMessages.SprocExecuteFailed, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostAdd")

                    For Each currentError In exSql.Errors
                        Log.Error(CORE_DLL_NAME, ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentError.Procedure, currentError.Number, currentError.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan Cost: {0}", exSql.StackTrace)
                Finally
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try
            Else
                ' For an existing record, the update runs only when IsDirty is set. A clean object
                ' causes no database call.
                If PlanCostRef.IsDirty Then
                    cn.ConnectionString = BillingData.GetInstance().GetConnStr()

                    Try
                        paramsList.AppendFormat("(@PlanCostId: {0}, @PlanId: {1}, ", PlanCostRef.PlanCostId, PlanCostRef.PlanId)
                        paramsList.AppendFormat("@Recurrence: {0} @SetupFee: {1}, ", PlanCostRef.Recurrence, PlanCostRef.SetupFee)
                        paramsList.AppendFormat("@RecurringFee: {0}, @IsAvailable: {1}, ", PlanCostRef.RecurringFee, PlanCostRef.IsAvailable)
                        paramsList.AppendFormat("@AvailableStartDate: {0}, @AvailableEndDate: {1}, ", PlanCostRef.AvailableStartDateTicks, PlanCostRef.AvailableEndDateTicks)
                        paramsList.AppendFormat("@LastModifiedDate: {0})", PlanCostRef.LastModifiedDateUTC.Ticks)

                        cn.Open()

                        Log.Debug(CORE_DLL_NAME, ClassName, "Save", String.Format("Executing stored procedure Billing_PlanCostUpdate with parameters {0}.", paramsList.ToString()))

                        ' Sends LastModifiedDateUTC exactly as it is on the object. This method
                        ' does not refresh it, so the timestamp must be set before Save is called.
                        returnValue = BillingDB.Billing_PlanCostUpdate(cn, PlanCostRef.PlanCostId, _
                                                                       PlanCostRef.PlanId, _
                                                                       PlanCostRef.Recurrence, _
                                                                       PlanCostRef.RecurrenceType, _
                                                                       PlanCostRef.SetupFee, _
                                                                       PlanCostRef.RecurringFee, _
                                                                       PlanCostRef.IsAvailable, _
                                                                       PlanCostRef.AvailableStartDateTicks, _
                                                                       PlanCostRef.AvailableEndDateTicks, _
                                                                       PlanCostRef.LastModifiedDateUTC.Ticks, _
                                                                       newBillingResourceActionId)

                        If returnValue = Response.ProcedureReturnValueIfSuccessful Then
                            Log.Debug(CORE_DLL_NAME, ClassName, "Save", "The stored procedure Billing_PlanCostUpdate executed successfully.")
                            result.SetResponse(Response.ResponseStatus.Success, CoreMessages.SprocExecuteSuccess, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostUpdate")
                            ' Returns the existing id, so callers read the affected id the same
                            ' way after either an add or an update.
                            result.SetInteger(PlanCostRef.PlanCostId)

                            ' IsDirty is cleared so a repeated Save makes no second update until
                            ' the object is marked dirty again.
                            PlanCostRef.IsNew = False
                            PlanCostRef.IsDirty = False
                        End If

                    Catch exSql As SqlClient.SqlException
                        Log.Error(CORE_DLL_NAME, ClassName, "Save", "The stored procedure Billing_PlanCostUpdate failed with the following exceptions...")
                        result.SetResponse(Response.ResponseStatus.Failure, CoreMessages.SprocExecuteFailed, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostUpdate")

                        For Each currentError In exSql.Errors
                            Log.Error(CORE_DLL_NAME, ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentError.Procedure, currentError.Number, currentError.Message))
                        Next

                        result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Plan Cost: {0}", exSql.StackTrace)
                    Finally
                        If cn.State = ConnectionState.Open Then
                            cn.Close()
                            cn.Dispose()
                        End If
                    End Try
                End If
            End If

            ' Success carries the plan cost id. Failure carries the stack trace in AdvancedErrors.
            Return result

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Deletes a <see cref="PlanCost">Plan Cost</see> from the database.
        ''' </summary>
        ''' <param name="PlanCostRef">The <see cref="PlanCost">Plan Cost</see> to be deleted from the database.</param>
        ''' <remarks></remarks>
        ''' <history>
        ''' 	5/1/2006	Created
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function Delete(ByRef PlanCostRef As PlanCost) As Response.Result

            ' Filled by the delete procedure through its reference parameter, then not used
            ' further.
            Dim billingResourceActionId As Integer
            Dim result As New Response.Result
            Dim cn As New SqlClient.SqlConnection
            Dim returnValue As Integer
            Dim currentError As SqlClient.SqlError

            Log.Debug(CORE_DLL_NAME, ClassName, "Delete", "Attempting to delete a Plan Cost from the database.")

            ' Like the other methods, opens a new connection just for this one call.
            cn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                cn.Open()

                Log.Debug(CORE_DLL_NAME, ClassName, "Delete", String.Format("Executing stored procedure Billing_PlanCostDelete with parameters (@PlanCostId: {0}).", PlanCostRef.PlanCostId))
                ' Only PlanCostId is sent. The object is not modified, its IsNew and IsDirty flags
                ' included, even though it is passed ByRef.
                returnValue = BillingDB.Billing_PlanCostDelete(cn, PlanCostRef.PlanCostId, _
                                                               billingResourceActionId)

                ' A nonzero return value leaves the result without a status, as in the other
                ' methods.
                If returnValue = Response.ProcedureReturnValueIfSuccessful Then
                    Log.Debug(CORE_DLL_NAME, ClassName, "Delete", "The stored procedure Billing_PlanCostDelete executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, CoreMessages.SprocExecuteSuccess, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostDelete")
                    ' The deleted id is echoed back so callers can confirm which record was
                    ' removed.
                    result.SetInteger(PlanCostRef.PlanCostId)
                End If
            Catch exSql As SqlClient.SqlException
                Log.Error(CORE_DLL_NAME, ClassName, "Delete", "The stored procedure Billing_PlanCostDelete failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, CoreMessages.SprocExecuteFailed, GENERIC_ERROR_GUID, GENERIC_ERROR_SECTION, "storedprocedurename=Billing_PlanCostDelete")

                For Each currentError In exSql.Errors
                    Log.Error(CORE_DLL_NAME, ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentError.Procedure, currentError.Number, currentError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan Cost: {0}", exSql.StackTrace)
            Finally
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            ' Success with the id, Failure with details, or unset if the procedure returned a
            ' nonzero value.
            Return result

        End Function

#End Region

    End Class
End Namespace
