Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' The account permission check a customer's login goes through, with its account chain and roles held in memory.
''' </summary>
Public Class PackageTests

    ''' <summary>
    ''' In both cases the customer's role grants AddDomain. A normal login gets the permission and
    ''' an auto-signup login does not.
    ''' </summary>
    <Theory>
    <InlineData(False, True)>
    <InlineData(True, False)>
    Public Sub AnAutoSignupLoginHoldsOnlyTheSignupPermissionsOfItsAccountRole(ByVal IsAutoSignup As Boolean, ByVal Expected As Boolean)
        Dim reseller As Account = NewAccount(NoParent, 10, False)
        Dim customer As Account = NewAccount(10, 11, False)
        ' The chain from customer to reseller is set straight into the field, so the check walks
        ' it in memory.
        Field("Account", "_parent").SetValue(customer, reseller)
        Dim permissions As Object = Create("PermissionCollection")
        DirectCast(permissions, Collections.IList).Add(Create("Permission", 1, "AddDomain", "Add Domain", "", 1, Date.UtcNow, Date.UtcNow))
        Dim role As Object = Create("AccountRole", 4, 10, "Customer", "", False, "", Date.UtcNow, Date.UtcNow)
        Field("AccountRole", "_accountRolePermissions").SetValue(role, permissions)
        Field("Account", "_accountRole").SetValue(customer, role)

        ' PermissionEngine is reached through its shared GetInstance, and its check is then called
        ' by reflection on that instance.
        Dim engine As Object = [Call](Nothing, "PermissionEngine", "GetInstance")

        Assert.Equal(Expected, CBool([Call](engine, "PermissionEngine", "CheckAccountPermission", customer, IsAutoSignup, "AddDomain")))
    End Sub

    ''' <summary>A limit of a package that is not shared: base 0, extended by 5, with the usage given; the marker means unset.</summary>
    Private Shared Function NewLimit(ByVal Usage As Long) As PackageLimit
        ' Base 0, extension 5 and the usage are passed by position. The package set below is not
        ' shared, and its owning account is 10.
        Dim limit As PackageLimit = DirectCast(Create("PackageLimit", "MaxDomains", "Domains", DataTypeEnum.Integer, 40, Guid.Empty, 0, 0, True, 0L, 5L, Usage, False, 0, -777745684L, Date.UtcNow, Date.UtcNow), PackageLimit)
        Field("PackageLimit", "_package").SetValue(limit, New Package(40, 10, 20, "Package", False, Date.UtcNow, Date.UtcNow))
        Return limit
    End Function

    <Fact>
    Public Sub APackageThatIsNotSharedCountsItsLimitExtension()
        Dim limit As PackageLimit = NewLimit(1L)

        ' With no sharing, the shared value is base 0 plus extension 5, which is 5. A usage of 1
        ' gives 1 / 5 × 100 = 20 percent.
        Assert.Equal(5L, limit.SharedValue)
        Assert.Equal(20D, limit.SharedUsagePercent)
    End Sub

    <Fact>
    Public Sub AnIncrementOfAnUnsetPackageUsageIsRefused()
        ' The usage is the unset marker, so an increment of 1 is refused before anything is saved,
        ' with code 4 in the PackageError category.
        Dim result As Result = DirectCast([Call](NewLimit(-777745684L), "PackageLimit", "SetUsage", 1L, LimitActionType.Increment, False), Result)

        Assert.Equal(ResponseStatus.Failure, result.Status)
        Assert.Equal(4, result.StatusCode)
        Assert.Equal("PackageError", result.TranslationCategory)
    End Sub

End Class
