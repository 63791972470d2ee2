' Stores and loads login roles through a single shared engine returned by GetInstance. Create
' builds a new role and calls that role's own Save. The reads, Save and Delete each open their own
' SqlConnection from the HelmData connection string and call a Helm4DB stored-procedure wrapper.
' The reads turn reader rows into LoginRole or Login objects. Each reports its outcome through a
' Result: SqlExceptions are logged one error at a time and become a failure Result, and the reader
' and connection are released in Finally blocks. Success codes are 2, SQL failures 3, and the
' catch-all in Create uses 1.
Imports System.Data.SqlClient
Imports System.Text

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Data

Friend NotInheritable Class LogInRoleEngine
    ''' <summary>
    ''' Holds the one engine instance; it is created on the first GetInstance call and then reused
    ''' for the life of the process.
    ''' </summary>
    Private Shared _engine As LogInRoleEngine
    Private Const ClassName As String = "LogInRoleEngine"

    ''' <summary>
    ''' The constructor is private, so instances can only be obtained through GetInstance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Creates the engine on the first call and returns that same object on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As LogInRoleEngine
        If LogInRoleEngine._engine Is Nothing Then
            LogInRoleEngine._engine = New LogInRoleEngine()
        End If
        Return LogInRoleEngine._engine
    End Function

    ''' <summary>
    ''' Builds a role in memory and persists it by calling LoginRole.Save, returning that Result
    ''' unchanged. LoginRoleRef is assigned before saving, so the caller receives the object even
    ''' when the save reports failure. Any exception, not just SqlException, is caught here and
    ''' becomes a failure Result with code 1.
    ''' </summary>
    Friend Function Create(ByVal LoginRoleName As String, ByVal LoginRoleDescription As String, ByVal AccountId As Integer, ByRef LoginRoleRef As LoginRole) As Result
        Dim oResult As Result = Nothing
        ' One timestamp is captured so the creation and last-modified dates of the new role are
        ' identical.
        Dim utcNow As DateTime = DateTime.UtcNow
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Login Role.")
        Try
            ' -1 serves as the role id until the database assigns a real one.
            LoginRoleRef = New LoginRole(-1, LoginRoleName, LoginRoleDescription, AccountId, utcNow, utcNow)
            oResult = LoginRoleRef.Save()
            If (oResult.Status = ResponseStatus.Success) Then
                ' This logs whatever RoleId the object holds after Save; the Save method of this
                ' engine places the new id on the Result, not on the role.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Login Role Id {0} for Account Id {1}.", LoginRoleRef.RoleId, LoginRoleRef.AccountId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Login Role {0} for Account Id {1}.", LoginRoleName, AccountId))
            End If
        Catch ex As Exception
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Login Role.", ex.Message))
            ' A fresh Result is needed because the exception may occur before Save returns,
            ' leaving oResult as Nothing.
            oResult = New Result()
            oResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Login Role: {0}.", ex.StackTrace)
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Reads one role by id into LoginRoleRef. Only the first row is used. If no row comes back,
    ''' LoginRoleRef keeps its incoming value and the Result still reports success, so callers must
    ''' check the reference themselves. A nonzero return from the wrapper leaves the Result without
    ''' any response set.
    ''' </summary>
    Friend Function GetLogInRole(ByVal RoleId As Integer, ByRef LoginRoleRef As LoginRole) As Result
        Dim oResult As Result = New Result()
        Dim oConnection As SqlConnection = New SqlConnection()
        Dim reader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRole", "Attempting to retrieve a Login Role from the database.")

        ' The connection string is fetched outside the Try, so a failure here propagates to the
        ' caller instead of becoming a failure Result.
        oConnection.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            oConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRole", String.Format("Executing stored procedure LoginRoleGet with parameters (@LoginRoleId: {0}).", RoleId))
            ' The reader starts as Nothing and is read right after this call, so the wrapper is
            ' expected to supply it through this argument.
            Dim retval As Integer = Helm4DB.LoginRoleGet(oConnection, RoleId, reader)

            If (retval = 0) Then
                If (reader.Read()) Then
                    ' Dates are stored as Int64 tick counts and rebuilt here as UTC DateTime
                    ' values, matching the Ticks written by Save.
                    LoginRoleRef = New LoginRole(CInt(reader("LoginRoleId")), CStr(reader("LoginRoleName")), CStr(reader("LoginRoleDescription")), CInt(reader("AccountId")), New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                    reader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRole", "The stored procedure LoginRoleGet executed successfully.")
                oResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRoleGet")
            End If
        Catch exception As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRole", "The stored procedure LoginRoleGet failed with the following exceptions...")
            oResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRoleGet")
            For Each oError As SqlError In exception.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRole", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
            Next
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Login Role (Login Role Id: {0}): {1}", RoleId, exception.StackTrace)
        Finally
            ' The reader is disposed even when it was already closed, and also when Read found no
            ' row and Close was skipped.
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If
            ' The connection is closed and disposed only if it reached the Open state; when Open
            ' itself failed there is nothing to close.
            If (oConnection.State = ConnectionState.Open) Then
                oConnection.Close()
                oConnection.Dispose()
            End If
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Appends every role of the account to the caller's collection. The collection must already
    ''' exist, and items already in it are kept. An account with no roles yields success with
    ''' nothing added. A nonzero wrapper return leaves the Result without a response and the
    ''' collection untouched.
    ''' </summary>
    Friend Function GetLoginRoles(ByVal AccountId As Integer, ByRef LoginRolesRef As LogInRoleCollection) As Result
        Dim oResult As Result = New Result()
        Dim oConnection As SqlConnection = New SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim oLoginRole As LoginRole = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRoles", "Attempting to retrieve Login Roles from the database.")

        oConnection.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            oConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRoles", String.Format("Executing stored procedure LoginRolesGet with parameters (@AccountId: {0}).", AccountId))
            Dim retval As Integer = Helm4DB.LoginRolesGet(oConnection, AccountId, reader)

            If (retval = 0) Then
                ' Each row becomes a new LoginRole object, built in the same way as GetLogInRole
                ' builds its single role.
                While (reader.Read())
                    oLoginRole = New LoginRole(CInt(reader("LoginRoleId")), CStr(reader("LoginRoleName")), CStr(reader("LoginRoleDescription")), CInt(reader("AccountId")), New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                    LoginRolesRef.Add(oLoginRole)
                End While
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRoles", "The stored procedure LoginRolesGet executed successfully.")
                oResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolesGet")
            End If
        Catch exception As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRoles", "The stored procedure LoginRolesGet failed with the following exceptions...")
            oResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolesGet")
            For Each oError As SqlError In exception.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRoles", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
            Next
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Login Roles for Account Id: {0}: {1}", AccountId, exception.StackTrace)
        Finally
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If
            If (oConnection.State = ConnectionState.Open) Then
                oConnection.Close()
                oConnection.Dispose()
            End If
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Appends every login assigned to the given role to the caller's collection, which must
    ''' already exist; existing items are kept. With no matching logins, the Result reports success
    ''' and nothing is added.
    ''' </summary>
    Friend Function GetLogins(ByVal LoginRoleId As Integer, ByRef LoginsRef As LoginCollection) As Result
        Dim oResult As Result = New Result()
        Dim oConnection As SqlConnection = New SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim oLogin As Login = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogins", "Attempting to retrieve Logins by Login Role from the database.")

        oConnection.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            oConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogins", String.Format("Executing stored procedure LoginsGetByRoleId with parameters (@LoginRoleId: {0}).", LoginRoleId))
            Dim retval As Integer = Helm4DB.LoginsGetByRoleId(oConnection, LoginRoleId, reader)

            If (retval = 0) Then
                While (reader.Read())
                    ' LoginStatus is read as a byte and cast to LoginStatusEnum. The creation and
                    ' modification dates are rebuilt as UTC DateTime values from their tick
                    ' counts. LastLoginDate is passed on as the raw Int64 without conversion.
                    oLogin = New Login(CInt(reader("LoginId")), CStr(reader("LoginName")), CInt(reader("AccountId")), CStr(reader("LoginPassword")), CStr(reader("FirstName")), CStr(reader("LastName")), CStr(reader("EmailAddress")), CType(CByte(reader("LoginStatus")), LoginStatusEnum), CStr(reader("LoginCulture")), CInt(reader("LoginRoleId")), CBool(reader("IsAdministrator")), CBool(reader("IsDemo")), New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc), CLng(reader("LastLoginDate")))
                    LoginsRef.Add(oLogin)
                End While
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogins", "The stored procedure LoginsGetByRoleId executed successfully.")
                oResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginsGetByRoleId")
            End If
        Catch exception As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogins", "The stored procedure LoginsGetByRoleId failed with the following exceptions...")
            oResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginsGetByRoleId")
            For Each oError As SqlError In exception.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogins", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
            Next
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Logins for Login Role Id: {0}): {1}", LoginRoleId, exception.StackTrace)
        Finally
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If
            If (oConnection.State = ConnectionState.Open) Then
                oConnection.Close()
                oConnection.Dispose()
            End If
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Chooses the procedure from the role's flags. A new role is inserted with LoginRoleAdd, and
    ''' an existing dirty role is updated with LoginRoleUpdate. A role that is neither new nor dirty
    ''' causes no database call and returns a Result with no response set. The flags are cleared
    ''' only when the wrapper returns 0.
    ''' </summary>
    Friend Function Save(ByRef LoginRoleRef As LoginRole) As Result
        Dim oResult As Result = New Result()
        Dim oConnection As SqlConnection = New SqlConnection()

        ' The builder only assembles the parameter text for the debug log; it is not sent to the
        ' database.
        Dim sb As StringBuilder = New StringBuilder()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Login Role data to the database.")

        If (LoginRoleRef.IsNew) Then
            oConnection.ConnectionString = HelmData.GetInstance().GetConnStr()
            Try
                sb.AppendFormat("(@LoginRoleName: {0}, @LoginRoleDescription: {1}, ", LoginRoleRef.Name, LoginRoleRef.Description)
                ' The creation date is sent as DateTime ticks, the same form the read methods
                ' convert back to UTC.
                sb.AppendFormat("@AccountId : {0}, @CreationDate: {1})", LoginRoleRef.AccountId, LoginRoleRef.CreationDateUTC.Ticks)
                oConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure LoginRoleAdd with parameters {0}.", sb.ToString()))
                Dim LoginRoleId As Integer
                Dim currentTransaction As Integer
                ' LoginRoleId receives the id assigned by the database for the new row.
                Dim retval As Integer = Helm4DB.LoginRoleAdd(oConnection, LoginRoleRef.Name, LoginRoleRef.Description, LoginRoleRef.AccountId, LoginRoleRef.CreationDateUTC.Ticks, LoginRoleId, currentTransaction)

                If (retval = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginRoleAdd executed successfully.")
                    oResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRoleAdd")
                    ' The new id is returned on the Result. LoginRoleRef.RoleId is not changed
                    ' here, so callers wanting the id must read it from the Result.
                    oResult.SetInteger(LoginRoleId)
                    ' Clearing IsNew makes a later Save of the same object take the update branch
                    ' instead of inserting a second row.
                    LoginRoleRef.IsNew = False
                    LoginRoleRef.IsDirty = False
                End If
            Catch exception As SqlException
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginRoleAdd failed with the following exceptions...")
                oResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRoleAdd")
                For Each oError As SqlError In exception.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                Next
                oResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a Login Role: {0}", exception.StackTrace)
            Finally
                If (oConnection.State = ConnectionState.Open) Then
                    oConnection.Close()
                    oConnection.Dispose()
                End If
            End Try
        Else
            ' Only changed roles are written, which avoids a database round trip when nothing was
            ' modified.
            If (LoginRoleRef.IsDirty) Then
                oConnection.ConnectionString = HelmData.GetInstance().GetConnStr()
                Try
                    sb.AppendFormat("(@LoginRoleId: {0}, @LoginRoleName: {1}, ", LoginRoleRef.RoleId, LoginRoleRef.Name)
                    sb.AppendFormat("@LoginRoleDescription: {0} @AccountId: {1}, ", LoginRoleRef.Description, LoginRoleRef.AccountId)
                    ' LastModifiedDateUTC is sent as it stands. This method does not refresh it,
                    ' so it must already hold the intended timestamp.
                    sb.AppendFormat("@LastModifiedDate: {0})", LoginRoleRef.LastModifiedDateUTC.Ticks)
                    oConnection.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure LoginRoleUpdate with parameters {0}.", sb.ToString()))

                    Dim currentTransaction As Integer

                    Dim retval As Integer = Helm4DB.LoginRoleUpdate(oConnection, LoginRoleRef.RoleId, LoginRoleRef.Name, LoginRoleRef.Description, LoginRoleRef.AccountId, LoginRoleRef.LastModifiedDateUTC.Ticks, currentTransaction)
                    If (retval = 0) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginRoleUpdate executed successfully.")
                        oResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRoleUpdate")
                        ' On update, the existing RoleId is returned on the Result, so callers can
                        ' read the id in the same way after either branch.
                        oResult.SetInteger(LoginRoleRef.RoleId)
                        LoginRoleRef.IsNew = False
                        LoginRoleRef.IsDirty = False
                    End If
                Catch exception As SqlException
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginRoleUpdate failed with the following exceptions...")
                    oResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRoleUpdate")
                    For Each oError As SqlError In exception.Errors
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                    Next
                    oResult.AdvancedErrors = String.Format("An exception occurred while attempting to update a Login Role: {0}", exception.StackTrace)
                Finally
                    If (oConnection.State = ConnectionState.Open) Then
                        oConnection.Close()
                        oConnection.Dispose()
                    End If
                End Try
            End If
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Deletes the role with the RoleId held by LoginRoleRef and returns that id on success. The
    ''' object's IsNew and IsDirty flags are left unchanged after deletion. A nonzero return from
    ''' the wrapper leaves the Result without any response set.
    ''' </summary>
    Friend Function Delete(ByRef LoginRoleRef As LoginRole) As Result
        Dim oResult As Result = New Result()
        Dim oConnection As SqlConnection = New SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Login Role from the database.")

        oConnection.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            oConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure LoginRoleDelete with parameters (@LoginRoleId: {0}).", LoginRoleRef.RoleId))

            Dim currentTransaction As Integer

            ' Only the role id is passed to the wrapper, so the other fields of LoginRoleRef play
            ' no part in the deletion.
            Dim retval As Integer = Helm4DB.LoginRoleDelete(oConnection, LoginRoleRef.RoleId, currentTransaction)
            If (retval = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure LoginRoleDelete executed successfully.")
                oResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRoleDelete")
                oResult.SetInteger(LoginRoleRef.RoleId)
            End If
        Catch exception As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure LoginRoleDelete failed with the following exceptions...")
            oResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRoleDelete")
            For Each oError As SqlError In exception.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
            Next
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Login Role: {0}", exception.StackTrace)
        Finally
            If (oConnection.State = ConnectionState.Open) Then
                oConnection.Close()
                oConnection.Dispose()
            End If
        End Try
        Return oResult
    End Function

End Class
