Imports Microsoft.Win32
Imports SOLTAVIK.Helm.Core
Imports Xunit

''' <summary>
''' The core's files read from Helm's installation folder (Mono's registry, in a folder of this run, names
''' it) and the action notification templates of an account, as the core holds them in memory.
''' </summary>
<Collection("Helm registry")>
Public Class CoreEngineTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own installation folder.
    ''' </summary>
    Private ReadOnly _folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "helmcoreengine-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Runs before any test of the class touches the registry, so MONO_REGISTRY_PATH is set first.
    ''' </summary>
    Shared Sub New()
        UseOwnRegistry()
    End Sub

    ''' <summary>
    ''' Each test starts from a settings key holding only InstallationPath, which points at this
    ''' test's folder.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(_folder)
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        Registry.LocalMachine.CreateSubKey(Settings).SetValue("InstallationPath", _folder)
    End Sub

    ''' <summary>
    ''' Removes the key, and the folder with every file a test wrote.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        IO.Directory.Delete(_folder, True)
    End Sub

    ''' <summary>A template as the engine reads it from the database.</summary>
    Private Shared Function NewTemplate(ByVal Id As Integer, ByVal Description As String, ByVal Action As String) As ActionNotificationTemplate
        ' Description and action name are passed separately, so a lookup can show which of the two
        ' it matches.
        Return DirectCast(Create("ActionNotificationTemplate", Id, 100 + Id, "Subject", "Message", True, True, 3, Description, Action, Date.UtcNow, Date.UtcNow), ActionNotificationTemplate)
    End Function

    <Fact>
    Public Sub ExistsFindsATemplateByItsDescription()
        Dim templates As New ActionNotificationTemplateCollection
        templates.Add(NewTemplate(1, "Invoice reminder", "InvoicePaid"))

        ' The lower-cased description is found, so matching ignores case; the action name is not
        ' matched.
        Assert.True(templates.Exists("invoice reminder"))
        Assert.False(templates.Exists("InvoicePaid"))
    End Sub

    <Fact>
    Public Sub ActionsAreReadWhileAnotherReaderHasTheFileOpen()
        Dim path As String = _folder & "\NotificationActions.xml"
        ' One object with one action, so GetActions should return one.
        IO.File.WriteAllText(path, "<objects><object name=""Invoice""><action name=""InvoicePaid"" friendlyname=""Invoice paid"" description=""An invoice is paid"" permitted_tags="""" notification=""1"" /></object></objects>")

        ' This stream shares the file for reading only, so GetActions must open it read-only to
        ' succeed.
        Using otherReader As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Assert.Equal(1, ActionNotificationTemplate.GetActions().Count)
        End Using
    End Sub

    <Fact>
    Public Sub AMalformedTaskFileIsReleasedAfterTheFailedLoad()
        Dim path As String = CoreEngine.ScheduledTasksLocation & "\1.xml"
        IO.Directory.CreateDirectory(CoreEngine.ScheduledTasksLocation)
        ' The root tag is never closed, so loading must fail.
        IO.File.WriteAllText(path, "<scheduled_task id=""1"" name=""Nightly""")

        ' Reflection wraps whatever the method throws in a TargetInvocationException, so the
        ' XmlException is the inner one.
        Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Function() [Call](Nothing, "CoreEngine", "OpenDocument", New IO.FileInfo(path)))
        Assert.IsAssignableFrom(Of Xml.XmlException)(failure.InnerException)

        ' The file can be had alone again, as SaveDocument opens it.
        Using saver As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub SchedulableMethodsLeavesTheFileFree()
        Dim path As String = _folder & "\SchedulableMethods.xml"
        IO.File.WriteAllText(path, "<methods><method name=""Purge"" /></methods>")

        ' Reading the property loads the file from the installation folder named in the registry.
        Assert.Equal("methods", CoreEngine.GetInstance().SchedulableMethods.DocumentElement.Name)

        ' Opening for write with no sharing succeeds only if no other handle to the file is still
        ' open.
        Using writer As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None)
        End Using
    End Sub

End Class
