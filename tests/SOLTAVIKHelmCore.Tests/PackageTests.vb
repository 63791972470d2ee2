Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.Enumerators
Imports Xunit

''' <summary>
''' The account permission check a customer's login goes through, with its account chain and roles held in memory.
''' </summary>
Public Class PackageTests

    <Theory>
    <InlineData(False, True)>
    <InlineData(True, False)>
    Public Sub AnAutoSignupLoginHoldsOnlyTheSignupPermissionsOfItsAccountRole(ByVal IsAutoSignup As Boolean, ByVal Expected As Boolean)
        Dim reseller As Account = NewAccount(NoParent, 10, False)
        Dim customer As Account = NewAccount(10, 11, False)
        Field("Account", "_parent").SetValue(customer, reseller)
        Dim permissions As Object = Create("PermissionCollection")
        DirectCast(permissions, Collections.IList).Add(Create("Permission", 1, "AddDomain", "Add Domain", "", 1, Date.UtcNow, Date.UtcNow))
        Dim role As Object = Create("AccountRole", 4, 10, "Customer", "", False, "", Date.UtcNow, Date.UtcNow)
        Field("AccountRole", "_accountRolePermissions").SetValue(role, permissions)
        Field("Account", "_accountRole").SetValue(customer, role)

        Dim engine As Object = [Call](Nothing, "PermissionEngine", "GetInstance")

        Assert.Equal(Expected, CBool([Call](engine, "PermissionEngine", "CheckAccountPermission", customer, IsAutoSignup, "AddDomain")))
    End Sub

End Class
