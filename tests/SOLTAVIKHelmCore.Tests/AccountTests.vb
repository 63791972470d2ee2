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

    ''' <summary>
    ''' Each case uses a login that is no administrator and whose role holds an empty permission
    ''' collection. Only IsDemo differs: the demo case expects Generic 5 and the other SecurityError
    ''' 1.
    ''' </summary>
    <Theory>
    <InlineData(True, 5, "Generic")>
    <InlineData(False, 1, "SecurityError")>
    Public Sub ApproveChildRefusesADemoLoginOrOneWithoutPermission(ByVal IsDemo As Boolean, ByVal Code As Integer, ByVal Category As String)
        Dim reseller As Account = NewAccount(NoParent, 10, False)
        Dim signup As Account = NewAccount(10, 11, True)
        Dim signups As New AccountCollection
        signups.Add(signup)
        ' Puts the pending sign-ups straight into the private field of the reseller's
        ' AccountSignup, so they are held in memory without the database.
        Field("AutoSignup", "_signups").SetValue(reseller.AccountSignup, signups)

        ' The login reaches the core as the thread's principal. The previous principal is kept and
        ' restored in Finally, so later tests on this thread see it unchanged.
        Dim before As IPrincipal = Thread.CurrentPrincipal
        Thread.CurrentPrincipal = New UserPrincipal(New UserIdentity(NewLogin(reseller, False, IsDemo)))
        Try
            Dim result As Result = reseller.ApproveChild(signup)

            Assert.Equal(ResponseStatus.Failure, result.Status)
            Assert.Equal(Code, result.StatusCode)
            Assert.Equal(Category, result.TranslationCategory)
            ' A refused approval leaves the child still a sign-up.
            Assert.True(signup.IsSignUp)
        Finally
            Thread.CurrentPrincipal = before
        End Try
    End Sub

    <Fact>
    Public Sub ADemoLoginsSendPropertyIsNotSaved()
        Dim account As Account = NewAccount(NoParent, 10, False)
        Dim sendProperty As SendProperty = DirectCast(Create("SendProperty", "Server", Guid.NewGuid(), 10, "mail.example.com", Date.UtcNow, Date.UtcNow), SendProperty)
        ' Marked as changed, as an edited object stands before Save.
        sendProperty.IsDirty = True

        Dim before As IPrincipal = Thread.CurrentPrincipal
        ' An administrator holds UpdateMessage; a demo login is refused by the base save.
        Thread.CurrentPrincipal = New UserPrincipal(New UserIdentity(NewLogin(account, True, True)))
        Try
            Dim result As Result = sendProperty.Save()

            Assert.Equal(ResponseStatus.Failure, result.Status)
            ' Same code and category as the demo case of the theory above, though this login is an
            ' administrator.
            Assert.Equal(5, result.StatusCode)
            Assert.Equal("Generic", result.TranslationCategory)
        Finally
            Thread.CurrentPrincipal = before
        End Try
    End Sub

End Class
