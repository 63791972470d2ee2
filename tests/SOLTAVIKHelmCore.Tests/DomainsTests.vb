Imports System.Xml
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.GeoRecords
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' A domain's DNS zone check and the geographic data file, both read without Helm's database.
''' </summary>
Public Class DomainsTests

    ''' <summary>A DNS service of the domain whose own record templates are already loaded.</summary>
    Private Shared Function NewDnsService(ByVal ServiceId As Integer, ParamArray RecordNames() As String) As Service
        ' The service gets the DNS provider type and the domain online-service type, and its
        ' service type, properties, DNS templates and extensions are set straight into its fields,
        ' so the engine finds them already loaded and has nothing to read from a database.
        Dim service As Service = DirectCast(Create("Service", ServiceId, 1, "dns" & ServiceId, "DNS " & ServiceId, Guid.NewGuid(), CInt(ProviderTypeEnum.DNS), CInt(OnlineServiceType.Types.DOMAIN), "1.0", True, "Provider", False, Date.UtcNow, Date.UtcNow), Service)
        Field("ServiceBase", "_serviceType").SetValue(service, New ProviderType(CInt(OnlineServiceType.Types.DOMAIN), CInt(ProviderTypeEnum.DNS), False, "DNS", Date.UtcNow, Date.UtcNow))
        Field("ServiceBase", "_properties").SetValue(service, Create("ServicePropertyCollection"))
        ' One A template is made for each given name, numbered from 1 by the collection's count
        ' before the add. All of them point at the same documentation address, and with no names
        ' the empty collection is still set.
        Dim templates As New ServiceDnsTemplateCollection
        For Each name As String In RecordNames
            templates.Add(DirectCast(Create("ServiceDnsTemplate", templates.Count + 1, ServiceId, False, name, "192.0.2.10", 0, DnsTemplateTypeEnum.A, Date.UtcNow, Date.UtcNow), ServiceDnsTemplate))
        Next
        Field("Service", "_dnsTemplates").SetValue(service, templates)
        Field("Service", "_extensions").SetValue(service, Create("ServiceExtensionCollection"))
        Return service
    End Function

    ''' <summary>
    ''' The service has templates for www and ftp, but the zone holds an A record only for www, so
    ''' ftp is the one record reported missing.
    ''' </summary>
    <Fact>
    Public Sub DnsZoneCheckReportsOnlyTheServiceRecordsTheZoneLacks()
        Dim services As New ServiceCollection
        services.Add(NewDnsService(5, "www", "ftp"))
        Dim zone As New XmlDocument
        ' The element names are built from the enum's own name, so they follow whatever text the A
        ' type prints as.
        zone.LoadXml(String.Format("<Zone><{0}Records><{0}Record name=""www"" /></{0}Records></Zone>", DnsTemplateTypeEnum.A.ToString()))

        ' CheckDnsZone is called through reflection with no target. The plan collection is empty
        ' and the fourth argument is Nothing, so only the service's templates are compared with
        ' the zone.
        Dim result As Result = DirectCast([Call](Nothing, "DomainEngine", "CheckDnsZone", False, NewDomain(7, "example.com"), services, New DnsTemplateCollection, Nothing, zone), Result)

        Assert.Equal(ResponseStatus.Failure, result.Status)
        Assert.Equal(CInt(ResultCodeEnum.DomainFailureMissingRecords), result.StatusCode)
        ' In Visual Basic "\n" is a backslash and an n, not a line break, so the expected text is
        ' the name followed by those two characters.
        Assert.Equal("ftp\n", result.GetString())
    End Sub

    ''' <summary>
    ''' This service has no templates, so only the plan's records can be missing: mail is in the
    ''' zone and shop is not.
    ''' </summary>
    <Fact>
    Public Sub DnsZoneCheckReportsOnlyThePlanRecordsTheZoneLacks()
        Dim services As New ServiceCollection
        services.Add(NewDnsService(5))
        Dim plan As New DnsTemplateCollection
        ' A plan template that carries its own record data, with no resource behind it.
        plan.Add(DirectCast(Create("DnsTemplate", 1, 2, -777745684, "mail", "192.0.2.20", 0, DnsTemplateTypeEnum.A, Date.UtcNow, Date.UtcNow), DnsTemplate))
        plan.Add(DirectCast(Create("DnsTemplate", 2, 2, -777745684, "shop", "192.0.2.30", 0, DnsTemplateTypeEnum.A, Date.UtcNow, Date.UtcNow), DnsTemplate))
        Dim zone As New XmlDocument
        zone.LoadXml(String.Format("<Zone><{0}Records><{0}Record name=""mail"" /></{0}Records></Zone>", DnsTemplateTypeEnum.A.ToString()))

        ' The call matches the one above except that the plan's templates are passed. A missing
        ' plan record is followed by a comma, not the separator used for service records.
        Dim result As Result = DirectCast([Call](Nothing, "DomainEngine", "CheckDnsZone", False, NewDomain(7, "example.com"), services, plan, Nothing, zone), Result)

        Assert.Equal(ResponseStatus.Failure, result.Status)
        Assert.Equal("shop,", result.GetString())
    End Sub

    ''' <summary>
    ''' The header row of quoted column names is not a valid range, so it is counted as one parse
    ''' error and the load goes on. Only the data row is kept.
    ''' </summary>
    <Fact>
    Public Sub GeoDataFileWithAHeaderRowCountsItAndKeepsTheRanges()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllLines(path, {
                """ip_from"",""ip_to"",""registry"",""cc"",""country""",
                """16777216"",""16777471"",""apnic"",""AU"",""Australia"""})

            Dim records As New GeoRecordsList(path)

            Assert.Equal(1UI, records.ParseErrorLines)
            Assert.Single(records)
            Assert.Equal("AU", records.FindByIP("1.0.0.1").CountryShort)
        Finally
            ' The delete sits in Finally, so the temporary file is removed even when an assertion
            ' fails.
            IO.File.Delete(path)
        End Try
    End Sub

End Class
