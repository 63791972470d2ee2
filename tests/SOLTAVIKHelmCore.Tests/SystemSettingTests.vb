Imports Microsoft.Win32
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' The files the core reads from Helm's installation folder (Mono's registry, in a folder of this run,
''' names it): the control server's settings and the tag texts; and the default name server of a service.
''' </summary>
<Collection("Helm registry")>
Public Class SystemSettingTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own installation folder, named with a new GUID, so runs do not
    ''' read one another's files.
    ''' </summary>
    Private ReadOnly _folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "helmsystemsetting-" & Guid.NewGuid().ToString("N"))

    Shared Sub New()
        UseOwnRegistry()
    End Sub

    ''' <summary>
    ''' InstallationPath points the core at this test's folder, so server.config.xml and TagText.xml
    ''' are read from there.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(_folder)
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        Registry.LocalMachine.CreateSubKey(Settings).SetValue("InstallationPath", _folder)
    End Sub

    ''' <summary>
    ''' The settings key and the folder, with everything under it, are removed after each test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        IO.Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub ConfigurationIsReadWhileAnotherReaderHasTheFileOpen()
        ' The version comes from the core's file in the installation's bin folder.
        IO.Directory.CreateDirectory(_folder & "\bin")
        ' The core's own assembly is copied into the installation's bin folder because the
        ' configuration reads its version from that file.
        IO.File.Copy(GetType(SystemSetting).Assembly.Location, _folder & "\bin\SOLTAVIK.Helm.Core.dll")
        Dim path As String = _folder & "\server.config.xml"
        ' The root holds both IpAddress and ExternalIpAddress, and the single client entry carries
        ' the password the test expects back.
        IO.File.WriteAllText(path, "<machine_configuration Port=""8080"" IpAddress=""10.0.0.5"" ExternalIpAddress=""203.0.113.5""><clients><client IpAddress=""10.0.0.5"" Password=""local"" /></clients></machine_configuration>")

        ' A stream already holds the file open with FileShare.Read. The configuration can only be
        ' read if the core asks for read access alone and lets other readers share the file.
        Using otherReader As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Dim config As Configuration.ConfigurationSettings = SystemSetting.Configuration
            Assert.Equal("10.0.0.5", config.InternalIpAddress)
            Assert.Equal("local", config.LocalAccessPassword)
        End Using
    End Sub

    <Fact>
    Public Sub AnObjectWithoutTextsHasNoTags()
        ' Domain's object element has no text children, and Account's has one text with tag Name.
        IO.File.WriteAllText(_folder & "\TagText.xml", "<objects><object name=""Domain"" /><object name=""Account""><text tag=""Name"" friendlyname=""Account name"" description=""The account's name"" object="""" /></object></objects>")

        ' An object with no texts gives an empty list, not Nothing or an error.
        Assert.Equal(0, TagText.GetTags("Domain").Count)
        Dim accountTags As Collections.IList = TagText.GetTags("Account")
        ' The tag's name joins object and tag as [$Account.Name].
        Assert.Equal("[$Account.Name]", DirectCast(accountTags(0), TagText).Name)
    End Sub

    <Fact>
    Public Sub TheOnlyDefaultNameServerIsNotDeletedWhenItsFlagIsClearedUnsaved()
        ' Every record shares one creation time so that both copies of ns1 match in every field
        ' except the default flag.
        Dim created As Date = Date.UtcNow
        Dim service As Service = DirectCast(Create("Service", 42, 1, "dns", "DNS", Guid.NewGuid(), 3, 1, "1.0", True, "DNS", False, created, created), Service)
        Dim stored As NameServerCollection = DirectCast(Create("NameServerCollection"), NameServerCollection)
        stored.Add(DirectCast(Create("NameServer", "ns1.example.com", 42, "10.0.0.1", True, created, created), NameServer))
        stored.Add(DirectCast(Create("NameServer", "ns2.example.com", 42, "10.0.0.2", False, created, created), NameServer))
        ' The stored list has ns1 as its only default, set straight into the service's field so
        ' nothing is read from a database.
        Field("ServiceBase", "_nameServers").SetValue(service, stored)
        ' The same record as the stored default, its flag cleared here and not saved.
        Dim nameServer As NameServer = DirectCast(Create("NameServer", "ns1.example.com", 42, "10.0.0.1", False, created, created), NameServer)
        ' The parent is set so that the delete reads the stored name servers through this service.
        Field("NameServer", "_parent").SetValue(nameServer, service)

        Dim result As Result = nameServer.Delete()

        ' The stored ns1 is still the only default, whatever the unsaved copy's flag says, so the
        ' delete is refused with code 3 in NameServerError.
        Assert.Equal(ResponseStatus.Failure, result.Status)
        Assert.Equal(3, result.StatusCode)
        Assert.Equal("NameServerError", result.TranslationCategory)
    End Sub

End Class
