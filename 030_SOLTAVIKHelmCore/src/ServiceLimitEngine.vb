' Loads, adds, updates and deletes service limit records, and finds the service row that matches a
' method or a limit, by running stored procedures through Helm4DB and mapping the rows to
' ServiceLimit and Service objects. Each data method builds its own SqlConnection from the
' HelmData connection string, runs one procedure, and reports the outcome in a Result instead of
' throwing a SqlException. Create builds a new ServiceLimit, marks it IsNew and calls its Save,
' while Save here chooses between add and update from the IsNew and IsDirty flags and clears both
' on success. Dates are stored as UTC tick counts: Save writes the Ticks of a date, and the
' loaders turn the stored ticks back into DateTime values of kind Utc.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' A holder of Shared helpers with no instance state. The private constructor and NotInheritable
''' keep callers from creating or deriving instances, so every member is called through the class
''' name, and each call works only on its own locals and ByRef arguments.
''' </summary>
Friend NotInheritable Class ServiceLimitEngine

#Region "Diagnostics"

    ''' <summary>
    ''' Passed as the class argument of every Log call below, so each entry can be traced to this
    ''' class whichever method wrote it.
    ''' </summary>
    Private Const CLASS_NAME As String = "ServiceLimitEngine"

#End Region

    ' Ensure this general class cannot be instantiated
    Private Sub New()
        ' Runs only if code inside this class calls New, and no member of this class does.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Builds a limit from a Limit definition and its owning service, gives it the same UtcNow
    ''' value for both creation and last-modified dates, links Parent, sets IsNew and saves it
    ''' through ServiceLimit.Save. MethodName serves both as the method stored with the limit and as
    ''' the method label in log entries. ServiceLimitRef is ByRef, so the caller receives the built
    ''' object even when the save fails. If the constructor itself throws, the caller's variable
    ''' keeps the value it had.
    ''' </summary>
    Friend Shared Function Create(ByRef LimitRef As Limit, _
                                  ByRef ParentRef As ServiceBase, _
                                  ByVal MethodName As String, _
                                  ByVal LimitAction As Base.Enumerators.LimitActionType, _
                                  ByRef ServiceLimitRef As ServiceLimit) As Result

        ' 1) Define the return value.

        Dim ResultRef As Result = Nothing

        ' 2) Initialise variables.

        Dim DtTmNow As Date = DateTime.UtcNow

        ' Status event.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, MethodName, "Attempting to create a Service Limit.")

        ' Unlike the other methods, this Try catches every Exception type and covers the
        ' construction step too. A failure in GetFriendlyName, or a ParentRef of Nothing,
        ' therefore ends with a Failure Result carrying the stack trace instead of escaping to the
        ' caller.
        Try

            ' 3) Attempt to create the limit.

            ServiceLimitRef = New ServiceLimit(LimitRef.Name, _
                                               LimitRef.GetFriendlyName(False), _
                                               LimitRef.Type, _
                                               ParentRef.ProviderGuid, _
                                               ParentRef.Type.Code, _
                                               ParentRef.OnlineServiceType.Code, _
                                               MethodName, _
                                               LimitAction, _
                                               DtTmNow, _
                                               DtTmNow)

            ' Link the parent.
            ServiceLimitRef.Parent = ParentRef

            ' Mark this limit as new.
            ServiceLimitRef.IsNew = True

            ' 4) Attempt to save the limit.

            ResultRef = ServiceLimitRef.Save()

            ' 5) Check if the limit was saved.

            If ResultRef.Status = ResponseStatus.Success Then

                ' End event.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, MethodName, String.Format("Successfully created Service Limit {0}.", ServiceLimitRef.Key))

            Else

                ' End event.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, MethodName, "Failed to create Service Limit.")

            End If

        Catch ex As Exception

            ' Exception event.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, MethodName, String.Format("The exception {0} occurred while attempting to create a Service Limit.", ex.Message))

            ' Assign a new Result object to the return value.
            ResultRef = New Result

            ' Set the response.
            ResultRef.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ' Advanced errors.
            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Service Limit: {0}.", ex.StackTrace)

        End Try

        ' 6) Return the result.

        Return ResultRef

    End Function

    ''' <summary>
    ''' Reads one limit identified by limit name, the parent's ServiceId and a method name, passed
    ''' here as Name, through ServiceLimitGet. ServiceLimitRef is assigned only when a row comes
    ''' back. When no row matches, the Result is still Success and the caller's variable is left as
    ''' it was, so a caller that passes Nothing in must test the reference after the call to tell
    ''' "not found" apart from "found".
    ''' </summary>
    Friend Shared Function GetLimit(ByVal LimitName As String, _
                                    ByRef ParentRef As ServiceBase, _
                                    ByVal Name As String, _
                                    ByRef ServiceLimitRef As ServiceLimit) As Result

        ' 1) Define the return value.

        Dim Result As New Result

        ' 2) Initialise variables.

        Dim SqlConnectionObj As New SqlClient.SqlConnection

        ' Filled by Helm4DB through its last argument. Starting at Nothing lets the Finally tell
        ' whether a reader was ever produced before it disposes it.
        Dim DataReader As IDataReader = Nothing

        ' Status event.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", "Attempting to retrieve a Service Limit from the database.")

        ' 3) Get the service limit.

        ' Set the Connection String.
        SqlConnectionObj.ConnectionString = HelmData.GetInstance().GetConnStr()

        ' Only SqlException is caught. Any other exception, such as an invalid cast while a column
        ' is mapped to the constructor, still runs the Finally and then reaches the caller.
        Try

            ' Open the connection.
            SqlConnectionObj.Open()

            ' Status event.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, Name, String.Format("Executing stored procedure ServiceLimitGet with parameters (@LimitName: {0}, @ServiceId: {1}, @MethodName: {2}).", LimitName, ParentRef.ServiceId, Name))

            ' Get the limit.
            Select Case Helm4DB.ServiceLimitGet(SqlConnectionObj, _
                                     LimitName, _
                                     ParentRef.ServiceId, _
                                     Name, _
                                     DataReader)

                ' A return code of 0 is the only case handled. Any other code leaves Result as the
                ' fresh New Result with no response set by this method, and leaves ServiceLimitRef
                ' unchanged.
                Case 0

                    ' Only the first row is read, and any further rows are ignored. Column values
                    ' reach the constructor as Object. CreationDate and LastModifiedDate hold tick
                    ' counts and are rebuilt with DateTimeKind.Utc, the inverse of Save, which
                    ' writes CreationDateUTC.Ticks. A value written as T ticks reads back as the
                    ' same instant, and one second later would be T plus 10,000,000.
                    If DataReader.Read Then

                        ' Get the limit data.
                        ServiceLimitRef = New ServiceLimit(DataReader("LimitName"), _
                                                           DataReader("FriendlyName"), _
                                                           DataReader("DataType"), _
                                                           DataReader("ProviderGuid"), _
                                                           DataReader("ProviderTypeCode"), _
                                                           DataReader("OnlineServiceTypeCode"), _
                                                           DataReader("MethodName"), _
                                                           DataReader("Action"), _
                                                           New DateTime(DataReader("CreationDate"), DateTimeKind.Utc), _
                                                           New DateTime(DataReader("LastModifiedDate"), DateTimeKind.Utc))

                        ' Link the parent.
                        ServiceLimitRef.Parent = ParentRef

                        ' Closes the reader as soon as the single row is mapped. The Finally still
                        ' disposes it on every path, including when no row was found.
                        DataReader.Close()

                    End If

                    ' Status event.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", "The stored procedure ServiceLimitGet executed successfully.")

                    ' Set the response.
                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitGet"))

            End Select

        Catch ex As SqlClient.SqlException

            ' Error event.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", "The stored procedure ServiceLimitGet failed with the following exceptions...")

            ' Set the response.
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitGet"))

            ' Loop through the SQL errors. 
            For Each myError As SqlClient.SqlError In ex.Errors

                ' Error event.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))

            Next

            ' Error event.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Service Limit: {0}", ex.StackTrace)

        Finally

            ' Close the DataReader.
            If Not DataReader Is Nothing Then DataReader.Dispose()

            ' Clean up.
            If SqlConnectionObj.State = ConnectionState.Open Then
                ' Close and Dispose both sit inside the State check, so both run only when the
                ' connection reached Open. The same pattern closes every method below.
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If

        End Try

        ' 4) Return the result.

        Return Result

    End Function

    ''' <summary>
    ''' Appends every limit of the parent service, read through ServiceLimitsGet, to the caller's
    ''' collection, with each entry's Parent linked back to ParentRef. The collection is not cleared
    ''' first, so calling twice with the same collection adds each limit twice. The collection must
    ''' already exist, because Add is called on it directly. Zero rows still give Success with the
    ''' collection unchanged.
    ''' </summary>
    Friend Shared Function GetLimits(ByRef ParentRef As ServiceBase, _
                                     ByRef ServiceLimitsRef As ServiceLimitCollection) As Result

        ' 1) Define the return value.

        Dim Result As New Result

        ' 2) Initialise variables.

        Dim SqlConnectionObj As New SqlClient.SqlConnection

        ' Filled by the Helm4DB call. It stays Nothing when the call throws before producing a
        ' reader, which the Finally checks.
        Dim DataReader As IDataReader = Nothing

        ' The procedure return code. Only 0 leads to reading rows and setting a Success response.
        Dim RetVal As Integer

        ' Reassigned with a fresh instance for every row, so each collection entry is a separate
        ' object even though one variable is reused.
        Dim ServiceLimitObj As ServiceLimit = Nothing

        ' Status event.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "Attempting to retrieve Service Limits from the database.")

        ' 3) Retrieve the service limits.

        ' Set the Connection String.
        SqlConnectionObj.ConnectionString = HelmData.GetInstance().GetConnStr()

        ' Only SqlException is caught. A failure while mapping a row leaves any limits already
        ' added in the caller's collection, and the exception reaches the caller after the
        ' Finally.
        Try

            ' Open the connection.
            SqlConnectionObj.Open()

            ' Status event.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Executing stored procedure ServiceLimitsGet with parameters (@ServiceId: {0}).", ParentRef.ServiceId))

            ' Execute the stored procedure.
            RetVal = Helm4DB.ServiceLimitsGet(SqlConnectionObj, _
                                              ParentRef.ServiceId, _
                                              DataReader)

            ' For a non-zero code, no rows are read, the collection is untouched, and Result keeps
            ' no response set by this method. The reader is still disposed in the Finally.
            If RetVal = 0 Then

                ' Load each limit.
                While DataReader.Read

                    ' Set the limit object data.
                    ServiceLimitObj = New ServiceLimit(DataReader("LimitName"), _
                                                       DataReader("FriendlyName"), _
                                                       DataReader("DataType"), _
                                                       DataReader("ProviderGuid"), _
                                                       DataReader("ProviderTypeCode"), _
                                                       DataReader("OnlineServiceTypeCode"), _
                                                       DataReader("MethodName"), _
                                                       DataReader("Action"), _
                                                       New DateTime(DataReader("CreationDate"), DateTimeKind.Utc), _
                                                       New DateTime(DataReader("LastModifiedDate"), DateTimeKind.Utc))

                    ' Link the parent.
                    ServiceLimitObj.Parent = ParentRef

                    ' Add the limit to the collection.
                    ServiceLimitsRef.Add(ServiceLimitObj)

                End While

                ' Close the DataReader.
                DataReader.Close()

                ' Status event.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "The stored procedure ServiceLimitsGet executed successfully.")

                ' Set the response.
                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitsGet"))

            End If

        Catch ex As SqlClient.SqlException

            ' Error event.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "The stored procedure ServiceLimitsGet failed with the following exceptions...")

            ' Set the response.
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitsGet"))

            ' Loop through the SQL errors. 
            For Each myError As SqlClient.SqlError In ex.Errors

                ' Error event.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))

            Next

            ' Error event.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Service Limits (Service Id: {0}): {1}", ParentRef.ServiceId, ex.StackTrace)

        Finally

            ' Close the DataReader.
            If Not DataReader Is Nothing Then DataReader.Dispose()

            ' Clean up.
            If SqlConnectionObj.State = ConnectionState.Open Then
                ' Same open-state cleanup as in GetLimit.
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If

        End Try

        ' 4) Return the result.

        Return Result

    End Function

    ''' <summary>
    ''' Same loading and appending rules as the overload above, but the rows come from
    ''' ServiceMethodLimitsGet, narrowed to the limits tied to the method given as Name on the
    ''' parent's service. With Name "X", for example, only rows the procedure returns for method X
    ''' and the parent's ServiceId are appended, each linked to ParentRef.
    ''' </summary>
    Friend Shared Function GetLimits(ByVal Name As String, _
                                     ByRef ParentRef As ServiceBase, _
                                     ByRef ServiceLimitsRef As ServiceLimitCollection) As Result

        ' 1) Define the return value.

        Dim Result As New Result

        ' 2) Initialise variables.

        Dim SqlConnectionObj As New SqlClient.SqlConnection

        ' Produced by ServiceMethodLimitsGet through its last argument. Left Nothing if that call
        ' throws.
        Dim DataReader As IDataReader = Nothing

        ' Procedure return code. Only 0 is treated as success.
        Dim RetVal As Integer

        ' New instance per row, so collection entries never share an object.
        Dim ServiceLimitObj As ServiceLimit = Nothing

        ' Status event.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "Attempting to retrieve Service Limits from the database.")

        ' 3) Retrieve the service limits.

        ' Set the Connection String.
        SqlConnectionObj.ConnectionString = HelmData.GetInstance().GetConnStr()

        ' Catches only SqlException. The Finally disposes the reader and closes the connection on
        ' every path.
        Try

            ' Open the connection.
            SqlConnectionObj.Open()

            ' Status event.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Executing stored procedure ServiceMethodLimitsGet with parameters (@MethodName: {0}, @ServiceId: {1}).", Name, ParentRef.ServiceId))

            ' Execute the stored procedure.
            RetVal = Helm4DB.ServiceMethodLimitsGet(SqlConnectionObj, _
                                                    Name, _
                                                    ParentRef.ServiceId, _
                                                    DataReader)

            ' A non-zero code leaves both the collection and Result as they were on entry to this
            ' block.
            If RetVal = 0 Then

                ' Load each limit.
                While DataReader.Read

                    ' Set the limit object data.
                    ServiceLimitObj = New ServiceLimit(DataReader("LimitName"), _
                                                       DataReader("FriendlyName"), _
                                                       DataReader("DataType"), _
                                                       DataReader("ProviderGuid"), _
                                                       DataReader("ProviderTypeCode"), _
                                                       DataReader("OnlineServiceTypeCode"), _
                                                       DataReader("MethodName"), _
                                                       DataReader("Action"), _
                                                       New DateTime(DataReader("CreationDate"), DateTimeKind.Utc), _
                                                       New DateTime(DataReader("LastModifiedDate"), DateTimeKind.Utc))

                    ' Link the parent.
                    ServiceLimitObj.Parent = ParentRef

                    ' Add the limit to the collection.
                    ServiceLimitsRef.Add(ServiceLimitObj)

                End While

                ' Close the DataReader.
                DataReader.Close()

                ' Status event.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "The stored procedure ServiceMethodLimitsGet executed successfully.")

                ' Set the response.
                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceMethodLimitsGet"))

            End If

        Catch ex As SqlClient.SqlException

            ' Error event.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "The stored procedure ServiceMethodLimitsGet failed with the following exceptions...")

            ' Set the response.
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceMethodLimitsGet"))

            ' Loop through the SQL errors. 
            For Each myError As SqlClient.SqlError In ex.Errors

                ' Error event.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))

            Next

            ' Error event.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Service Limits (Method Name: {0}, Service Id: {1}): {2}", Name, ParentRef.ServiceId, ex.StackTrace)

        Finally

            ' Close the DataReader.
            If Not DataReader Is Nothing Then DataReader.Dispose()

            ' Clean up.
            If SqlConnectionObj.State = ConnectionState.Open Then
                ' Same open-state cleanup as the other loaders.
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If

        End Try

        ' 4) Return the result.

        Return Result

    End Function

    ''' <summary>
    ''' Finds the service that LatestServiceGet returns for a provider GUID and a method name, and
    ''' maps its first row into a new Service with thirteen column values, the last two rebuilt from
    ''' ticks as UTC. The choice of which service counts as latest is made by the procedure, and
    ''' this method only takes the first row. ServiceRef is assigned only when a row exists.
    ''' Otherwise the Result is still Success and the caller's variable keeps its value.
    ''' </summary>
    Friend Shared Function GetLatestServiceUsingMethod(ByVal ProviderGuid As Guid, _
                                                       ByVal Name As String, _
                                                       ByRef ServiceRef As Service) _
                                                       As Result


        ' 1) Define the return value.

        Dim Result As New Result

        ' 2) Initialise variables.

        Dim SqlConnectionObj As New SqlClient.SqlConnection

        ' Starts at Nothing so the Finally disposes a reader only if the Helm4DB call produced
        ' one.
        Dim DataReader As IDataReader = Nothing

        ' Status event.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", String.Format("Attempting to retrieve the latest Service containing the method {0}.", Name))

        ' 3) Retrieve the service.

        ' Set the Connection String.
        SqlConnectionObj.ConnectionString = HelmData.GetInstance().GetConnStr()

        ' Only SqlException is caught here. Column mapping errors reach the caller after cleanup.
        Try

            ' Open the connection.
            SqlConnectionObj.Open()

            ' Status event.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", String.Format("Executing stored procedure LatestServiceGet with parameters (@ProviderGuid: {0}, @MethodName: {1}).", ProviderGuid.ToString(), Name))

            ' Get the latest service.
            Select Case Helm4DB.LatestServiceGet(SqlConnectionObj, _
                                                 ProviderGuid, _
                                                 Name, _
                                                 DataReader)

                ' Any return code other than 0 leaves ServiceRef untouched and Result without a
                ' response set here.
                Case 0

                    ' Only one row is consumed. ProviderGuid, ProviderTypeCode and similar columns
                    ' are passed as Object and converted by the Service constructor.
                    If DataReader.Read Then

                        ' Get the service data.
                        ServiceRef = New Service(DataReader("ServiceId"), _
                                                 DataReader("ServerId"), _
                                                 DataReader("Name"), _
                                                 DataReader("FriendlyName"), _
                                                 DataReader("ProviderGuid"), _
                                                 DataReader("ProviderTypeCode"), _
                                                 DataReader("OnlineServiceTypeCode"), _
                                                 DataReader("ProviderVersion"), _
                                                 DataReader("IsInstalled"), _
                                                 DataReader("ProviderFriendlyName"), _
                                                 DataReader("IsIpRequired"), _
                                                 New DateTime(DataReader("CreationDate"), DateTimeKind.Utc), _
                                                 New DateTime(DataReader("LastModifiedDate"), DateTimeKind.Utc))

                        ' Closes the reader once the row is mapped. The Finally disposes it again
                        ' on every path.
                        DataReader.Close()

                    End If

                    ' Status event.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", "The stored procedure LatestServiceGet executed successfully.")

                    ' Set the response.
                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "LatestServiceGet"))

            End Select

        Catch ex As SqlClient.SqlException

            ' Error event.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", "The stored procedure LatestServiceGet failed with the following exceptions...")

            ' Set the response.
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "LatestServiceGet"))

            ' Loop through the SQL errors. 
            For Each myError As SqlClient.SqlError In ex.Errors

                ' Error event.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))

            Next

            ' Error event.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a the latest Service using method (Name: {0}): {1}", Name, ex.StackTrace)

        Finally

            ' Close the DataReader.
            If Not DataReader Is Nothing Then DataReader.Dispose()

            ' Clean up.
            If SqlConnectionObj.State = ConnectionState.Open Then
                ' Same open-state cleanup as GetLimit.
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If

        End Try

        ' 4) Return the result.

        Return Result

    End Function

    ''' <summary>
    ''' Finds the service that LatestServiceUsingLimitGet returns for a limit name, narrowed by
    ''' provider GUID, provider type code and online service type code, and maps its first row into
    ''' a new Service. The debug entry lists only the GUID and limit name, although all four values
    ''' are passed to the procedure. A missing row gives Success with ServiceRef unchanged, so
    ''' callers check the reference itself.
    ''' </summary>
    Friend Shared Function GetLatestServiceUsingLimit(ByVal LimitName As String, _
                                                      ByVal ProviderGuid As Guid, _
                                                      ByVal ProviderTypeCode As Integer, _
                                                      ByVal OnlineServiceTypeCode As Integer, _
                                                      ByRef ServiceRef As Service) _
                                                      As Result

        ' 1) Define the return value.

        Dim Result As New Result

        ' 2) Initialise variables.

        Dim SqlConnectionObj As New SqlClient.SqlConnection

        ' Set by the Helm4DB call through its last argument. Tested for Nothing in the Finally.
        Dim DataReader As IDataReader = Nothing

        ' Status event.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingLimit", String.Format("Attempting to retrieve the latest Service using the Limit {0} from the database.", LimitName))

        ' 3) Retrieve the service.

        ' Set the Connection String.
        SqlConnectionObj.ConnectionString = HelmData.GetInstance().GetConnStr()

        ' Only SqlException is handled. Other exceptions pass through after the connection
        ' cleanup.
        Try

            ' Open the connection.
            SqlConnectionObj.Open()

            ' Status event.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingLimit", String.Format("Executing stored procedure LatestServiceUsingLimitGet with parameters (@ProviderGuid: {0}, @LimitName: {1}).", ProviderGuid.ToString(), LimitName))

            ' Get the latest service.
            Select Case Helm4DB.LatestServiceUsingLimitGet(SqlConnectionObj, _
                                                           LimitName, _
                                                           ProviderGuid, _
                                                           ProviderTypeCode, _
                                                           OnlineServiceTypeCode, _
                                                           DataReader)

                ' Only return code 0 sets a response. Other codes return the fresh Result with
                ' ServiceRef as the caller passed it.
                Case 0

                    ' Reads a single row. The two date columns are tick counts rebuilt as UTC, the
                    ' same conversion used by the limit loaders.
                    If DataReader.Read Then

                        ' Get the service data.
                        ServiceRef = New Service(DataReader("ServiceId"), _
                                                 DataReader("ServerId"), _
                                                 DataReader("Name"), _
                                                 DataReader("FriendlyName"), _
                                                 DataReader("ProviderGuid"), _
                                                 DataReader("ProviderTypeCode"), _
                                                 DataReader("OnlineServiceTypeCode"), _
                                                 DataReader("ProviderVersion"), _
                                                 DataReader("IsInstalled"), _
                                                 DataReader("ProviderFriendlyName"), _
                                                 DataReader("IsIpRequired"), _
                                                 New DateTime(DataReader("CreationDate"), DateTimeKind.Utc), _
                                                 New DateTime(DataReader("LastModifiedDate"), DateTimeKind.Utc))

                        ' Releases the reader early. The Finally still disposes it.
                        DataReader.Close()

                    End If

                    ' Status event.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingLimit", "The stored procedure LatestServiceUsingLimitGet executed successfully.")

                    ' Set the response.
                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "LatestServiceUsingLimitGet"))

            End Select

        Catch ex As SqlClient.SqlException

            ' Error event.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingLimit", "The stored procedure LatestServiceUsingLimitGet failed with the following exceptions...")

            ' Set the response.
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "LatestServiceUsingLimitGet"))

            ' Loop through the SQL errors. 
            For Each myError As SqlClient.SqlError In ex.Errors

                ' Error event.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingLimit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))

            Next

            ' Error event.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the latest Service: {0}", ex.StackTrace)

        Finally

            ' Close the DataReader.
            If Not DataReader Is Nothing Then DataReader.Dispose()

            ' Clean up.
            If SqlConnectionObj.State = ConnectionState.Open Then
                ' Same open-state cleanup as the other lookups.
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If

        End Try

        ' 4) Return the result.

        Return Result

    End Function

    ''' <summary>
    ''' Writes a limit according to its flags. If IsNew is set, it calls ServiceLimitAdd with the
    ''' creation ticks. If not new but IsDirty is set, it calls ServiceLimitUpdate with the
    ''' last-modified ticks. If neither is set, it opens no connection and returns the fresh Result
    ''' with no response. On a 0 return code, both branches put the limit's Key in the Result string
    ''' and clear IsNew and IsDirty. A second Save on the same object then does nothing until
    ''' IsDirty is set again. Parent must be set, because the ServiceId is read from it.
    ''' </summary>
    Friend Shared Function Save(ByRef ServiceLimitRef As ServiceLimit) As Result

        ' 1) Define the return value.

        Dim Result As New Result

        ' 2) Initialise variables.

        Dim SqlConnectionObj As New SqlClient.SqlConnection

        ' Builds only the text for the debug entry. The procedure receives its values as separate
        ' arguments, not through this text.
        Dim SqlText As New System.Text.StringBuilder

        ' Return code of the add or update procedure. Only 0 counts as success and clears the
        ' flags.
        Dim RetVal As Integer
        Dim RowsAffected As Integer

        ' Status event.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Service Limit data to the database.")

        ' 3) Save the service limit.

        If ServiceLimitRef.IsNew Then

            ' 3.1) Add the object to the database.

            ' Set the Connection String.
            SqlConnectionObj.ConnectionString = HelmData.GetInstance().GetConnStr()

            ' The log text is built inside the Try, so a Parent of Nothing raises a
            ' NullReferenceException here. That is not a SqlException, so it reaches the caller
            ' after the Finally, with the flags unchanged.
            Try

                ' Set the SQL text for logging.
                SqlText.AppendFormat("(@LimitName: {0}, @ServiceId: {1}, ", ServiceLimitRef.Name, ServiceLimitRef.Parent.ServiceId)
                ' Method and Action appear in the entry through their ToString forms, which may
                ' differ from the values the procedure stores.
                SqlText.AppendFormat("@MethodName: {0}, @Action: {1}, ", ServiceLimitRef.Method, ServiceLimitRef.Action)
                ' Logs the same tick count that is passed to ServiceLimitAdd, so the entry matches
                ' the stored value exactly. A date one second later would show a number larger by
                ' 10,000,000.
                SqlText.AppendFormat("@CreationDate: {0})", ServiceLimitRef.CreationDateUTC.Ticks)

                ' Open the connection.
                SqlConnectionObj.Open()

                ' Execute the stored procedure.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure ServiceLimitAdd with parameters {0}.", SqlText.ToString))

                ' Execute the stored procedure.
                RetVal = Helm4DB.ServiceLimitAdd(SqlConnectionObj, _
                                                 ServiceLimitRef.Name, _
                                                 ServiceLimitRef.Parent.ServiceId, _
                                                 ServiceLimitRef.Method,
                                                 ServiceLimitRef.Action, _
                                                 ServiceLimitRef.CreationDateUTC.Ticks, _
                                                 RowsAffected)

                ' Get the return value.
                If RetVal = 0 Then

                    ' Status event.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure ServiceLimitAdd executed successfully.")

                    ' Create the result code that will indicate success.
                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitAdd"))

                    ' Set the string that can be used by the caller.
                    Result.SetString(ServiceLimitRef.Key)

                    ' Set the IsNew flag to false - the object exists in the database.
                    ServiceLimitRef.IsNew = False

                    ' Set the IsDirty flag to false - the object and the database are synchronised.
                    ServiceLimitRef.IsDirty = False

                End If

            Catch ex As SqlClient.SqlException

                ' Error event.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure ServiceLimitAdd failed with the following exceptions...")

                ' Set the response.
                Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitAdd"))

                ' Loop through the SQL errors. 
                For Each myError As SqlClient.SqlError In ex.Errors

                    ' Error event.
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))

                Next

                ' Error event.
                Result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Service Limit: {0}", ex.StackTrace)

            Finally

                ' Clean up.
                If SqlConnectionObj.State = ConnectionState.Open Then
                    ' Same open-state cleanup as the loaders. Reached after both success and
                    ' SqlException.
                    SqlConnectionObj.Close()
                    SqlConnectionObj.Dispose()
                End If

            End Try

        Else

            ' Objects loaded through the lookup methods are never given IsNew here. They reach
            ' this update branch only after something sets IsDirty, and otherwise Save is a no-op.
            If ServiceLimitRef.IsDirty Then

                ' 3.2) Update the object data in the database.

                ' Set the Connection String.
                SqlConnectionObj.ConnectionString = HelmData.GetInstance().GetConnStr()

                ' As in the add branch, a Parent of Nothing fails while the log text is built, and
                ' that exception is not caught here.
                Try

                    ' Set the SQL text for logging.
                    SqlText.AppendFormat("(@LimitName: {0}, @ServiceId: {1}, ", ServiceLimitRef.Name, ServiceLimitRef.Parent.ServiceId)
                    ' Name, ServiceId and Method are the same three values the lookup and delete
                    ' procedures use to identify a limit.
                    SqlText.AppendFormat("@MethodName: {0}, @Action: {1}, ", ServiceLimitRef.Method, ServiceLimitRef.Action)
                    ' The update sends LastModifiedDateUTC ticks and not the creation date, so
                    ' only the add branch ever passes CreationDateUTC to the database.
                    SqlText.AppendFormat("@LastModifiedDate: {0})", ServiceLimitRef.LastModifiedDateUTC.Ticks)

                    ' Open the connection.
                    SqlConnectionObj.Open()

                    ' Status event.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure ServiceLimitUpdate with parameters {0}.", SqlText.ToString))

                    ' Execute the stored procedure.
                    RetVal = Helm4DB.ServiceLimitUpdate(SqlConnectionObj, _
                                                        ServiceLimitRef.Name, _
                                                        ServiceLimitRef.Parent.ServiceId, _
                                                        ServiceLimitRef.Method, _
                                                        ServiceLimitRef.Action, _
                                                        ServiceLimitRef.LastModifiedDateUTC.Ticks, _
                                                        RowsAffected)

                    ' Get the return value.
                    If RetVal = 0 Then

                        ' Status event.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure ServiceLimitUpdate executed successfully.")

                        ' Create the result code that will indicate success.
                        Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitUpdate"))

                        ' Set the string that can be used by the caller.
                        Result.SetString(ServiceLimitRef.Key)

                        ' Set the IsNew flag to false - the object exists in the database.
                        ServiceLimitRef.IsNew = False

                        ' Set the IsDirty flag to false - the object and the database are synchronised.
                        ServiceLimitRef.IsDirty = False

                    End If

                Catch ex As SqlClient.SqlException

                    ' Error event.
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure ServiceLimitUpdate failed with the following exceptions...")

                    ' Set the response.
                    Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitUpdate"))

                    ' Loop through the SQL errors. 
                    For Each myError As SqlClient.SqlError In ex.Errors

                        ' Error event.
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))

                    Next

                    ' Error event.
                    Result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Service Limit: {0}", ex.StackTrace)

                Finally

                    ' Clean up.
                    If SqlConnectionObj.State = ConnectionState.Open Then
                        ' Same open-state cleanup as the add branch.
                        SqlConnectionObj.Close()
                        SqlConnectionObj.Dispose()
                    End If

                End Try

            End If

        End If

        ' 4) Return the result.

        Return Result

    End Function

    ''' <summary>
    ''' Removes the limit identified by Name, the parent's ServiceId and Method, the same three
    ''' values GetLimit uses to find one. On a 0 return code, it returns Success with the Key as the
    ''' Result string. IsNew and IsDirty are left as they were, and any other return code leaves
    ''' Result without a response set here. Parent must be set before the call, because its
    ''' ServiceId is read for both the log entry and the procedure.
    ''' </summary>
    Friend Shared Function Delete(ByRef ServiceLimitRef As ServiceLimit) As Result

        ' 1) Define the return value.

        Dim Result As New Result

        ' 2) Initialise variables.

        Dim SqlConnectionObj As New SqlClient.SqlConnection

        ' Return code of ServiceLimitDelete. Only 0 produces a Success response and sets the Key.
        Dim RetVal As Integer
        Dim RowsAffected As Integer

        ' Status event.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Servie Limit from the database.")

        ' 3) Delete the service limit.

        ' Set the Connection String.
        SqlConnectionObj.ConnectionString = HelmData.GetInstance().GetConnStr()

        ' Only SqlException is caught, so a Parent of Nothing escapes from the log call after the
        ' Finally runs.
        Try

            ' Open the connection.
            SqlConnectionObj.Open()

            ' Status event.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure ServiceLimitDelete  with parameters (@LimitName: {0}, @ServiceId: {1}, @MethodName,: {2}).", ServiceLimitRef.Name, ServiceLimitRef.Parent.ServiceId, ServiceLimitRef.Method))

            ' Execute the stored procedure.
            RetVal = Helm4DB.ServiceLimitDelete(SqlConnectionObj, _
                                                ServiceLimitRef.Name, _
                                                ServiceLimitRef.Parent.ServiceId, _
                                                ServiceLimitRef.Method, _
                                                RowsAffected)

            ' Get the return value.
            If RetVal = 0 Then

                ' Status event.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure ServiceLimitDelete executed successfully.")

                ' Create the result code that will indicate success.
                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitDelete"))

                ' Set the string that can be used by the caller.
                Result.SetString(ServiceLimitRef.Key)

            End If

        Catch ex As SqlClient.SqlException

            ' Error event.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure ServiceLimitDelete failed with the following exceptions...")

            ' Set the response.
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ServiceLimitDelete"))

            ' Loop through the SQL errors. 
            For Each myError As SqlClient.SqlError In ex.Errors

                ' Error event.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))

            Next

            ' Error event.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Service Limit: {0}", ex.StackTrace)

        Finally

            ' Clean up.
            If SqlConnectionObj.State = ConnectionState.Open Then
                ' Same open-state cleanup as Save.
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If

        End Try

        ' 4) Return the result.

        Return Result

    End Function

End Class
