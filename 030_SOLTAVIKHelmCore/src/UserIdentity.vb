' Carries the signed-in login as an IIdentity with a custom authentication type. The current
' account starts as the login's parent account and can be swapped later.
' UserPrincipal.HasPermission compares that current account against the login's own account.
Imports System
Imports System.Security.Principal

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security

Public NotInheritable Class UserIdentity
    Implements IIdentity

    Private Const ClassName As String = "UserIdentity"
    Private Const AUTHENTICATION_TYPE As String = "Custom"

    ''' <summary>
    ''' Nothing in this class changes it, so every instance reports itself as authenticated.
    ''' </summary>
    Private _isAuthenticated As Boolean = True
    Private _login As Login = Nothing
    Private _currentAccount As Account = Nothing

    ''' <summary>
    ''' LoginRef must not be Nothing, because its ParentAccount is read immediately.
    ''' </summary>
    Public Sub New(ByRef LoginRef As Login)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _login = LoginRef
        _currentAccount = LoginRef.ParentAccount
    End Sub

    Public ReadOnly Property CurrentLogin() As Login
        Get
            Return _login
        End Get
    End Property

    Public Property CurrentAccount() As Account
        Get
            Return _currentAccount
        End Get
        Set(ByVal value As Account)
            _currentAccount = value
        End Set
    End Property

#Region "IIdentity Implementation"
    Public ReadOnly Property AuthenticationType() As String Implements System.Security.Principal.IIdentity.AuthenticationType
        Get
            Return AUTHENTICATION_TYPE
        End Get
    End Property

    Public ReadOnly Property IsAuthenticated() As Boolean Implements System.Security.Principal.IIdentity.IsAuthenticated
        Get
            Return _isAuthenticated
        End Get
    End Property

    ''' <summary>
    ''' The identity name is the login's name, read on each call rather than stored.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements System.Security.Principal.IIdentity.Name
        Get
            Return _login.Name
        End Get
    End Property
#End Region

End Class
