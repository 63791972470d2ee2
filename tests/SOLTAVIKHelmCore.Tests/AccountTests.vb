Imports System.Security.Principal
Imports System.Threading
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' An Account and its pending sign-ups, with the Login that acts on them, held in memory.
''' </summary>
Public Class AccountTests

    ''' <summary>The parent id the core takes for a top account: no parent is looked up.</summary>
    Private Const NoParent As Integer = -777745684

    Private Shared Function NewAccount(ByVal ParentAccountId As Integer, ByVal AccountId As Integer, ByVal IsSignUp As Boolean) As Account
        Return DirectCast(Create("Account", ParentAccountId, AccountId, "acc" & AccountId, AccountStatusEnum.Active, 1, "acc" & AccountId & "@example.com", "", "", "", "", "", "", "GB", "", IsSignUp, Date.UtcNow, Date.UtcNow), Account)
    End Function

    ''' <summary>A Login of the Account, not an administrator, whose role holds no permission.</summary>
    Private Shared Function NewLogin(ByVal AccountRef As Account, ByVal IsDemo As Boolean) As Login
        Dim loginRef As Login = DirectCast(Create("Login", 5, "user", AccountRef.AccountId, "", "First", "Last", "user@example.com", LoginStatusEnum.Active, "en-GB", 3, False, IsDemo, Date.UtcNow, Date.UtcNow, 0L), Login)
        Field("Login", "_account").SetValue(loginRef, AccountRef)
        Dim properties As Object = Create("LoginPropertyCollection")
        DirectCast(properties, Collections.IList).Add(Create("LoginProperty", "IsAutoSignup", SOLTAVIK.Base.Enumerators.DataTypeEnum.stringType, Boolean.FalseString, 5, Date.UtcNow, Date.UtcNow))
        Field("Login", "_loginProperties").SetValue(loginRef, properties)
        Dim role As Object = Create("LoginRole", 3, "Role", "", AccountRef.AccountId, Date.UtcNow, Date.UtcNow)
        Field("LoginRole", "_permissions").SetValue(role, Create("PermissionCollection"))
        Field("Login", "_loginRole").SetValue(loginRef, role)
        Return loginRef
    End Function

    <Theory>
    <InlineData(True, 5, "Generic")>
    <InlineData(False, 1, "SecurityError")>
    Public Sub ApproveChildRefusesADemoLoginOrOneWithoutPermission(ByVal IsDemo As Boolean, ByVal Code As Integer, ByVal Category As String)
        Dim reseller As Account = NewAccount(NoParent, 10, False)
        Dim signup As Account = NewAccount(10, 11, True)
        Dim signups As New AccountCollection
        signups.Add(signup)
        Field("AutoSignup", "_signups").SetValue(reseller.AccountSignup, signups)

        Dim before As IPrincipal = Thread.CurrentPrincipal
        Thread.CurrentPrincipal = New UserPrincipal(New UserIdentity(NewLogin(reseller, IsDemo)))
        Try
            Dim result As Result = reseller.ApproveChild(signup)

            Assert.Equal(ResponseStatus.Failure, result.Status)
            Assert.Equal(Code, result.StatusCode)
            Assert.Equal(Category, result.TranslationCategory)
            Assert.True(signup.IsSignUp)
        Finally
            Thread.CurrentPrincipal = before
        End Try
    End Sub

End Class
