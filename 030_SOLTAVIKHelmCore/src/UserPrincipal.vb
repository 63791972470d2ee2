' Wraps a UserIdentity as an IPrincipal and answers role and permission questions for its login.
' Both checks log their progress and turn any exception into False, so an unreadable role or
' account denies rather than throws.
Imports System
Imports System.Globalization
Imports System.Security.Principal

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

' Principal object added for ASP.NET security model
Public NotInheritable Class UserPrincipal
    Implements System.Security.Principal.IPrincipal

    Private Const ClassName As String = "UserPrincipal"

    Private _userIdentity As UserIdentity = Nothing

    Public Sub New(ByVal UserIdentityObj As UserIdentity)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _userIdentity = UserIdentityObj
    End Sub

#Region "IPrincipal Implementation"
    Public ReadOnly Property Identity() As System.Security.Principal.IIdentity Implements System.Security.Principal.IPrincipal.Identity
        Get
            Return _userIdentity
        End Get
    End Property

    ''' <summary>
    ''' Compares the login's single role name with RoleName, ignoring case under the invariant
    ''' culture. If the role cannot be read, the exception is caught and False is returned.
    ''' </summary>
    Public Function IsInRole(ByVal RoleName As String) As Boolean Implements System.Security.Principal.IPrincipal.IsInRole
        Dim Status As Boolean = False
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "IsInRole", String.Format("Checking if the current Login is a member of the Role {0}.", RoleName))

        Try
            If String.Compare(_userIdentity.CurrentLogin.Role.Name, RoleName, True, CultureInfo.InvariantCulture) = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "IsInRole", "The Login is a member of the specified Role.")
                Status = True
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "IsInRole", "The Login is not a member of the specified Role.")
            End If
        Catch CheckRoleEx As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "IsInRole", String.Format("The exception {0} occurred while attempting to check if the Login is in the specified Role.", CheckRoleEx.Message))
            Status = False
        End Try

        Return Status
    End Function
#End Region

    ''' <summary>
    ''' Two gates apply in order. First, the current account must be the login's own account or one
    ''' of its customers, or the answer is False. Then the account-level check in PermissionEngine
    ''' decides. For a login that is neither an administrator nor auto-signup, the role's permission
    ''' list must also contain the name. So a non-admin whose account grants a permission their role
    ''' lacks gets False.
    ''' </summary>
    Public Function HasPermission(ByVal PermissionName As String) As Boolean
        Dim Status As Boolean = False
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "HasPermission", String.Format("Checking if the current Login has the permisssion {0}.", PermissionName))

        Try
            If _userIdentity.CurrentLogin.ParentAccount.AccountId = _userIdentity.CurrentAccount.AccountId OrElse _userIdentity.CurrentLogin.ParentAccount.Customers(True).Contains(_userIdentity.CurrentAccount.AccountId) Then
                Status = PermissionEngine.GetInstance.CheckAccountPermission(_userIdentity.CurrentLogin.ParentAccount, Boolean.Parse(_userIdentity.CurrentLogin.GetProperty("IsAutoSignup", Boolean.FalseString).Value), PermissionName)
                ' The role check runs only when IsAutoSignup is stored exactly as "False".
                ' Boolean.Parse above also accepts other casings, and text it cannot parse throws
                ' and ends in False.
                If Status AndAlso Not _userIdentity.CurrentLogin.IsAdministrator AndAlso String.Compare(_userIdentity.CurrentLogin.GetProperty("IsAutoSignup", Boolean.FalseString).Value, Boolean.FalseString) = 0 Then
                    Status = _userIdentity.CurrentLogin.Role.Permissions.Contains(PermissionName)
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "HasPermission", "The specified Account does not have permission.")
                Status = False
            End If
        Catch PermissionEx As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "HasPermission", String.Format("The exception {0} occurred while attempting to check the Login permission.", PermissionEx.Message))
            Status = False
        End Try

        Return Status
    End Function
End Class
