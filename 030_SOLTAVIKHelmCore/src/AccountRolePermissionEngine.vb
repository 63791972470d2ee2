' Adds and removes links between account roles and permissions by calling the Helm4DB
' stored-procedure wrappers, and returns a Result that callers check for success or failure. Save
' adds one role/permission pairing, Delete removes one pairing, and DeleteAll passes only a role
' id. Each call opens its own SqlConnection using the connection string from HelmData, logs the
' procedure and its parameters, runs one procedure, and closes the connection in its Finally
' block. Code reaches the class through GetInstance, which keeps one shared instance in _engine.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm

Friend NotInheritable Class AccountRolePermissionEngine
    ''' <summary>
    ''' Holds the shared instance handed out by GetInstance and stays Nothing until the first call.
    ''' </summary>
    Private Shared _engine As AccountRolePermissionEngine
    Private Const ClassName As String = "AccountRolePermissionEngine"

    ''' <summary>
    ''' Private, so instances come only from GetInstance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As AccountRolePermissionEngine
        If (_engine Is Nothing) Then
            _engine = New AccountRolePermissionEngine
        End If
        Return _engine
    End Function

    ''' <summary>
    ''' The Result stays as constructed unless the procedure returns 0, which sets a success
    ''' response, or raises a SqlException, which sets a failure response. Any other exception type
    ''' is not caught and reaches the caller after Finally runs.
    ''' </summary>
    Friend Function Save(ByVal PermissionId As Integer, ByVal AccountRoleId As Integer) As Result
        Dim lErrorCode As Integer
        Dim lResult As New Result
        Dim sqlConn As New SqlClient.SqlConnection()
        ' Captured once so the logged value and the value sent to the database match. It is sent
        ' as Ticks, a Long count of 100-nanosecond intervals, not as a DateTime.
        Dim creationDate As DateTime = DateTime.UtcNow
        Dim strParams As New System.Text.StringBuilder
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Account Role Permission data to the database.")
        ' The connection string is set before the Try, so a failure while fetching it propagates
        ' without reaching the Catch.
        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            ' Builds the parameter text for the debug log only; the procedure call below takes the
            ' values directly.
            strParams.AppendFormat("(@PermissionId : {0}, @AccountRoleId: {1}, @CreationDate: {2})", _
                PermissionId, AccountRoleId, creationDate.Ticks)
            sqlConn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                       String.Format("Executing stored procedure AccountRolePermissionAdd with parameters {0}.", strParams.ToString))
            ' The outcome is decided from lRetVal alone.
            Dim lRetVal As Integer = Helm4DB.AccountRolePermissionAdd(sqlConn, PermissionId, AccountRoleId, creationDate.Ticks, lErrorCode)
            ' Only 0 counts as success. A nonzero return sets no response, and lResult is returned
            ' as constructed.
            If lRetVal = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountRolePermissionAdd executed successfully.")
                lResult.SetResponse( _
                    ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=AccountRolePermissionAdd")
            End If
        Catch ex As SqlClient.SqlException
            ' Logs a header line here, then one line per SqlError below, because a single
            ' SqlException can carry several errors.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountRolePermissionAdd failed with the following exceptions...")
            ' The failure response uses the same identifier string and procedure name as the
            ' success response. Only the status and the numeric argument differ: 3 here instead of
            ' 2.
            lResult.SetResponse( _
                ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=AccountRolePermissionAdd")
            For Each err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next
            ' AdvancedErrors receives the stack trace, not the message; the error messages go only
            ' to the log above.
            lResult.AdvancedErrors = _
                String.Format("An exception occurred while attempting to add an Account Role Permission: {0}", _
                    ex.StackTrace)
        Finally
            ' Close and Dispose run only when the connection reached the Open state.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If
        End Try
        Return lResult
    End Function
    ''' <summary>
    ''' Follows the same flow as Save but without a creation date: one connection and one
    ''' AccountRolePermissionDelete call. It reports success only on a return of 0 and failure only
    ''' on a SqlException.
    ''' </summary>
    Friend Function Delete(ByVal PermissionId As Integer, ByVal AccountRoleId As Integer) As Result
        Dim lErrorCode As Integer
        Dim lResult As New Result
        Dim sqlConn As New SqlClient.SqlConnection()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Account Role Permission from the database.")
        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            sqlConn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Executing stored procedure AccountRolePermissionDelete with parameters (@PermissionId: {0}, @AccountRoleId: {1}).", _
                    PermissionId, AccountRoleId))
            ' Passes both ids, so the call targets the single pairing of this permission and this
            ' role.
            Dim lRetVal As Integer = Helm4DB.AccountRolePermissionDelete(sqlConn, PermissionId, AccountRoleId, lErrorCode)
            If lRetVal = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure AccountRolePermissionDelete executed successfully.")
                lResult.SetResponse( _
                    ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=AccountRolePermissionDelete")
            End If
        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure AccountRolePermissionDelete failed with the following exceptions...")
            lResult.SetResponse( _
                ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=AccountRolePermissionDelete")
            For Each err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next
            lResult.AdvancedErrors = _
                String.Format("An exception occurred while attempting to delete an Account Role Permission: {0}", _
                    ex.StackTrace)
        Finally
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If
        End Try
        Return lResult
    End Function
    ''' <summary>
    ''' Follows the same flow as Delete but is keyed on the role id alone and calls
    ''' AccountRolePermissionsDelete; no permission id is supplied.
    ''' </summary>
    Friend Function DeleteAll(ByVal AccountRoleId As Integer) As Result
        Dim lErrorCode As Integer
        Dim lResult As New Result
        Dim sqlConn As New SqlClient.SqlConnection()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "Attempting to delete an Account Role Permissions from the database.")
        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            sqlConn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", _
                String.Format("Executing stored procedure AccountRolePermissionsDelete with parameters (@AccountRoleId: {0}).", _
                    AccountRoleId))
            Dim lRetVal As Integer = Helm4DB.AccountRolePermissionsDelete(sqlConn, AccountRoleId, lErrorCode)
            If lRetVal = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure AccountRolePermissionsDelete executed successfully.")
                lResult.SetResponse( _
                    ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=AccountRolePermissionsDelete")
            End If
        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure AccountRolePermissionsDelete failed with the following exceptions...")
            lResult.SetResponse( _
                ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=AccountRolePermissionsDelete")
            For Each err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next
            lResult.AdvancedErrors = _
                String.Format("An exception occurred while attempting to delete Account Role Permissions: {0}", _
                    ex.StackTrace)
        Finally
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If
        End Try
        Return lResult
    End Function

End Class
