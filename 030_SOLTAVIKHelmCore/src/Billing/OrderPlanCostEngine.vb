Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics


Namespace Billing
    ''' <summary>
    ''' Contains code that is responsible for the manipulation of OrderPlanCost objects.
    ''' </summary>
    ''' <remarks></remarks>
    Friend NotInheritable Class OrderPlanCostEngine

#Region "Class Variables"

        ''' <summary>
        ''' Recorded as the class name in every log entry this engine writes.
        ''' </summary>
        Private Const CLASS_NAME As String = "OrderPlanCostEngine"

#End Region

#Region "Shared Constructor"

        ''' <summary>
        ''' A Shared constructor runs once per application domain, before the class is first used,
        ''' so this entry is logged once and not on every call.
        ''' </summary>
        Shared Sub New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        End Sub

#End Region

#Region "Create Method"

        ''' <summary>
        ''' Initializes an empty OrderPlanCost for a newly created Order.
        ''' </summary>
        ''' <param name="OrderId">The id for the Order the OrderPlanCost belongs to.</param>
        ''' <param name="Name">The name of the OrderPlanCost.</param>
        ''' <param name="OnlineServiceTypeCode">The type of online service.</param>
        ''' <param name="PlanCostRef">A reference to the originating PlanCost.</param>
        ''' <param name="OrderPlanCostRef">A reference to an OrderPlanCost object to have the initialized information added to.</param>
        ''' <returns>A Result object, indicating the status of the operation as well as additional information requested by the client.</returns>
        ''' <remarks></remarks>
        Friend Shared Function Create(ByVal OrderId As Integer,
                                      ByVal Name As String,
                                      ByVal OnlineServiceTypeCode As Integer,
                                      ByRef PlanCostRef As PlanCost,
                                      ByRef OrderPlanCostRef As OrderPlanCost) As Result

            ' Set either from the Result of OrderPlanCostRef.Save() or by the Catch, so a Result
            ' is always returned.
            Dim objResult As Result = Nothing


            ' One timestamp serves as both the creation and last-modified date, so a new line
            ' starts with the two equal.
            Dim dt As DateTime = DateTime.UtcNow()
            ' The caller holds the new object from this point, even if saving it fails. A null
            ' PlanCostRef raises here and lands in the Catch below. Of the values set here, the
            ' add path of Save below sends only OrderId, PlanCostId, Name, ItemName and
            ' OnlineServiceTypeCode to Billing_OrderPlanCostAdd. The recurrence, fee, tax, package
            ' and promotion values are not written by that path.
            Try

                'Initialize an OrderPlanCost object.
                OrderPlanCostRef = New OrderPlanCost(-1,
                                                     OrderId,
                                                     PlanCostRef.PlanCostId,
                                                     Name,
                                                     Structures.VoidValue.VoidInteger,
                                                     Structures.VoidValue.VoidInteger,
                                                     Structures.VoidValue.VoidInteger,
                                                     Structures.VoidValue.VoidInteger,
                                                     Structures.VoidValue.VoidInteger,
                                                     PlanCostRef.PlanId,
                                                     Structures.VoidValue.VoidInteger,
                                                     "!$%NULL%$!",
                                                     "!$%NULL%$!",
                                                     PlanCostRef.Recurrence,
                                                     PlanCostRef.RecurrenceType,
                                                     PlanCostRef.SetupFee,
                                                     PlanCostRef.RecurringFee,
                                                     PlanCostRef.IsAvailable,
                                                     PlanCostRef.AvailableStartDateTicks,
                                                     PlanCostRef.AvailableEndDateTicks,
                                                     OnlineServiceTypeCode,
                                                     dt,
                                                     dt)

                'Save the OrderPlanCost.
                objResult = OrderPlanCostRef.Save()

                ' The id is read from the Result only on success; a failure logs the order id
                ' alone.
                If objResult.Status = ResponseStatus.Success Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created OrderPlanCost '{0}' for Order '{1}'.", objResult.GetInteger, OrderId))

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create OrderPlanCost for Order '{0}'.", OrderId))

                End If

            Catch ex As Exception

                ' Every exception type is caught here, unlike the other methods, which catch only
                ' SqlException. The message goes to the log and the stack trace to AdvancedErrors.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create an OrderPlanCost.", ex.Message))

                ' A fresh Result replaces whatever Save returned before the exception.
                objResult = New Result()
                ' Code 1 marks an exception in Create. The SQL paths below use 2 for success and 3
                ' for a SqlException.
                objResult.SetResponse(ResponseStatus.Failure,
                                      1,
                                      "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4",
                                      "Generic")

                'Advanced Errors
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an OrderPlanCost: {0}.", ex.StackTrace)

            End Try

            Return objResult

        End Function

#End Region

#Region "Get Methods"

        ''' <summary>
        ''' Gets a singular OrderPlanCost from the database that has the corresponding OrderPlanCostId.
        ''' </summary>
        ''' <param name="OrderPlanCostId">The ID for an OrderPlanCost to get.</param>
        ''' <param name="OrderPlanCostRef">A reference to an OrderPlanCost object to add information to.</param>
        ''' <returns>A Result object, indicating the status of the operation as well as additional information requested by the client.</returns>
        ''' <remarks></remarks>
        Friend Shared Function GetOrderPlanCost(ByVal OrderPlanCostId As Integer, _
                                                ByRef OrderPlanCostRef As OrderPlanCost) As Result

            ' No response is set on this object when the procedure returns non-zero, and it is
            ' returned as constructed.
            Dim objResult As New Result()

            ' The connection string is fetched from BillingData on every call, so a change there
            ' applies from the next call on.
            Dim sqlConnection As New SqlClient.SqlConnection()
            ' Filled by the procedure call through its ByRef argument. It stays Nothing if
            ' anything throws first, which is why the Finally checks it.
            Dim sqlReader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCost", "Attempting to retrieve an OrderPlanCost from the database.")

            'Build a connection to the database.
            sqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()
            ' Only SqlException is handled. A cast failure while reading a column, such as a
            ' DBNull read with CStr or CInt, reaches the caller after the Finally has run.
            Try

                'Open the connection to the database.
                sqlConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCost", String.Format("Executing stored procedure Billing_OrderPlanCostGet " & _
                            "with parameters (@OrderPlanCostId: {0}).", OrderPlanCostId))

                'Execute the stored procedure and save the result.
                Dim result As Integer = BillingDB.Billing_OrderPlanCostGet(sqlConnection, OrderPlanCostId, sqlReader)

                'Check the result from running the stored procedure.
                If result = 0 Then

                    'Check to see if a record was found.
                    If sqlReader.Read() Then

                        'Record found, initialize a OrderPlanCost object with the information from the sqlDataReader.
                        OrderPlanCostRef = New OrderPlanCost(CInt(sqlReader("OrderPlanCostId")),
                                                            CInt(sqlReader("OrderId")),
                                                            CInt(sqlReader("PlanCostId")),
                                                            CStr(sqlReader("Name")),
                                                CInt(sqlReader("OrderPlanCostRecurrence")),
                                                CInt(sqlReader("OrderPlanCostRecurrenceType")),
                                                CDec(sqlReader("OrderPlanCostSetupFee")),
                                                CDec(sqlReader("OrderPlanCostRecurringFee")),
                                                CDec(sqlReader("OrderPlanCostTaxPercentage")),
                                                CInt(sqlReader("PlanId")),
                                                CInt(sqlReader("PackageId")),
                                                CStr(sqlReader("PromotionCode")),
                                                CStr(sqlReader("ItemName")),
                            CInt(sqlReader("Recurrence")),
                            CByte(sqlReader("RecurrenceType")),
                            CDec(sqlReader("SetupFee")),
                           CDec(sqlReader("RecurringFee")),
                            CBool(sqlReader("IsAvailable")),
                           CLng(sqlReader("AvailableStartDate")),
                           CLng(sqlReader("AvailableEndDate")),
                                                CInt(sqlReader("OnlineServiceTypeCode")),
                                                New DateTime(CLng(sqlReader("CreationDate")), DateTimeKind.Utc),
                                                New DateTime(CLng(sqlReader("LastModifiedDate")), DateTimeKind.Utc))

                        'Close the SqlDataReader.
                        sqlReader.Close()

                    Else

                        'No record was found, don't initialize and OrderPlanCost object.

                    End If

                    ' Success is reported whether or not a row was read. When no row matches,
                    ' OrderPlanCostRef keeps whatever it held before, so callers must check the
                    ' object and not only the status. Only the first row is used; any further rows
                    ' are ignored.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCost", "The stored procedure Billing_OrderPlanCostGet executed successfully.")

                    'Initialize a success Result object.
                    objResult.SetResponse(ResponseStatus.Success,
                        2,
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                        "Generic",
                    "storedprocedurename=Billing_OrderPlanCostGet")

                End If

            Catch sqlex As SqlClient.SqlException

                ' The failure response uses the same GUID as the success response; the
                ' storedprocedurename detail is what tells the procedures apart.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCost", "The stored procedure Billing_OrderPlanCostGet failed with the following exceptions...")

                'Set the Result object's error information.
                objResult.SetResponse(ResponseStatus.Failure,
                    3,
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                    "Generic",
                    "storedprocedurename=Billing_OrderPlanCostGet")

                'Add each SQL Error that was encountered to the event log.
                For Each sqle As SqlClient.SqlError In sqlex.Errors
                    ' One SqlException can carry several errors, so each is logged on its own.
                    ' Their messages are kept only in the log; AdvancedErrors receives the stack
                    ' trace.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCost", String.Format("Procedure: {0}, Error Number: {1}, " & _
                                "Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next

                'Add an advanced error to the Result object.
                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a PlanCost (OrderPlanCostId: {0}): {1}", OrderPlanCostId, sqlex.StackTrace)

            Finally

                'Cleanup the SqlDataReader.
                If Not sqlReader Is Nothing Then
                    ' The reader is released before the connection is closed. It is disposed even
                    ' when the row branch has already closed it.
                    sqlReader.Dispose()
                End If

                'Cleanup the database resources.
                If sqlConnection.State = ConnectionState.Open Then
                    sqlConnection.Close()
                    sqlConnection.Dispose()
                End If

            End Try

            Return objResult

        End Function

        ''' <summary>
        ''' Gets the OrderPlanCosts from the database that belong to the corresponding Order.
        ''' </summary>
        ''' <param name="OrderId">The Id of the Order the OrderPlanCosts exist under.</param>
        ''' <param name="OrderPlanCostsRef">A reference to an OrderPlanCostCollection object to add information to.</param>
        ''' <returns>A Result object, indicating the status of the operation as well as additional information requested by the client.</returns>
        ''' <remarks></remarks>
        Friend Shared Function GetOrderPlanCosts(ByVal OrderId As Integer, _
                                                 ByRef OrderPlanCostsRef As OrderPlanCostCollection) As Result

            Dim objResult As New Result()

            Dim sqlConnection As New SqlClient.SqlConnection()
            Dim sqlReader As IDataReader = Nothing
            ' Each row builds a new object, so items already added to the collection are not
            ' changed by later rows.
            Dim orderPlanCost As OrderPlanCost = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCosts", "Attempting to retrieve OrderPlanCosts from the database.")

            'Build a connection to the database.
            sqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()
            ' OrderPlanCostsRef must already be a collection, since rows are added to it. Nothing
            ' is cleared first, so a reused collection keeps its earlier items. Only SqlException
            ' is caught, so a cast failure on one row leaves the rows before it already added.
            Try

                'Open the connection to the database.
                sqlConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCosts", String.Format("Executing stored procedure Billing_OrderPlanCostsGet " & _
                            "with parameters (@OrderId: {0}).", OrderId))

                'Execute the stored procedure and save the result.
                Dim result As Integer = BillingDB.Billing_OrderPlanCostsGet(sqlConnection, OrderId, sqlReader)

                'Check the result from running the stored procedure.
                If result = 0 Then

                    'Loop through the recordset.
                    While sqlReader.Read()

                        'Create a OrderPlanCost object based on the record that was read.
                        orderPlanCost = New OrderPlanCost(
                            CInt(sqlReader("OrderPlanCostId")),
                            CInt(sqlReader("OrderId")),
                            CInt(sqlReader("PlanCostId")),
                            CStr(sqlReader("Name")),
                            CInt(sqlReader("OrderPlanCostRecurrence")),
                            CInt(sqlReader("OrderPlanCostRecurrenceType")),
                            CDec(sqlReader("OrderPlanCostSetupFee")),
                            CDec(sqlReader("OrderPlanCostRecurringFee")),
                            CDec(sqlReader("OrderPlanCostTaxPercentage")),
                            CInt(sqlReader("PlanId")),
                            CInt(sqlReader("PackageId")),
                            CStr(sqlReader("PromotionCode")),
                            CStr(sqlReader("ItemName")),
                            CInt(sqlReader("Recurrence")),
                            CByte(sqlReader("RecurrenceType")),
                            CDec(sqlReader("SetupFee")),
                           CDec(sqlReader("RecurringFee")),
                            CBool(sqlReader("IsAvailable")),
                           CLng(sqlReader("AvailableStartDate")),
                           CLng(sqlReader("AvailableEndDate")),
                            CInt(sqlReader("OnlineServiceTypeCode")),
                            New DateTime(CLng(sqlReader("CreationDate")), DateTimeKind.Utc),
                            New DateTime(CLng(sqlReader("LastModifiedDate")), DateTimeKind.Utc))

                        'Add the OrderPlanCost object to the collection.
                        OrderPlanCostsRef.Add(orderPlanCost)

                    End While

                    'Close the SqlDataReader.
                    sqlReader.Close()

                    ' Success also covers an empty result set, in which case the collection is
                    ' unchanged.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCosts", "The stored procedure Billing_OrderPlanCostsGet executed successfully.")

                    'Initialize a success Result object.
                    objResult.SetResponse(ResponseStatus.Success,
                        2,
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                        "Generic",
                        "storedprocedurename=Billing_OrderPlanCostsGet")

                End If

            Catch sqlex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCosts", "The stored procedure Billing_OrderPlanCostsGet failed with the following exceptions...")

                'Set the Result object's error information.
                objResult.SetResponse(ResponseStatus.Failure,
                    3,
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                    "Generic",
                    "storedprocedurename=Billing_OrderPlanCostsGet")

                'Add each SQL Error that was encountered to the event log.
                For Each sqle As SqlClient.SqlError In sqlex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderPlanCosts", String.Format("Procedure: {0}, Error Number: {1}, " & _
                                "Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next

                'Add an advanced error to the Result object.
                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve PlanCosts (OrderId: {0}): {1}", OrderId, sqlex.StackTrace)

            Finally

                'Cleanup the SqlDataReader.
                If Not sqlReader Is Nothing Then
                    sqlReader.Dispose()
                End If

                'Cleanup the database resources.
                If sqlConnection.State = ConnectionState.Open Then
                    sqlConnection.Close()
                    sqlConnection.Dispose()
                End If

            End Try

            Return objResult

        End Function

#End Region

#Region "Save Method"

        ''' <summary>
        ''' Saves an OrderPlanCost.
        ''' </summary>
        ''' <param name="OrderPlanCostRef">The OrderPlanCost object to save.</param>
        ''' <returns>A Result object, indicating the status of the operation as well as additional information requested by the client.</returns>
        ''' <remarks></remarks>
        Friend Shared Function Save(ByRef OrderPlanCostRef As OrderPlanCost) As Result

            ' Returned without any response set when the object is neither new nor dirty, or when
            ' the procedure returns a non-zero value.
            Dim objResult As New Result()

            Dim sqlConnection As New SqlClient.SqlConnection()

            ' Only the update path uses this value, as the last-modified ticks sent to
            ' Billing_OrderPlanCostUpdate. The object's own LastModifiedDateUTC is not changed by
            ' this method.
            Dim now As DateTime = DateTime.UtcNow()
            Dim sqlProcFormatString As New System.Text.StringBuilder()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save OrderPlanCost data to the database.")

            'Determine if the OrderPlanCostRef is new or being updated.
            If OrderPlanCostRef.IsNew Then

                'Build a connection to the database.
                sqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()
                ' Only SqlException is caught here; other exceptions reach the caller once the
                ' Finally has run.
                Try

                    'Construct a string to represent the parameters being sent to the stored procedure.
                    sqlProcFormatString.AppendFormat("(@OrderId: {0}, @PlanCostId: {1}, ",
                                                        OrderPlanCostRef.OrderId, OrderPlanCostRef.PlanCostId)
                    sqlProcFormatString.AppendFormat("@Name: {0}, @ItemName: {1}, ",
                                                        OrderPlanCostRef.Name, OrderPlanCostRef.ItemName)
                    sqlProcFormatString.AppendFormat("@OnlineServiceTypeCode: {0}, @CreationDate: {1})",
                                                        OrderPlanCostRef.OnlineServiceTypeCode, OrderPlanCostRef.CreationDateUTC.Ticks)

                    ' Both values are output parameters of Billing_OrderPlanCostAdd; only NewId is
                    ' passed on to the caller.
                    Dim NewId, rowVersion As Integer

                    'Open the connection to the database.
                    sqlConnection.Open()

                    'Execute the stored procedure and save the result.
                    Dim result As Integer = BillingDB.Billing_OrderPlanCostAdd(sqlConnection,
                                                                                      OrderPlanCostRef.OrderId,
                                                                                      OrderPlanCostRef.PlanCostId,
                                                                                      OrderPlanCostRef.Name,
                                                                                      OrderPlanCostRef.ItemName,
                                                                                      OrderPlanCostRef.OnlineServiceTypeCode,
                                                                                      NewId,
                                                                                      rowVersion)

                    'Check the result from running the stored procedure.
                    If result = 0 Then

                        ' An add returns the new id through SetInteger from the procedure's output
                        ' parameter. This method does not set the object's own OrderPlanCostId.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderPlanCostAdd executed successfully.")

                        'Initialize a success result object.
                        objResult.SetResponse(ResponseStatus.Success,
                            2,
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                            "Generic",
                            "storedprocedurename=Billing_OrderPlanCostAdd")

                        'Set the NewId.
                        objResult.SetInteger(NewId)

                        'Reset the OrderPlanCostRef object's IsNew and IsDirty flags.
                        OrderPlanCostRef.IsNew = False
                        OrderPlanCostRef.IsDirty = False
                    End If

                Catch sqlex As SqlClient.SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderPlanCostAdd failed with the following exceptions...")

                    'Set the Result object's error information.
                    objResult.SetResponse(ResponseStatus.Failure,
                        3,
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                        "Generic",
                        "storedprocedurename=Billing_OrderPlanCostAdd")

                    'Add each SQL Error that was encountered to the event log.
                    For Each sqle As SqlClient.SqlError In sqlex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                    Next

                    'Add an advanced error to the Result object.
                    objResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an OrderPlanCost: {0}", sqlex.StackTrace)

                Finally

                    'Cleanup the database resources.
                    If sqlConnection.State = ConnectionState.Open Then
                        sqlConnection.Close()
                        sqlConnection.Dispose()
                    End If
                End Try

            Else

                'Check to see if the OrderPlanCostRef has been modified.
                If OrderPlanCostRef.IsDirty Then

                    'Build a connection to the database.
                    sqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()
                    ' Only SqlException is caught. If ParentOrder or its TaxBand is missing, a
                    ' NullReferenceException is raised while the parameter string is built, before
                    ' the connection opens, and it reaches the caller.
                    Try

                        'Construct a string to represent the parameters being sent to the stored procedure.
                        sqlProcFormatString.AppendFormat("(@OrderPlanCostId: {0}, @Name: {1}, ", OrderPlanCostRef.OrderPlanCostId, OrderPlanCostRef.Name)
                        sqlProcFormatString.AppendFormat("@Recurrence: {0}, @RecurrenceType: {1}, ", OrderPlanCostRef.Recurrence, OrderPlanCostRef.RecurrenceType)
                        sqlProcFormatString.AppendFormat("@SetupFee: {0}, @RecurringFee: {1}, ", OrderPlanCostRef.SetupFee, OrderPlanCostRef.RecurringFee)
                        ' The tax rate sent is read from the parent order's tax band at save time,
                        ' so a change to that band changes the rate written on the next save of
                        ' this line.
                        sqlProcFormatString.AppendFormat("@TaxPercentage: {0}, @PackageId: {1}, ", OrderPlanCostRef.ParentOrder.TaxBand.Percentage, OrderPlanCostRef.PackageId)
                        sqlProcFormatString.AppendFormat("@PromotionCode: {0}, @ItemName: {1}, ", OrderPlanCostRef.PromotionCode, OrderPlanCostRef.ItemName)
                        sqlProcFormatString.AppendFormat("@OnlineServiceTypeCode: {0}, @CreationDate: {1})", OrderPlanCostRef.OnlineServiceTypeCode, OrderPlanCostRef.LastModifiedDateUTC.Ticks)

                        Dim rowVersion As Integer

                        'Open the connection to the database.
                        sqlConnection.Open()

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_OrderPlanCostUpdate with parameters {0}.", sqlProcFormatString.ToString()))

                        'Execute the stored procedure and save the result.
                        Dim result As Integer = BillingDB.Billing_OrderPlanCostUpdate(sqlConnection,
                    OrderPlanCostRef.OrderPlanCostId,
                    OrderPlanCostRef.Name,
                    OrderPlanCostRef.Recurrence(),
                    OrderPlanCostRef.RecurrenceType(),
                    OrderPlanCostRef.SetupFee(),
                    OrderPlanCostRef.RecurringFee(),
                    OrderPlanCostRef.ParentOrder.TaxBand.Percentage(),
                    OrderPlanCostRef.PackageId(),
                    OrderPlanCostRef.PromotionCode(),
                    OrderPlanCostRef.ItemName(),
                    OrderPlanCostRef.OnlineServiceTypeCode(),
                    now.Ticks,
                    rowVersion)

                        'Check the result from running the stored procedure.
                        If result = 0 Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderPlanCostUpdate executed successfully.")

                            'Initialize a success result object.
                            objResult.SetResponse(ResponseStatus.Success,
                                2,
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                                "Generic",
                                "storedprocedurename=Billing_OrderPlanCostUpdate")

                            'Reset the OrderPlanCostRef object's IsNew and IsDirty flags.
                            OrderPlanCostRef.IsNew = False
                            ' The existing id is returned the same way the add path returns the
                            ' new one, so callers can read GetInteger after either path.
                            OrderPlanCostRef.IsDirty = False

                            'Set the result object as the OrderPlanCostRef object's id.
                            objResult.SetInteger(OrderPlanCostRef.OrderPlanCostId())

                        End If

                    Catch sqlex As SqlClient.SqlException

                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderPlanCostUpdate failed with the following exceptions...")

                        'Set the Result object's error information.
                        objResult.SetResponse(ResponseStatus.Failure,
                            3,
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                            "Generic",
                            "storedprocedurename=Billing_OrderPlanCostUpdate")

                        'Add each SQL Error that was encountered to the event log.
                        For Each sqle As SqlClient.SqlError In sqlex.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                        Next

                        'Add an advanced error to the Result object.
                        objResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an OrderPlanCost: {0}", sqlex.StackTrace)

                    Finally

                        'Cleanup the database resources.
                        If sqlConnection.State = ConnectionState.Open Then
                            sqlConnection.Close()
                            sqlConnection.Dispose()
                        End If
                    End Try

                End If

            End If

            Return objResult

        End Function

#End Region

#Region "Delete Method"

        ''' <summary>
        ''' Deletes an OrderPlanCost object from the database.
        ''' </summary>
        ''' <param name="OrderPlanCostRef">The OrderPlanCost object to delete from the database.</param>
        ''' <returns>A Result object, indicating the status of the operation as well as additional information requested by the client.</returns>
        ''' <remarks></remarks>
        Friend Shared Function Delete(ByRef OrderPlanCostRef As OrderPlanCost) As Result

            ' Success sets Status and SetBoolean directly rather than calling SetResponse, so no
            ' code or detail string comes with it. The object passed in is left as it was,
            ' including its IsNew and IsDirty flags.
            Dim objResult As New Result()

            Dim sqlConnection As New SqlClient.SqlConnection()
            ' Here the connection string is read inside the Try. Any exception other than
            ' SqlException, including one from GetConnStr, still reaches the caller after the
            ' Finally.
            Try

                Dim rowVersion As Integer

                'Build a connection to the database.
                sqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()

                'Open the connection to the database.
                sqlConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure Billing_OrderPlanCostDelete with parameters (@OrderPlanCostId: {0}).", OrderPlanCostRef.OrderPlanCostId))

                'Execute the stored procedure and save the result.
                Dim result As Integer = BillingDB.Billing_OrderPlanCostDelete(sqlConnection, OrderPlanCostRef.OrderPlanCostId, rowVersion)

                'Check the result from running the stored procedure.
                If result = 0 Then

                    'Initialize a success Result object.
                    objResult.Status = ResponseStatus.Success

                    'Set the Boolean value to true since the operation succeeded.
                    objResult.SetBoolean(True)

                End If

            Catch sqlex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_OrderPlanCostDelete failed with the following exceptions...")

                'Set the Result object's error information.
                objResult.SetResponse(ResponseStatus.Failure,
                    3,
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                    "Generic",
                    "storedprocedurename=Billing_OrderPlanCostDelete")

                'Add each SQL Error that was encountered to the event log.
                For Each sqle As SqlClient.SqlError In sqlex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next

                'Add an advanced error to the Result object.
                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an OrderPlanCost: {0}", sqlex.StackTrace)

            Finally

                'Cleanup the database resources.
                If sqlConnection.State = ConnectionState.Open Then
                    sqlConnection.Close()
                    sqlConnection.Dispose()
                End If
            End Try


            Return objResult

        End Function

#End Region

    End Class

End Namespace
