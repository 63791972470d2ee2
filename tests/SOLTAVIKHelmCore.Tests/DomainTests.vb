Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' What HelmMigrationTool (026) asks of a Domain: its services by provider and a method run on one.
''' </summary>
Public Class DomainTests

    <Fact>
    Public Sub ExecuteEndsInTheLicenceRefusalBeforeAnyServiceIsSought()
        Dim domain As Domain = NewDomain(7, "example.com")

        Dim result As Result = domain.Execute2(New Guid(Iis7Guid), "GetSiteSettings")

        Assert.Equal(ResponseStatus.Failure, result.Status)
        Assert.Equal(CInt(ResultCodeEnum.DomainFailureLicence), result.StatusCode)
        Assert.Equal("DomainError", result.TranslationCategory)
        ' The services were never read from the database.
        Assert.Null(Field("OnlineService", "_services").GetValue(domain))
    End Sub

    <Fact>
    Public Sub ServicesAreFoundByProviderAsDomainServices()
        Dim domain As Domain = NewDomain(7, "example.com")
        Dim services As New OnlineServiceServiceList
        services.Add(NewService(7, 11, Iis7Guid))
        services.Add(NewService(7, 12, MsFtpGuid))
        Field("OnlineService", "_services").SetValue(domain, services)

        Dim found As DomainService = Nothing
        Assert.True(domain.Services.Contains(New Guid(Iis7Guid.ToLowerInvariant()), found))
        Assert.Equal(11, found.ServiceId)

        Dim missing As DomainService = Nothing
        Assert.False(domain.Services.Contains(New Guid(SmarterMailGuid), missing))
        Assert.Null(missing)

        Assert.Equal(12, domain.GetService(MsFtpGuid).ServiceId)
        Assert.Null(domain.GetService(SmarterMailGuid))

        ' A service added to the online service later is seen too.
        services.Add(NewService(7, 13, SmarterMailGuid))
        Assert.Equal(13, domain.GetService(SmarterMailGuid).ServiceId)
    End Sub

End Class
