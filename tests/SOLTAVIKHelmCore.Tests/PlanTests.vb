Imports Microsoft.Win32
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.Enumerators
Imports Xunit

''' <summary>
''' A Plan held in memory with its account and limits. With no Helm settings in the registry (Mono's, in a
''' folder of this run) the billing lookup fails at once, and billing counts as off.
''' </summary>
<Collection("Helm registry")>
Public Class PlanTests

    ''' <summary>The marker a stored end date carries when the plan has none.</summary>
    Private Const NoEndDate As Long = -777745684L

    Shared Sub New()
        UseOwnRegistry()
    End Sub

    Public Sub New()
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
    End Sub

    <Fact>
    Public Sub APlanWithoutEndDateIsNotReportedAsExpired()
        Dim plan As New Plan(20, 10, 30, "Open", True, -1, Date.UtcNow.AddDays(-1).Ticks, NoEndDate, False, True, Date.UtcNow, Date.UtcNow)
        Field("Plan", "_account").SetValue(plan, Create("Account", -777745684, 10, "acc10", AccountStatusEnum.Active, 1, "acc10@example.com", "", "", "", "", "", "", "GB", "", False, Date.UtcNow, Date.UtcNow))
        Dim limits As New PlanLimitCollection
        limits.Add(DirectCast(Create("PlanLimit", "MaxDomains", "Domains", DataTypeEnum.Integer, 20, Guid.Empty, 0, 0, True, 5L, 0L, False, Date.UtcNow, Date.UtcNow), PlanLimit))
        Field("Plan", "_limits").SetValue(plan, limits)

        ' Available, with a limit set, started and open to all roles: only the general message.
        Assert.Equal("Generic:38", plan.Availability)
    End Sub

    <Fact>
    Public Sub ALimitWhoseProviderRowCannotBeWrittenIsNotReportedAsSaved()
        ' A limit of a provider is written by the base save first, which fails with no Helm database.
        Dim limit As PlanLimit = DirectCast(Create("PlanLimit", "MaxDomains", "Domains", DataTypeEnum.Integer, 20, New Guid(Iis7Guid), 1, 0, True, 5L, 0L, False, Date.UtcNow, Date.UtcNow), PlanLimit)
        limit.IsDirty = True

        Assert.Equal(SOLTAVIK.Helm.Response.ResponseStatus.Failure, limit.Save().Status)
    End Sub

    ''' <summary>A decrement of a zero usage changes nothing; an increment of an unset usage (the marker) is refused.</summary>
    <Theory>
    <InlineData(LimitActionType.Decrement, 0L, SOLTAVIK.Helm.Response.ResponseStatus.Success, 0, "")>
    <InlineData(LimitActionType.Increment, -777745684L, SOLTAVIK.Helm.Response.ResponseStatus.Error, 3, "PlanError")>
    Public Sub AUsageChangeThatSavesNothingKeepsItsOwnResult(ByVal Operation As LimitActionType, ByVal Usage As Long, ByVal Status As SOLTAVIK.Helm.Response.ResponseStatus, ByVal Code As Integer, ByVal Category As String)
        Dim limit As PlanLimit = DirectCast(Create("PlanLimit", "MaxDomains", "Domains", DataTypeEnum.Integer, 20, Guid.Empty, 0, 0, True, 5L, Usage, False, Date.UtcNow, Date.UtcNow), PlanLimit)
        Dim plan As New Plan(20, 10, 30, "Open", True, -1, Date.UtcNow.AddDays(-1).Ticks, NoEndDate, False, True, Date.UtcNow, Date.UtcNow)
        Field("Plan", "_planTemplate").SetValue(plan, Create("PlanTemplate", 30, 10, 40, "Template", False, False, False, Date.UtcNow, Date.UtcNow))
        Field("PlanLimit", "_plan").SetValue(limit, plan)

        Dim result As SOLTAVIK.Helm.Response.Result = DirectCast([Call](limit, "PlanLimit", "SetUsage", 1L, Operation, False), SOLTAVIK.Helm.Response.Result)

        Assert.Equal(Status, result.Status)
        Assert.Equal(Code, result.StatusCode)
        Assert.Equal(Category, result.TranslationCategory)
    End Sub

    <Fact>
    Public Sub AResetPassesTheChangeToThePackageOfTheTemplate()
        Dim limit As PlanLimit = DirectCast(Create("PlanLimit", "MaxDomains", "Domains", DataTypeEnum.Integer, 20, Guid.Empty, 0, 0, True, 9L, 3L, False, Date.UtcNow, Date.UtcNow), PlanLimit)
        Dim system As Object = Create("OnlineServiceType", 0, "System", "", Date.UtcNow, Date.UtcNow)
        Field("Limit", "_onlineServiceType").SetValue(limit, system)
        Dim plan As New Plan(20, 10, 30, "Open", True, -1, Date.UtcNow.AddDays(-1).Ticks, NoEndDate, False, True, Date.UtcNow, Date.UtcNow)
        Dim template As Object = Create("PlanTemplate", 30, 10, 40, "Template", False, False, False, Date.UtcNow, Date.UtcNow)
        Field("Plan", "_planTemplate").SetValue(plan, template)
        Dim planLimits As New PlanLimitCollection
        planLimits.Add(limit)
        Field("Plan", "_limits").SetValue(plan, planLimits)
        Field("PlanLimit", "_plan").SetValue(limit, plan)
        ' The template's package holds the same limit, with the usage of all its plans.
        Dim package As New Package(40, 10, 20, "Package", False, Date.UtcNow, Date.UtcNow)
        Field("Package", "_plan").SetValue(package, plan)
        Field("PlanTemplate", "_parentPackage").SetValue(template, package)
        Dim packageLimit As PackageLimit = DirectCast(Create("PackageLimit", "MaxDomains", "Domains", DataTypeEnum.Integer, 40, Guid.Empty, 0, 0, True, 9L, 0L, 10L, False, 0, -777745684L, Date.UtcNow, Date.UtcNow), PackageLimit)
        Field("Limit", "_onlineServiceType").SetValue(packageLimit, system)
        Field("PackageLimit", "_package").SetValue(packageLimit, package)
        Dim packageLimits As Object = Create("PackageLimitCollection")
        DirectCast(packageLimits, Collections.IList).Add(packageLimit)
        Field("Package", "_limits").SetValue(package, packageLimits)

        [Call](limit, "PlanLimit", "SetUsage", 5L, LimitActionType.Reset, True)

        ' The plan's usage went from 3 to 5, so the package's goes from 10 to 12.
        Assert.Equal(5L, limit.Usage)
        Assert.Equal(12L, packageLimit.Usage)
    End Sub

End Class
