' Stores and loads service method parameters through the Helm4DB stored-procedure wrappers, and
' reports outcomes as Result objects instead of throwing on database errors. Create builds a
' parameter from a provider method parameter, marks it new and calls the parameter's own Save.
' This engine's Save inserts or updates depending on the IsNew and IsDirty flags. GetParameter and
' GetParameters read rows, turning a sentinel string into Nothing, a DBNull GUID into Guid.Empty
' and stored tick counts into UTC dates. Each database method opens its own SqlConnection from the
' HelmData connection string and closes it in a Finally block, and callers reach the engine
' through GetInstance.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
''' <summary>The engine for the class <see cref="ServiceMethodParameter"/>.</summary>
Friend NotInheritable Class ServiceMethodParameterEngine
    ''' <summary>
    ''' Shared instance handed out by GetInstance; it stays Nothing until the first call creates it.
    ''' </summary>
    Private Shared _engine As ServiceMethodParameterEngine
    ''' <summary>
    ''' Source name passed to every Log call in this class, so log entries can be filtered by
    ''' engine.
    ''' </summary>
    Private Const ClassName As String = "ServiceMethodParameterEngine"
    'Constructor
    Private Sub New()
        ' The constructor is private, so GetInstance is the only way to get an engine, and this
        ' message is logged once for each instance created.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
    '/Constructor
    'Instance
    Public Overloads Shared Function GetInstance() As ServiceMethodParameterEngine
        ' Creates the instance on the first call and returns that same object on every later call.
        If _engine Is Nothing Then
            _engine = New ServiceMethodParameterEngine
        End If
        Return _engine
    End Function
    '/Instance
#Region "CRUD"
    ''' <summary>
    ''' Builds a new parameter from the service method's ids and the provider parameter's settings,
    ''' passes it back through the ByRef argument, and saves it. The caller receives the new object
    ''' even when the save fails. Any exception, not only a SQL one, becomes a FAILURE result with
    ''' code 1, unlike the other methods here.
    ''' </summary>
    Friend Function Create(ByRef ServiceMethodRef As ServiceMethod, ByRef ProviderMethodParameterRef As ProviderMethodParameter, ByRef ServiceMethodParameterRef As ServiceMethodParameter) As Result
        Dim RetVal As Result = Nothing
        ' A single timestamp is taken so the creation and last-modified dates of a new parameter
        ' start out equal.
        Dim currentDateTime As Date = Date.UtcNow
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Service Method Parameter.")
        Try
            ' The service method's MethodId goes into the constructor slot that GetParameter fills
            ' from the ProviderMethodId column, and the friendly name comes from
            ' GetFriendlyName(False).
            ServiceMethodParameterRef = New ServiceMethodParameter(ServiceMethodRef.ServiceId, ServiceMethodRef.MethodId, ProviderMethodParameterRef.ParameterId,
                                                       ProviderMethodParameterRef.Name, ProviderMethodParameterRef.GetFriendlyName(False), ProviderMethodParameterRef.Type,
                                                       ProviderMethodParameterRef.ReferenceGuid, ProviderMethodParameterRef.RegularExpression,
                                                       ProviderMethodParameterRef.MinimumValue, ProviderMethodParameterRef.MaximumValue,
                                                       ProviderMethodParameterRef.DefaultValue, ProviderMethodParameterRef.PossibleValues,
                                                       ProviderMethodParameterRef.IsRequired, ProviderMethodParameterRef.AllowTagText,
                                                       ProviderMethodParameterRef.PermittedTags, currentDateTime, currentDateTime)
            ' The engine's Save takes the insert branch only when IsNew is True, so the flag must
            ' be set before saving.
            ServiceMethodParameterRef.IsNew = True
            RetVal = ServiceMethodParameterRef.Save()
            ' The success message reads the ids from the saved object and the failure message
            ' reads them from the inputs; both report the same three ids.
            If RetVal.Status = ResponseStatus.SUCCESS Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                          String.Format("Successfully created Service Method Parameter (ServiceId: {0}, MethodId: {1}, ParameterId: {2}).", _
                                        ServiceMethodParameterRef.ServiceId, ServiceMethodParameterRef.ProviderMethodId, ServiceMethodParameterRef.ParameterId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                          String.Format("Failed to create Service Method Parameter (ServiceId: {0}, MethodId: {1}, ParameterId: {2}).", _
                                        ServiceMethodRef.ServiceId, ServiceMethodRef.MethodId, ProviderMethodParameterRef.ParameterId))
            End If
        Catch exception As Exception
            ' Only the exception message is logged here; the stack trace goes into AdvancedErrors
            ' for the caller.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Service Method Parameter.", exception.Message))
            RetVal = New Result
            RetVal.SetResponse(ResponseStatus.FAILURE, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            RetVal.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Service Method Parameter: {0}.", exception.StackTrace)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Loads one parameter by its three-part key into the ByRef argument. It returns SUCCESS code 2
    ''' when the procedure returns 0, even if no row matched; in that case the argument keeps its
    ''' incoming value. A nonzero return code leaves the Result as newly constructed. A SqlException
    ''' gives FAILURE code 3, with each SqlError logged. Other exceptions, such as a failed cast or
    ''' a malformed stored pattern, reach the caller after Finally runs.
    ''' </summary>
    Friend Function GetParameter(ByVal ServiceId As Integer, ByVal ProviderMethodId As Integer, ByVal ParameterId As Integer, ByRef ServiceMethodParameterRef As ServiceMethodParameter) As Result
        Dim RetVal = New Result, dbConnection = New SqlConnection, dataReader As IDataReader = Nothing, expression As Regex = Nothing
        Dim regexString As String, referenceGuid As Guid
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "Attempting to retrieve a Service Method Parameter from the database.")
        ' The connection string is assigned before the Try block, so a failure while reading it is
        ' not handled by this method.
        dbConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
        Try
            dbConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", String.Format("Executing stored procedure ServiceMethodParameterGet with parameters (@ServiceId: {0}, @ProviderMethodId: {1}, @ParameterId: {2}).", ServiceId, ProviderMethodId, ParameterId))
            ' The wrapper supplies dataReader through its ByRef argument, and the Finally block
            ' disposes it on every path.
            Dim retCode As Integer = Helm4DB.ServiceMethodParameterGet(dbConnection, ServiceId, ProviderMethodId, ParameterId, dataReader)
            If retCode = 0 Then
                'SUCCESS
                If dataReader.Read Then
                    regexString = CType(dataReader.Item("RegularExpression"), String)
                    ' The sentinel text marks a parameter that has no pattern, so no Regex is
                    ' built for it. Any other text is compiled as a pattern at this point.
                    If (String.Compare(regexString, "!$%NULL%$!") = 0) Then
                        expression = Nothing
                    Else
                        expression = New Regex(regexString)
                    End If
                    Dim referenceGuidRaw = dataReader.Item("ReferenceGuid")
                    ' A null or DBNull column becomes Nothing, which for the Guid structure means
                    ' Guid.Empty.
                    If referenceGuidRaw Is Nothing OrElse Convert.IsDBNull(referenceGuidRaw) Then
                        referenceGuid = Nothing
                    Else
                        referenceGuid = CType(referenceGuidRaw, Guid)
                    End If
                    ' The dates are stored as tick counts and rebuilt as UTC values. For example,
                    ' 10,000,000 ticks is one second past Date.MinValue. The PermittedTags
                    ' sentinel becomes Nothing in the same way as the pattern.
                    ServiceMethodParameterRef = New ServiceMethodParameter(CType(dataReader.Item("ServiceId"), Integer), _
                        CType(dataReader.Item("ProviderMethodId"), Integer), _
                        CType(dataReader.Item("ParameterId"), Integer), _
                        CType(dataReader.Item("ParameterName"), String), _
                        CType(dataReader.Item("FriendlyName"), String), _
                        CType(dataReader.Item("ParameterType"), String), _
                        referenceGuid, _
                        expression, _
                        CType(dataReader.Item("MinimumValue"), Integer), _
                        CType(dataReader.Item("MaximumValue"), Integer), _
                        CType(dataReader.Item("DefaultValue"), String), _
                        CType(dataReader.Item("PossibleValues"), String), _
                        CType(dataReader.Item("IsRequired"), Boolean), _
                        CType(dataReader.Item("AllowTagText"), Boolean), _
                        If(String.Compare(CType(dataReader.Item("PermittedTags"), String), "!$%NULL%$!") = 0, Nothing, CType(dataReader.Item("PermittedTags"), String)), _
                        New Date(CType(dataReader.Item("CreationDate"), Long), DateTimeKind.Utc), _
                        New Date(CType(dataReader.Item("LastModifiedDate"), Long), DateTimeKind.Utc))
                    ' The reader is closed here only when a row was read; the Finally block
                    ' disposes it in every case.
                    dataReader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "The stored procedure ServiceMethodParameterGet executed successfully.")
                RetVal.SetResponse(ResponseStatus.SUCCESS, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParameterGet")
            End If
        Catch sqlException As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "The stored procedure ServiceMethodParameterGet failed with the following exceptions...")
            RetVal.SetResponse(ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParameterGet")
            For Each sqlError As SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Service Method Parameter: {0}", sqlException.StackTrace)
        Finally
            If Not dataReader Is Nothing Then
                dataReader.Dispose()
            End If
            ' The Then branch is empty, so the connection is closed and disposed only when it is
            ' still open.
            If Not dbConnection.State = ConnectionState.Open Then
            Else
                dbConnection.Close()
                dbConnection.Dispose()
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Appends one parameter for each row of the given service and provider method to the caller's
    ''' collection. The collection must already exist, and any items it already holds are kept.
    ''' Result codes follow GetParameter: SUCCESS 2 when the procedure returns 0, and FAILURE 3 on a
    ''' SqlException.
    ''' </summary>
    Friend Function GetParameters(ByVal ServiceId As Integer, ByVal ProviderMethodId As Integer, ByRef ServiceMethodParametersRef As ServiceMethodParameterCollection) As Result
        Dim RetVal = New Result, dbConnection = New SqlConnection, dataReader As IDataReader = Nothing, expression As Regex = Nothing, regexString As String, referenceGuid As Guid
        Dim serviceMethodParameter As ServiceMethodParameter = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "Attempting to retrieve Service Method Parameters from the database.")
        dbConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
        Try
            dbConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", String.Format("Executing stored procedure ServiceMethodParametersGet with parameters (@ServiceId: {0}, @ProviderMethodId: {1}).", ServiceId, ProviderMethodId))
            Dim retCode As Integer = Helm4DB.ServiceMethodParametersGet(dbConnection, ServiceId, ProviderMethodId, dataReader)
            If retCode = 0 Then
                'SUCCESS
                While dataReader.Read
                    ' Each row is converted the same way as in GetParameter. The expression and
                    ' referenceGuid values are reassigned for every row, so nothing carries over
                    ' from the previous row.
                    regexString = CType(dataReader.Item("RegularExpression"), String)
                    If (String.Compare(regexString, "!$%NULL%$!") = 0) Then
                        expression = Nothing
                    Else
                        expression = New Regex(regexString)
                    End If
                    Dim referenceGuidRaw = dataReader.Item("ReferenceGuid")
                    If referenceGuidRaw Is Nothing OrElse Convert.IsDBNull(referenceGuidRaw) Then
                        referenceGuid = Nothing
                    Else
                        referenceGuid = CType(referenceGuidRaw, Guid)
                    End If
                    serviceMethodParameter = New ServiceMethodParameter( _
                        CType(dataReader.Item("ServiceId"), Integer), _
                        CType(dataReader.Item("ProviderMethodId"), Integer), _
                        CType(dataReader.Item("ParameterId"), Integer), _
                        CType(dataReader.Item("ParameterName"), String), _
                        CType(dataReader.Item("FriendlyName"), String), _
                        CType(dataReader.Item("ParameterType"), String), _
                        referenceGuid, _
                        expression, _
                        CType(dataReader.Item("MinimumValue"), Integer), _
                        CType(dataReader.Item("MaximumValue"), Integer), _
                        CType(dataReader.Item("DefaultValue"), String), _
                        CType(dataReader.Item("PossibleValues"), String), _
                        CType(dataReader.Item("IsRequired"), Boolean), _
                        CType(dataReader.Item("AllowTagText"), Boolean), _
                        If(String.Compare(CType(dataReader.Item("PermittedTags"), String), "!$%NULL%$!") = 0, Nothing, CType(dataReader.Item("PermittedTags"), String)), _
                        New Date(CType(dataReader.Item("CreationDate"), Long), DateTimeKind.Utc), _
                        New Date(CType(dataReader.Item("LastModifiedDate"), Long), DateTimeKind.Utc))
                    ' Each row produces its own object, so the collection never holds the same
                    ' instance twice.
                    ServiceMethodParametersRef.Add(serviceMethodParameter)
                End While
                ' The reader is closed once all rows are consumed; the Finally block still
                ' disposes it.
                dataReader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "The stored procedure ServiceMethodParametersGet executed successfully.")
                RetVal.SetResponse(ResponseStatus.SUCCESS, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParametersGet")
            End If
        Catch sqlException As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "The stored procedure ServiceMethodParametersGet failed with the following exceptions...")
            RetVal.SetResponse(ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParametersGet")
            For Each sqlError As SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Service Method Parameters: {0}", sqlException.StackTrace)
        Finally
            If Not dataReader Is Nothing Then
                dataReader.Dispose()
            End If
            ' As in GetParameter, cleanup happens only when the connection reached the Open state.
            If Not dbConnection.State = ConnectionState.Open Then
            Else
                dbConnection.Close()
                dbConnection.Dispose()
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Inserts when IsNew is set, and otherwise updates when IsDirty is set. If neither flag is
    ''' set, no database call is made and a fresh Result is returned. Only the three ids and one
    ''' tick count are passed to the stored procedure. On return code 0 the result carries the
    ''' object's Key and both flags are cleared, so a second Save does nothing. On any other outcome
    ''' the flags stay set, so a later Save repeats the same branch.
    ''' </summary>
    Friend Function Save(ByRef ServiceMethodParameterRef As ServiceMethodParameter) As Result
        Dim RetVal As New Result, dbConnection As New SqlConnection, regularExpression As String = String.Empty, value As New Text.StringBuilder, retCode As Integer, retVal_Integer As Integer
        If ServiceMethodParameterRef.IsNew Then
            dbConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
            If Not ServiceMethodParameterRef.RegularExpression Is Nothing Then
                regularExpression = ServiceMethodParameterRef.RegularExpression.ToString
            End If
            Try
                ' This parameter text is built only for the debug message below.
                value.AppendFormat("(@ServiceId: {0}, @ProviderMethodId: {1}, ", ServiceMethodParameterRef.ServiceId, ServiceMethodParameterRef.ProviderMethodId)
                value.AppendFormat("@ParameterId: {0}, @CreationDate: {1})", ServiceMethodParameterRef.ParameterId, ServiceMethodParameterRef.CreationDateUTC.Ticks)
                dbConnection.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServiceMethodParameterAdd with parameters {0}.", value.ToString))
                ' CreationDateUTC is sent as Ticks, the same form that GetParameter turns back
                ' into a UTC Date.
                retCode = Helm4DB.ServiceMethodParameterAdd(dbConnection, ServiceMethodParameterRef.ServiceId, ServiceMethodParameterRef.ProviderMethodId, ServiceMethodParameterRef.ParameterId, ServiceMethodParameterRef.CreationDateUTC.Ticks, retVal_Integer)
                If retCode = 0 Then
                    'SUCCESS
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServiceMethodParameterAdd executed successfully.")
                    RetVal.SetResponse(ResponseStatus.SUCCESS, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParameterAdd")
                    RetVal.SetString(ServiceMethodParameterRef.Key)
                    ' Clearing IsNew after the insert sends the next change through the update
                    ' branch instead of a second insert.
                    ServiceMethodParameterRef.IsNew = False
                    ServiceMethodParameterRef.IsDirty = False
                End If
            Catch sqlException As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServiceMethodParameterAdd failed with the following exceptions...")
                RetVal.SetResponse(ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParameterAdd")
                For Each sqlError As SqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to add a Service Method Parameter: {0}", sqlException.StackTrace)
            Finally
                ' The connection is closed and disposed only when it was actually opened.
                If dbConnection.State = ConnectionState.Open Then
                    dbConnection.Close()
                    dbConnection.Dispose()
                End If
            End Try
        ElseIf ServiceMethodParameterRef.IsDirty Then
            ' Update path: the same steps as the insert, but with the LastModifiedDateUTC ticks
            ' and the update procedure.
            dbConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
            If Not ServiceMethodParameterRef.RegularExpression Is Nothing Then
                regularExpression = ServiceMethodParameterRef.RegularExpression.ToString
            End If
            Try
                value.AppendFormat("(@ServiceId: {0}, @ProviderMethodId: {1}, ", ServiceMethodParameterRef.ServiceId, ServiceMethodParameterRef.ProviderMethodId)
                value.AppendFormat("@ParameterId: {0}, @LastModifiedDate: {1})", ServiceMethodParameterRef.ParameterId, ServiceMethodParameterRef.LastModifiedDateUTC.Ticks)
                dbConnection.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServiceMethodParameterUpdate with parameters {0}.", value.ToString))
                ' The row is located by the three ids, and the LastModifiedDateUTC tick count is
                ' the only other value sent.
                retCode = Helm4DB.ServiceMethodParameterUpdate(dbConnection, ServiceMethodParameterRef.ServiceId, ServiceMethodParameterRef.ProviderMethodId, ServiceMethodParameterRef.ParameterId, ServiceMethodParameterRef.LastModifiedDateUTC.Ticks, retVal_Integer)
                If retCode = 0 Then
                    'SUCCESS
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServiceMethodParameterUpdate executed successfully.")
                    RetVal.SetResponse(ResponseStatus.SUCCESS, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParameterUpdate")
                    RetVal.SetString(ServiceMethodParameterRef.Key)
                    ' IsNew is already False on this branch; both flags are reset to show the
                    ' object now matches the stored row.
                    ServiceMethodParameterRef.IsNew = False
                    ServiceMethodParameterRef.IsDirty = False
                End If
            Catch sqlException As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServiceMethodParameterUpdate failed with the following exceptions...")
                RetVal.SetResponse(ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParameterUpdate")
                For Each sqlError As SqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to update a Service Method Parameter: {0}", sqlException.StackTrace)
            Finally
                ' Cleanup follows the same rule as the insert branch: close and dispose only an
                ' open connection.
                If dbConnection.State = ConnectionState.Open Then
                    dbConnection.Close()
                    dbConnection.Dispose()
                End If
            End Try
        End If
        ' When neither flag was set, this Result has had no status assigned by this method.
        Return RetVal
    End Function

    ''' <summary>
    ''' Deletes the row that matches the object's three ids. On return code 0 the result holds the
    ''' object's Key, while the object and its flags are left unchanged. A SqlException gives
    ''' FAILURE code 3, with each SqlError logged.
    ''' </summary>
    Friend Function Delete(ByRef ServiceMethodParameterRef As ServiceMethodParameter) As Result
        Dim RetVal As New Result, dbConnection As New SqlConnection, retCode As Integer, retVal_Integer As Integer
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Service Method Parameter from the database.")
        dbConnection.ConnectionString = Data.HelmData.GetInstance().GetConnStr
        Try
            dbConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ServiceMethodParameterDelete with parameters (@ServiceId: {0}, @ProviderMethodId: {1}, @ParameterId: {2}).", ServiceMethodParameterRef.ServiceId, ServiceMethodParameterRef.ProviderMethodId, ServiceMethodParameterRef.ParameterId))
            retCode = Helm4DB.ServiceMethodParameterDelete(dbConnection, ServiceMethodParameterRef.ServiceId, ServiceMethodParameterRef.ProviderMethodId, ServiceMethodParameterRef.ParameterId, retVal_Integer)
            If retCode = 0 Then
                'SUCCESS
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServiceMethodParameterDelete executed successfully.")
                RetVal.SetResponse(ResponseStatus.SUCCESS, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParameterDelete")
                RetVal.SetString(ServiceMethodParameterRef.Key)
            End If
        Catch sqlException As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServiceMethodParameterDelete failed with the following exceptions...")
            RetVal.SetResponse(ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceMethodParameterDelete")
            For Each sqlError As SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Service Method Parameter: {0}", sqlException.StackTrace)
        Finally
            ' The connection is released only if Open succeeded; a failed Open leaves it unopened
            ' and no cleanup runs.
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
                dbConnection.Dispose()
            End If
        End Try
        ' On a nonzero return code the Result is returned as constructed, with no status set here.
        Return RetVal
    End Function
#End Region
End Class 'ServiceMethodParameterEngine
