Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Represents a Login Role.
''' </summary>
''' <remarks>
''' 
''' # Features::
'''   + Assign and revoke permissions directly to and from the Login Role
'''   + Save and delete this Login Role.
''' 
''' # Assumptions::
''' 	+ No Assumptions
''' 
''' # Effects::
'''   None
''' </remarks>
Public NotInheritable Class LoginRole
    Inherits HelmDataObject

#Region "Private Class Specific Declarations"

    ' Private instance variables
    Private Const ClassName As String = "LoginRole"
    Private _roleId As Integer
    Private _roleName As String
    Private _roleDescription As String
    Private _accountId As Integer
    Private _permissions As PermissionCollection = Nothing
    Private _logins As LoginCollection = Nothing

#End Region

#Region "Object Construction"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Friend Sub New(ByVal RoleId As Integer, ByVal RoleName As String, ByVal RoleDescription As String, ByVal AccountId As Integer, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _roleId = RoleId
        _roleName = RoleName
        _roleDescription = RoleDescription
        _accountId = AccountId
        ' An id of -1 marks a role that has not been stored yet. Save replaces _roleId with
        ' the id that storage returns.
        Me.IsNew = (_roleId = -1)
    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Unique number for this Login Role.
    ''' </summary>
    Public ReadOnly Property RoleId() As Integer
        Get
            Return _roleId
        End Get
    End Property

    ''' <summary>
    ''' Name for this Login Role.
    ''' </summary>
    Public Property Name() As String
        Get
            Return _roleName
        End Get
        Set(ByVal Value As String)
            ' The comparison is case-sensitive, so renaming "Admin" to "admin" counts as a
            ' change. Without UpdateLoginRole the assignment is silently ignored: the old
            ' value stays and IsDirty is not set.
            If String.Compare(Value, _roleName, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateLoginRole") Then
                _roleName = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Description of this Login Role.
    ''' </summary>
    Public Property Description() As String
        Get
            Return _roleDescription
        End Get
        Set(ByVal Value As String)
            ' Same rule as Name: case-sensitive, and silently ignored without UpdateLoginRole.
            If String.Compare(Value, _roleDescription, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateLoginRole") Then
                _roleDescription = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unique number for your account.
    ''' </summary>
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    ''' <summary>
    ''' Listing of all permissions assigned to the Login Role.
    ''' </summary>
    Public ReadOnly Property Permissions() As PermissionCollection
        Get
            ' Permissions load from storage once per instance. Later reads only call Clean on
            ' the cached collection and never reload, so changes made elsewhere are not seen.
            If _permissions Is Nothing Then
                _permissions = New PermissionCollection
                PermissionEngine.GetInstance.GetLoginRolePermissions(_roleId, _permissions)
            Else
                _permissions.Clean()
            End If
            Return _permissions
        End Get
    End Property

    ''' <summary>
    ''' Listing of all Logins that are members of this Login Role.
    ''' </summary>
    Friend ReadOnly Property Members() As LoginCollection
        Get
            ' Loaded once per instance, like Permissions. Later reads never go back to
            ' storage.
            If _logins Is Nothing Then
                _logins = New LoginCollection
                LogInRoleEngine.GetInstance.GetLogins(_roleId, _logins)
            Else
                _logins.Clean()
            End If
            Return _logins
        End Get
    End Property

#End Region

#Region "Overridable Properties"

    ''' <summary>
    ''' Consists of the unique number ID for this Login Role.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' LogInRoleCollection.Contains builds the same string from the id, so changing
            ' this format breaks collection lookups.
            Return _roleId.ToString()
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Used to assign a permission to this Login Role.
    ''' </summary>
    ''' <param name="LoginPermissionRef">Permission.</param>
    Public Function AssignPermission(ByRef LoginPermissionRef As Permission) As Result

        Dim ActionResult As New Result
        Dim sr As Result = Nothing
        ' LoginPermissionRef is read here, outside the Try, so passing Nothing throws to the
        ' caller instead of returning a Result.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("Attempting to assign the permission Id {0} to Login Role Id {1}.", LoginPermissionRef.PermissionId, _roleId))

        ' Make sure that the current Login is not in Demo Mode, we do not want you to be able to save data while in look but don't touch demo mode
        If CoreEngine.GetInstance().IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", "The current Login is for Demonstration only. a permission cannot be assigned to a Login Role.")
            ' The demo check runs before the permission check, so a demo login always gets
            ' this Generic failure, even with UpdateLoginRole.
            ActionResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return ActionResult
        End If

        ' Assign and revoke are both gated by UpdateLoginRole. There is no separate permission
        ' for each.
        If PermissionEngine.GetInstance().CheckPermission("UpdateLoginRole") Then
            Try
                ' Membership is matched by permission Name, not PermissionId. Assigning a
                ' permission the role already holds returns the same Success code 3 as a new
                ' assignment, so repeated calls are harmless and callers cannot tell the two
                ' apart.
                If Permissions.Contains(LoginPermissionRef.Name) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("The permission {0} has already been assigned to the Login Role Id {1}.", LoginPermissionRef.PermissionId, _roleId))
                    ' Details are pipe-separated key=value pairs, e.g.
                    ' "permissionname=EditDomains|loginrolename=Support".
                    ActionResult.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleSuccess", String.Format("permissionname={0}|loginrolename={1}", LoginPermissionRef.Name, _roleName))
                Else
                    sr = LoginRolePermissionEngine.GetInstance.Save(LoginPermissionRef.PermissionId, _roleId)
                    If sr.Status = ResponseStatus.Success Then
                        ' _permissions is set here only because the Permissions read in the
                        ' Contains check above created it. Using the field before any
                        ' Permissions read would fail on a role whose permissions were never
                        ' loaded.
                        _permissions.Add(LoginPermissionRef)
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("Successfully assigned permission {0} to the Login Role Id {1}.", LoginPermissionRef.PermissionId, _roleId))
                        ActionResult.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleSuccess", String.Format("permissionname={0}|loginrolename={1}", LoginPermissionRef.Name, _roleName))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("Failed to assign permission {0} to the Login Role Id {1}.", LoginPermissionRef.PermissionId, _roleId))
                        ActionResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleError", String.Format("permissionname={0}|loginrolename={1}", LoginPermissionRef.Name, _roleName))
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("The exception {0} occurred while attempting to assign a Permission to a Login Role.", ex.Message))
                ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' AdvancedErrors carries the stack trace. The exception message appears only
                ' in the log.
                ActionResult.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Permission to a Login Role: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("The Account Id: {0} has insufficient permissions to assign a permission to a Login Role.", SystemSetting.CurrentLogin.AccountId))
            ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return ActionResult
    End Function

    ''' <summary>
    ''' Used to revoke a permission from this Login Role.
    ''' </summary>
    ''' <param name="LoginPermissionRef">Permission.</param>
    Public Function RevokePermission(ByRef LoginPermissionRef As Permission) As Result

        Dim ActionResult As New Result
        Dim sr As Result = Nothing
        ' LoginPermissionRef must not be Nothing. It is read here, outside the Try.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("Attempting to revoke the permission Id {0} from Login Role Id {1}.", LoginPermissionRef.PermissionId, _roleId))

        ' Make sure that the current Login is not in Demo Mode, we do not want you to be able to save data while in look but don't touch demo mode
        If CoreEngine.GetInstance().IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", "The current Login is for Demonstration only. a permission cannot be revoked from a Login Role.")
            ' Same demo rule as AssignPermission: the login is rejected before any permission
            ' check.
            ActionResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return ActionResult
        End If

        If PermissionEngine.GetInstance().CheckPermission("UpdateLoginRole") Then
            Try
                ' Revoke the permission from the Login Role
                If Permissions.Contains(LoginPermissionRef.Name) Then
                    ' The Permissions read just above loads _permissions, which the Remove
                    ' call after a successful delete relies on.
                    sr = LoginRolePermissionEngine.GetInstance.Delete(LoginPermissionRef.PermissionId, _roleId)
                    If sr.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("Successfully revoked permission {0} from the Login Role Id {1}.", LoginPermissionRef.PermissionId, _roleId))
                        ActionResult.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleSuccess", String.Format("permissionname={0}|loginrolename={1}", LoginPermissionRef.Name, _roleName))
                        _permissions.Remove(LoginPermissionRef)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("Failed to revoke permission {0} from the Login Role Id {1}.", LoginPermissionRef.PermissionId, _roleId))
                        ' Revoke failures use code 6, which keeps them apart from assign
                        ' failures (code 5) under the same LoginRoleError key.
                        ActionResult.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleError", String.Format("permissionname={0}|loginrolename={1}", LoginPermissionRef.Name, _roleName))
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("The permission {0} was not assigned to the Login Role Id {1}.", LoginPermissionRef.PermissionId, _roleId))
                    ' A permission that was never assigned is reported with the same Success
                    ' code 4 as a real revoke, so revoking twice does not fail.
                    ActionResult.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleSuccess", String.Format("permissionname={0}|loginrolename={1}", LoginPermissionRef.Name, _roleName))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("The exception {0} occurred while attempting to revoke a Permission from a Login Role.", ex.Message))
                ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ActionResult.AdvancedErrors = String.Format("The following exception occurred while attempting to revoke a Permission from a Login Role: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("The Account Id: {0} has insufficient permissions to revoke a Permission from a Login Role.", SystemSetting.CurrentLogin.AccountId))
            ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return ActionResult
    End Function

    ''' <summary>
    ''' Used to save changes made to this Login Role.
    ''' </summary>
    Public Overrides Function Save() As Result

        ' The base Save result is reused as the response object, and every later branch
        ' overwrites its status.
        Dim ActionResult As Result = Nothing
        Dim sr As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Login Role Id {0}.", _roleId))

        ' Before we actually do anything, call the base object Save function to ensure that the IsDirty flag is not bad.
        ActionResult = MyBase.Save()

        ' Make sure we are good to go with the save, by first checking the value returned by the base object save
        If ActionResult.Status = ResponseStatus.Success Then

            ' Check to see if the user has the necessary permissions
            If PermissionEngine.GetInstance().CheckPermission("UpdateLoginRole") Then

                ' Check if we actually need to save this Login Role
                If IsDirty OrElse IsNew Then
                    Try
                        ' The timestamp is set before the engine save so the stored row
                        ' carries it. It stays changed even if the save fails.
                        LastModifiedDateUTC = Date.UtcNow
                        sr = LogInRoleEngine.GetInstance.Save(Me)
                        If sr.Status = ResponseStatus.Success Then
                            ' For a new role this replaces -1 with the id assigned by storage,
                            ' so Key changes after the first successful save.
                            _roleId = sr.GetInteger
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Login Role Id {0}.", _roleId))
                            ActionResult.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Login Role Id {0}.", _roleId))
                            ActionResult.SetResponse(ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleError")
                            ' The engine's own result is attached as a child so its failure
                            ' detail reaches the caller.
                            ActionResult.AppendChild(sr)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Login Role.", ex.Message))
                        ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ActionResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Login Role: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No change has been made for Login Role Id {0}. No update is needed", _roleId))
                    ' An unchanged, already stored role still reports the same success code 5
                    ' as a real save.
                    ActionResult.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleSuccess")
                End If

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Login Role.", SystemSetting.CurrentLogin.AccountId))
                ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

        Else
            ' Any failure from the base Save is replaced by a SecurityError response here.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Login Role.", SystemSetting.CurrentLogin.AccountId))
            ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return ActionResult
    End Function

    ''' <summary>
    ''' Used to delete the Login Role.
    ''' </summary>
    ''' <remarks>
    ''' Prior to deleting a Login Role, all permissions associated to the Login Role will be removed.
    ''' </remarks>
    Public Overrides Function Delete() As Result

        Dim RemovePermissions As Boolean = False
        ' The base Delete result is reused as the response object, like in Save.
        Dim ActionResult As Result = Nothing
        Dim sr As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Login Role Id {0}.", _roleId))

        ' Before we actually do anything, call the base object Delete function to ensure that the IsDeleted flag is ok.
        ActionResult = MyBase.Delete()

        ' Make sure we are good to go with the delete, by first checking the value returned by the base object delete.
        If ActionResult.Status = ResponseStatus.Success Then

            ' Check to see if the user has the necessary permissions
            If PermissionEngine.GetInstance().CheckPermission("DeleteLoginRole") Then
                Try

                    ' Make sure that this Login Role is not in use before removing it.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Checking if the Login Role Id: {0} is in use.", _roleId))
                    ' Any member blocks the delete. Only this first Count read can trigger the
                    ' load; the later reads use the cached collection.
                    If Members.Count > 0 Then
                        ' For example, with 3 members the response detail is "logincount=3".
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("{0} Logins are a member of this Login Role. Delete is not permitted.", Members.Count))
                        ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleError", String.Format("logincount={0}", Members.Count))
                    Else

                        ' The first step in the removal of an Login Role is to remove all permissions.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Preparing to delete all permissions assigned to the Login Role Id {0}.", _roleId))
                        ' Permission links are removed before the role itself. If the role
                        ' delete below then fails, those links stay removed and the role
                        ' remains without permissions.
                        sr = LoginRolePermissionEngine.GetInstance.DeleteAll(_roleId)
                        If sr.Status = ResponseStatus.Success Then

                            ' Now that all the permissions have been removed, simply call the DAL to handle this request.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Preparing to delete the Login Role Id: {0}.", _roleId))
                            sr = LogInRoleEngine.GetInstance.Delete(Me)
                            If sr.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Login Role Id: {0}.", _roleId))
                                ActionResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleSuccess", String.Format("loginrolename={0}", _roleName))
                                ' IsDeleted is set only after storage confirms the delete.
                                Me.IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Login Role Id: {0}.", _roleId))
                                ActionResult.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleError", String.Format("loginrolename={0}", _roleName))
                                ActionResult.AppendChild(sr)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete the permissions assigned to the Login Role Id: {0}.", _roleId))
                            ActionResult.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleError", String.Format("loginrolename={0}", _roleName))
                            ActionResult.AppendChild(sr)
                        End If
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete a Login Role.", ex.Message))
                    ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ActionResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Login Role: {0}", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Login Role.", SystemSetting.CurrentLogin.AccountId))
                ActionResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        ' When the base Delete fails, its result is returned unchanged, without a permission
        ' check.
        Return ActionResult
    End Function

#End Region

End Class

''' <summary>
''' A collection of LoginRole objects.
''' </summary>
''' <remarks>
''' 
''' # Features::
'''   + Automatically adds objects to the collection that are not present.
'''   
''' # Assumptions::
''' 	+ No Assumptions
''' 
''' # Effects::
'''   None
''' </remarks>
Public NotInheritable Class LogInRoleCollection
    Inherits HelmObjectList(Of LoginRole)

    Private Const ClassName As String = "LogInRoleCollection"

#Region "Object Construction"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Retrieves an LoginRole object based on the provided index value.
    ''' </summary>
    ''' <param name="Index">Index value you want to select.</param>
    ''' <value>LoginRole</value>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As LoginRole
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Retrieves an LoginRole object based on the provided Login Role Id.
    ''' </summary>
    ''' <value>LoginRole</value>
    Public Overloads Function Entry(ByVal LoginRoleId As Integer) As LoginRole

        Dim FoundRole As LoginRole = Nothing
        Dim ActionResult As Result = Nothing

        Try
            ' Check to see if the LoginRole is already in the collection
            If Not Me.Contains(LoginRoleId, FoundRole) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Login Role Id {0} is not in the collection. Attempting to retrieve the Login Role from the database.", LoginRoleId))
                ' A role missing from the collection is fetched from storage and cached, so
                ' later calls for the same id skip the database.
                ActionResult = LogInRoleEngine.GetInstance.GetLogInRole(LoginRoleId, FoundRole)
                ' A role is cached only when the fetch succeeds and returns an object. If the
                ' status fails but FoundRole was set, it is returned without being added.
                If ActionResult.Status = ResponseStatus.Success AndAlso Not FoundRole Is Nothing Then
                    ' Add the Login Role to the collection.
                    Me.Add(FoundRole)
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so callers receive Nothing or whatever the
            ' fetch assigned before it threw.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Login Role Id {1} from the collection.", ex.Message, LoginRoleId))
        End Try

        ' Callers must check for Nothing, which is returned for an id that could not be found
        ' or loaded.
        Return FoundRole
    End Function
#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Checks to see if the provided Login Role ID exists in the collection.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Friend Overloads Function Contains(ByVal RoleId As Integer, ByRef LoginRoleRef As LoginRole) As Boolean
        ' Lookups go through the string key, which must match the LoginRole.Key format. For
        ' example, role 42 is found under "42".
        Return MyBase.Contains(RoleId.ToString(), LoginRoleRef)
    End Function

#End Region

End Class
