Imports Microsoft.Win32
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' A Server and its extensions as the core keeps them: the control server's configuration file (in a
''' folder of this run, named by Mono's registry), with no database and no broker to reach the server.
''' </summary>
<Collection("Helm registry")>
Public Class ServerTests
    Implements IDisposable

    Private Const ServerIp As String = "127.0.0.2"
    Private Const StoredTicks As Long = 638000000000000000

    Private ReadOnly _folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "helmserver-" & Guid.NewGuid().ToString("N"))

    Shared Sub New()
        UseOwnRegistry()
    End Sub

    Public Sub New()
        IO.Directory.CreateDirectory(_folder)
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        Registry.LocalMachine.CreateSubKey(Settings).SetValue("SitePath", _folder)
        Field("Data.HelmData", "_connectionString").SetValue(Nothing, String.Empty)
        ForgetConfigFile()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ForgetConfigFile()
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        IO.Directory.Delete(_folder, True)
    End Sub

    ''' <summary>Drops what the core holds of the configuration file, so that it reads this run's.</summary>
    Private Shared Sub ForgetConfigFile()
        Field("CoreEngine", "_controlServerDocumentLocation").SetValue(Nothing, Nothing)
        Field("CoreEngine", "_controlServerConfigDocument").SetValue(Nothing, Nothing)
        Field("CoreEngine", "_controlServerDocumentLastModified").SetValue(Nothing, 0L)
    End Sub

    ''' <summary>The configuration file with one server entry, as the core writes it.</summary>
    Private Sub WriteConfigFile(ByVal IsSynchronising As Boolean)
        IO.File.WriteAllText(CoreEngine.ControlServerDocumentLocation, String.Format("<?xml version=""1.0"" encoding=""utf-8"" standalone=""yes""?><control_panel_configuration IsSynchronising=""False""><servers><server IpAddress=""{0}"" NetBiosName=""WEB1"" IsRefreshRequired=""False"" IsForcedRefresh=""False"" IsSynchronising=""{1}"" LastSynchronisedDate=""{2}"" /></servers></control_panel_configuration>", ServerIp, IsSynchronising, StoredTicks))
    End Sub

    ''' <summary>A Server as the engine reads it from the database.</summary>
    Private Shared Function NewServer() As Server
        Return DirectCast(Create("Server", 3, "Web 1", "WEB1", ServerIp, "8086", "secret", StoredTicks, "4.0", Date.UtcNow, Date.UtcNow), Server)
    End Function

    <Fact>
    Public Sub ExecuteOnAnExtensionFailsWhenTheExtensionsCannotBeRead()
        ' With no database configured, reading the server's extensions throws.
        Dim result As Result = NewServer().Execute(New Guid(Iis7Guid), "GetSiteSettings")

        Assert.Equal(ResponseStatus.Failure, result.Status)
        Assert.Equal("Generic", result.TranslationCategory)
    End Sub

    <Fact>
    Public Sub AnAddressOfMoreThanFourBlocksIsNotAValidServerAddress()
        Assert.True(InternetProtocolAddress.IsValid(ServerIp))
        Assert.False(InternetProtocolAddress.IsValid(ServerIp & ".5"))
    End Sub

    <Fact>
    Public Sub AnUnreadableServerClockIsNotWrittenAsTheLastSynchronisation()
        WriteConfigFile(False)
        Dim server As Server = NewServer()

        ' The broker can't reach the server here, so its clock can't be read.
        Dim result As Result = DirectCast([Call](server, "Server", "UpdateConfigSettings"), Result)

        Assert.Equal(ResponseStatus.Failure, result.Status)
        Dim entry As Xml.XmlNode = DirectCast([Call](CoreEngine.GetInstance(), "CoreEngine", "GetServerFromConfigFile", ServerIp), Xml.XmlNode)
        Assert.Equal(StoredTicks.ToString(), entry.Attributes("LastSynchronisedDate").Value)
        Assert.Equal(StoredTicks, CLng(Field("Server", "_lastSynchronisedDateUTC").GetValue(server)))
    End Sub

    <Fact>
    Public Sub AnExtensionUpdateWithoutARemoteCopyWaitsForTheServerRefresh()
        WriteConfigFile(True)
        Dim server As Server = NewServer()
        Dim stored As ServerExtension = DirectCast(Create("ServerExtension", New Guid(Iis7Guid), "1.0", 3, "Iis7", "IIS 7", Date.UtcNow, Date.UtcNow), ServerExtension)

        Dim result As Result = DirectCast([Call](Nothing, "ServerExtensionEngine", "UpdateServerExtension", stored, Nothing, server, False, False, False), Result)

        Assert.Equal(ResponseStatus.Success, result.Status)
        Assert.Equal(5, result.StatusCode)
        Assert.Equal("serverextensionname=Iis7", result.TranslationVariables)
    End Sub

End Class
