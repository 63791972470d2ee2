Imports System.Security.Principal
Imports System.Threading
Imports Microsoft.Win32
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' A domain's data restored from its backup file (under the backup folder that Mono's registry, in a folder
''' of this run, names) by an administrator login held in memory. The broker is never reached.
''' </summary>
<Collection("Helm registry")>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary folder named with a new GUID, so repeated runs do
    ''' not share backup files.
    ''' </summary>
    Private ReadOnly _folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "helmservice-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' The shared constructor runs once, before the first instance, so the registry is redirected
    ''' before any constructor touches LocalMachine.
    ''' </summary>
    Shared Sub New()
        UseOwnRegistry()
    End Sub

    ''' <summary>
    ''' Each test starts from an empty settings key that holds only BackUpPath, pointing at this
    ''' test's folder.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(_folder)
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        Registry.LocalMachine.CreateSubKey(Settings).SetValue("BackUpPath", _folder)
    End Sub

    ''' <summary>
    ''' The settings key and the folder, with everything under it, are removed after each test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        IO.Directory.Delete(_folder, True)
    End Sub

    ''' <summary>A Domain with no services, so it has no service extension either.</summary>
    Private Shared Function NewBareDomain() As OnlineService
        ' An empty service list in the field counts as services already loaded, so a lookup by
        ' provider finds nothing and needs no database.
        Dim domain As Domain = NewDomain(7, "example.com")
        Field("OnlineService", "_services").SetValue(domain, New OnlineServiceServiceList)
        Return domain
    End Function

    <Fact>
    Public Sub AMalformedBackupFileIsReleasedAfterTheFailedRestore()
        Dim backup As ServiceBackup = DirectCast(Create("ServiceBackup", 21, 20, 1, "backup", "Backup", New Guid(MsFtpGuid), 1, CInt(OnlineServiceType.Types.DOMAIN), "1.0", True, "Provider", False, Date.UtcNow, Date.UtcNow), ServiceBackup)
        ' The file goes under backup folder, domain name, provider GUID and date, the place the
        ' restore opens for example.com and 20240101.
        Dim folder As String = IO.Path.Combine(_folder, "example.com", MsFtpGuid, "20240101")
        IO.Directory.CreateDirectory(folder)
        Dim path As String = IO.Path.Combine(folder, "data.xml")
        ' The XML stops inside the opening tag, so reading it throws an XmlException.
        IO.File.WriteAllText(path, "<backup><site name=""example.com""")
        Dim domain As OnlineService = NewBareDomain()

        ' The administrator login is built in memory and replaces the current principal. Finally
        ' restores the earlier principal, so other tests keep theirs.
        Dim before As IPrincipal = Thread.CurrentPrincipal
        Thread.CurrentPrincipal = New UserPrincipal(New UserIdentity(NewLogin(NewAccount(NoParent, 10, False), True, False)))
        Try
            ' ThrowsAny also accepts subclasses of XmlException. The exclusive open below can only
            ' succeed if the restore closed the file after the throw.
            Assert.ThrowsAny(Of Xml.XmlException)(Function() backup.Restore(domain, Nothing, "20240101"))
        Finally
            Thread.CurrentPrincipal = before
        End Try

        ' The file can be had alone again.
        Using other As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingBackupFileIsReportedForADomainWithoutTheExtension()
        ' The extension's provider is not among the domain's services, and no backup file exists
        ' for it. The restore therefore returns an error, code 39 in DomainError, rather than
        ' throwing.
        Dim extension As ServiceExtension = DirectCast(Create("ServiceExtension", 31, 20, 1, "ext", "Extension", New Guid(SmarterMailGuid), 1, CInt(OnlineServiceType.Types.DOMAIN), "1.0", True, "Provider", False, Date.UtcNow, Date.UtcNow), ServiceExtension)
        Dim domain As OnlineService = NewBareDomain()

        Dim before As IPrincipal = Thread.CurrentPrincipal
        Thread.CurrentPrincipal = New UserPrincipal(New UserIdentity(NewLogin(NewAccount(NoParent, 10, False), True, False)))
        Try
            Dim result As Result = extension.Restore(domain, "20240101")

            Assert.Equal(ResponseStatus.Error, result.Status)
            Assert.Equal(39, result.StatusCode)
            Assert.Equal("DomainError", result.TranslationCategory)
        Finally
            Thread.CurrentPrincipal = before
        End Try
    End Sub

    <Fact>
    Public Sub TheServerOfAServiceOnTheSameServerIsMarkedLocal()
        ' The service's server, SERVER1, is set straight into its field, and this service is the
        ' only one in the collection passed to the engine.
        Dim service As Service = DirectCast(Create("Service", 11, 1, "dns", "DNS", New Guid(MsFtpGuid), 1, CInt(OnlineServiceType.Types.DOMAIN), "1.0", True, "Provider", False, Date.UtcNow, Date.UtcNow), Service)
        Field("ServiceBase", "_serviceType").SetValue(service, New ProviderType(CInt(OnlineServiceType.Types.DOMAIN), 1, False, "DNS", Date.UtcNow, Date.UtcNow))
        Field("ServiceBase", "_server").SetValue(service, Create("Server", 1, "Server", "SERVER1", "192.0.2.1", "8000", "", 0L, "4", Date.UtcNow, Date.UtcNow))
        Dim properties As Object = Create("ServicePropertyCollection")
        ' One Port property with value 53 gives the service an ordinary property next to the
        ' server's.
        DirectCast(properties, Collections.IList).Add(Create("ServiceProperty", "Port", 11, "Port", "Integer", True, Nothing, 0, 0, 1, "53", "", False, False, "", Date.UtcNow, Date.UtcNow))
        Field("ServiceBase", "_properties").SetValue(service, properties)
        Field("Service", "_extensions").SetValue(service, New ServiceExtensionCollection)
        Dim services As New ServiceCollection
        services.Add(service)

        Dim found As IEnumerable = DirectCast([Call](Nothing, "ServiceEngine", "GetPublicProperties", service, services), IEnumerable)

        ' Single fails if NetBiosName is missing or appears more than once. IsLocal must be set
        ' because the service asked about runs on that same server.
        Dim server As SOLTAVIK.Base.Provider.PublicProperty = found.Cast(Of SOLTAVIK.Base.Provider.PublicProperty)().Single(Function(p) p.Name = "NetBiosName")
        Assert.Equal("SERVER1", server.Value)
        Assert.True(server.IsLocal)
    End Sub

End Class
