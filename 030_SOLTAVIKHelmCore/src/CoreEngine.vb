' CoreEngine keeps one shared instance through GetInstance and holds process-wide state: a parsed
' control-server configuration document that is reloaded only when its file's write time moves
' forward, a cache of decrypted server passwords keyed by server id, and a lazily built set of
' enumerators. File locations come from registry entries. The installation path leads to the
' scheduled-task folder and SchedulableMethods.xml, and the site path leads to
' controlserver.config.xml. IsControlServerSynchronising reads and writes a flag on the
' configuration's root element through ControlServerConfigDocument and then calls
' CommitConfigFileChanges. CheckPermission relies on IsCurrentLoginDemo and
' OverridePermissionChecks to refuse writes and deletes for demo logins.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Partial Public NotInheritable Class CoreEngine

    ''' <summary>
    ''' Passed as the class argument of each Log call in this class, so log entries can be traced
    ''' back to CoreEngine.
    ''' </summary>
    Private Const CLASS_NAME As String = "CoreEngine"

#Region " Member Variables "

    ''' <summary>
    ''' Backing field for the single instance. GetInstance fills it on first use and returns it on
    ''' every later call.
    ''' </summary>
    Private Shared _engine As CoreEngine = Nothing
    ''' <summary>
    ''' Created on first access to SymmetricEncryptionLib and then reused by GetServerPassword for
    ''' every decryption.
    ''' </summary>
    Private Shared _encryptionLib As Security.SymmetricEncryption = Nothing
    ''' <summary>
    ''' Shared even though OverridePermissionChecks is an instance property. While True,
    ''' CheckPermission lets demo logins write and delete.
    ''' </summary>
    Private Shared _isPermissionChecksOverriden As Boolean = False
    ''' <summary>
    ''' Last known synchronising state. The getter of IsControlServerSynchronising returns it
    ''' unchanged when no configuration document is available, and sets it to True when reading the
    ''' flag fails.
    ''' </summary>
    Private Shared _isSynchronising As Boolean = False
    ''' <summary>
    ''' Parsed copy of the control-server configuration. It is replaced when the file on disk is
    ''' newer than _controlServerDocumentLastModified, and setting it to Nothing forces the next
    ''' access to reload or rebuild it.
    ''' </summary>
    Private Shared _controlServerConfigDocument As Xml.XmlDocument = Nothing
    Private Shared _isAborting As Boolean = False
    Private Shared _passwordCache As Hashtable = New Hashtable()
    Private Shared _activeWaitHandlers As List(Of System.Threading.EventWaitHandle) = New List(Of System.Threading.EventWaitHandle)
    Private Shared _scheduledTasks As List(Of SOLTAVIK.Helm.Core.Scheduler.TimedMethodCall) = New List(Of Scheduler.TimedMethodCall)

    Dim _systemSettings As SystemSetting = Nothing
    Dim _translator As SOLTAVIK.Language.Translator = Nothing
    ''' <summary>
    ''' Built once by the Enumerators property and kept for the life of this instance.
    ''' </summary>
    Dim _enumerators As Base.Enumerators.EnumeratorCollection = Nothing
    ''' <summary>
    ''' Cached once from the registry by ControlServerDocumentLocation. An empty or Nothing value
    ''' makes the next access read the registry again.
    ''' </summary>
    Private Shared _controlServerDocumentLocation As String
    ''' <summary>
    ''' UTC write-time ticks of the configuration file at the last successful load. Zero makes any
    ''' existing file count as newer, so the next access reloads it.
    ''' </summary>
    Private Shared _controlServerDocumentLastModified As Long
    Private _currentAccount As Account = Nothing
    Private _ipAddress As String

#End Region

#Region " Priavte Constructors "

    ''' <summary>
    ''' Private, so the only way to obtain an instance is GetInstance, and the state above is kept
    ''' in one place.
    ''' </summary>
    Private Sub New()

        ''''''''''''''''''''''''''''''''''''''''''
        'PURPOSE:  Class instance initialiser
        'PARAMS:
        'RETURNS:
        'ALTERED:  
        ''''''''''''''''''''''''''''''''''''''''''
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Public Constructors "

    ''' <summary>
    ''' Lazily creates the instance on the first call. Every later call returns the same object, so
    ''' instance fields such as _enumerators are effectively process-wide.
    ''' </summary>
    Public Shared Function GetInstance() As CoreEngine

        ''''''''''''''''''''''''''''''''''''''''''
        'PURPOSE: A shared method of obtaining an 
        '     instance of the CoreEngine class. 
        '     This implementation is consistant 
        '     with the Singleton class design 
        '     pattern.
        'PARAMS:
        'RETURNS:
        'ALTERED:  
        ''''''''''''''''''''''''''''''''''''''''''
        If _engine Is Nothing Then _engine = New CoreEngine()
        Return _engine

    End Function

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Returns the lowest positive integer n such that the files 1.xml through (n-1).xml all exist
    ''' in the scheduled-task folder. Non-numeric file names are ignored. If the folder is absent
    ''' the result is 0, and an existing but empty folder gives 1. For example, files 1.xml, 2.xml,
    ''' 4.xml and notes.xml give the list 1, 2, 4, so the loop stops at 4, which is not 3, and the
    ''' result is 3.
    ''' </summary>
    Private Shared ReadOnly Property NextTaskId() As Integer
        Get
            Dim IntentedSequentialIndex As Integer = 0
            Dim ScheduledTasksDirectoryInfo As New System.IO.DirectoryInfo(ScheduledTasksLocation)
            Dim ScheduledTasksFileInfoCollection() As System.IO.FileInfo = Nothing
            Dim CurrentFileIntegerValue As Integer

            Dim ScheduledTaskIntegersList As List(Of Integer) = Nothing

            'Go through the Control Server's Scheduled Tasks and determine the first
            '                       unused sequential integer Id.
            If (ScheduledTasksDirectoryInfo.Exists) Then

                ' Only files directly in the folder are considered; task files in subfolders are
                ' not counted.
                ScheduledTasksFileInfoCollection = ScheduledTasksDirectoryInfo.GetFiles("*.xml", IO.SearchOption.TopDirectoryOnly)
                ScheduledTaskIntegersList = New List(Of Integer)

                'Convert each of the filenames to an Integer.
                For i As Integer = 0 To (ScheduledTasksFileInfoCollection.Length - 1)
                    ' Takes the file name up to its last dot, so "12.xml" yields 12, while
                    ' "task.xml" fails TryParse and is skipped.
                    If (Integer.TryParse(ScheduledTasksFileInfoCollection(i).Name.Substring(0, ScheduledTasksFileInfoCollection(i).Name.LastIndexOf(".")), CurrentFileIntegerValue) = True) Then
                        ScheduledTaskIntegersList.Add(CurrentFileIntegerValue)
                    End If
                Next

                'Go through the sorted list of File Integer Names and determine 
                '                       the first unused sequential integer from 0.
                ScheduledTaskIntegersList.Sort()

                ' Walks the sorted ids while each one equals the previous index plus one, starting
                ' from 1. The first gap ends the walk. A first value other than 1 stops it at
                ' once, leaving the index at 0.
                For Each ScheduledTaskInteger As Integer In ScheduledTaskIntegersList
                    If (ScheduledTaskInteger = (IntentedSequentialIndex + 1)) Then
                        IntentedSequentialIndex = ScheduledTaskInteger
                    Else
                        Exit For
                    End If
                Next

                ' Turns the last contiguous id into the next free one. With ids 1 and 2 the index
                ' is 2 here and becomes 3.
                IntentedSequentialIndex += 1

            End If

            Return IntentedSequentialIndex

        End Get
    End Property

    ''' <summary>
    ''' Gets a read only property of the Control Server's Scheduled Tasks.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ScheduledTasksLocation() As String
        Get
            ' Built from InstallationPath, whose trailing separators have already been trimmed, so
            ' exactly one backslash separates the two parts.
            Return CoreEngine.InstallationPath & "\ScheduledTasks"
        End Get
    End Property

    Friend Shared ReadOnly Property InstallationPath() As String
        Get
            ' Trims trailing backslashes and forward slashes, so both "C:\Apps\" and "C:\Apps/"
            ' become "C:\Apps" before callers append their own separator.
            Return Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath").TrimEnd("\/".ToCharArray)
        End Get
    End Property


    ''' <summary>
    ''' Reads and writes the shared field, so the setting applies to every caller of CheckPermission
    ''' until it is changed again.
    ''' </summary>
    Friend Property OverridePermissionChecks() As Boolean
        Get
            Return _isPermissionChecksOverriden
        End Get
        Set(ByVal value As Boolean)
            _isPermissionChecksOverriden = value
        End Set
    End Property

    ''' <summary>
    ''' Only an authenticated principal whose AuthenticationType is "custom" (compared without
    ''' regard to case) is inspected. Any other principal counts as not demo. If anything fails
    ''' while inspecting, the login is treated as demo, so permission checks fall on the restrictive
    ''' side.
    ''' </summary>
    Friend ReadOnly Property IsCurrentLoginDemo() As Boolean
        Get

            Dim IsDemo As Boolean = False
            Dim CurrentLogin As Login = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsCurrentLoginDemo", "Attempting to determine if current login is demo.")

            Try

                'Get the Login relating to the CurrentPrincipal on the Thread.

                If ((System.Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated = True) AndAlso (String.Compare(System.Threading.Thread.CurrentPrincipal.Identity.AuthenticationType, "custom", True) = 0)) Then

                    ' Requires the thread principal to be a UserPrincipal whose identity is a
                    ' UserIdentity. A different type makes DirectCast throw, which is handled by
                    ' the Catch below.
                    CurrentLogin = DirectCast(DirectCast(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin

                    IsDemo = CurrentLogin.IsDemo

                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsCurrentLoginDemo", String.Format("The exception {0} occurred while attempting to determine if the current Login is Demo.", ex.Message))

                ' Failure yields True, so CheckPermission then refuses writes and deletes unless
                ' the override is set.
                IsDemo = True

            End Try

            Return IsDemo

        End Get
    End Property

    ''' <summary>
    ''' Returns the cached configuration document. It is reloaded from disk when missing or when the
    ''' file's UTC write time is later than the stored ticks. When the file does not exist, a
    ''' skeleton document is built in memory only; nothing is written to disk here. Load errors are
    ''' logged rather than thrown, so callers must still check for Nothing.
    ''' </summary>
    Private Shared ReadOnly Property ControlServerConfigDocument() As Xml.XmlDocument
        Get

            ' Declare reference variables.
            Dim ControlPanelDocDeclaration As Xml.XmlDeclaration = Nothing
            Dim ControlPanelNode As Xml.XmlNode = Nothing
            Dim ServersRootNode As Xml.XmlNode = Nothing
            Dim NodeAttribute As Xml.XmlAttribute = Nothing

            Dim ControlServerConfigFileInfo As IO.FileInfo = Nothing
            Dim ControlServerFileStream As IO.FileStream = Nothing
            Dim ControlServerStreamReader As IO.StreamReader = Nothing
            Dim ControlServerConfigContents As String = String.Empty

            'Create a reference to the physical control_server file.
            ControlServerConfigFileInfo = New IO.FileInfo(ControlServerDocumentLocation)

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ControlServerConfigDocument", "Attempting to load the Control Server Configuration document.")

            If (ControlServerConfigFileInfo.Exists = True) Then

                ' Reload rule. Suppose the stored ticks came from the last load: if the file is
                ' touched afterwards its ticks are larger and it is read again, and otherwise the
                ' cached document is returned untouched.
                If ((_controlServerConfigDocument Is Nothing) OrElse (ControlServerConfigFileInfo.LastWriteTimeUtc.Ticks > _controlServerDocumentLastModified)) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ControlServerConfigDocument", String.Format("Loading Control Server Configuration document from {0}.", ControlServerConfigFileInfo.FullName))

                    Try

                        ' FileShare.ReadWrite lets another process keep the file open for writing
                        ' while it is read here, instead of the open failing.
                        ControlServerFileStream = ControlServerConfigFileInfo.Open(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                        ControlServerStreamReader = New IO.StreamReader(ControlServerFileStream)
                        ' Rewinds the underlying stream so ReadToEnd always starts at the first
                        ' byte.
                        ControlServerStreamReader.BaseStream.Position = 0

                        ControlServerConfigContents = ControlServerStreamReader.ReadToEnd
                        ControlServerFileStream.Close()
                        ControlServerStreamReader.Close()

                        _controlServerConfigDocument = New Xml.XmlDocument()
                        _controlServerConfigDocument.LoadXml(ControlServerConfigContents)
                        ' FileInfo caches its attributes from the first query, so Refresh is
                        ' needed for the stored ticks to reflect the file as it is after this
                        ' read.
                        ControlServerConfigFileInfo.Refresh()
                        ' These ticks become the baseline for the comparison above on the next
                        ' access.
                        _controlServerDocumentLastModified = ControlServerConfigFileInfo.LastWriteTimeUtc.Ticks
                        ControlServerStreamReader = Nothing
                        ControlServerConfigFileInfo = Nothing

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ControlServerConfigDocument", "Successfully loaded Control Server Configuration document.")

                    Catch ex As Exception
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ControlServerConfigDocument", String.Format("The exception {0} occurred while attempting to process the Control Server Configuration document.", ex.Message))
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ControlServerConfigDocument", String.Format("The exception {0} occurred while attempting to process the Control Server Configuration document.", ex.Message))
                    End Try

                End If

            Else

                'If the document does not exist, create the XML file. 
                Try

                    ' The skeleton is built only once while the file is absent. If the file
                    ' appears later, the stored ticks are still 0, so the reload branch picks it
                    ' up on the next access.
                    If (_controlServerConfigDocument Is Nothing) Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ControlServerConfigDocument", String.Format("Creating Control Server configuration document {0}.", ControlServerDocumentLocation))

                        ' Create a new XML Document.
                        _controlServerConfigDocument = New Xml.XmlDocument()

                        ' Create a new XML declaration.
                        ControlPanelDocDeclaration = _controlServerConfigDocument.CreateXmlDeclaration("1.0", "utf-8", "yes")

                        ' Create a new Node.
                        ControlPanelNode = _controlServerConfigDocument.CreateElement("control_panel_configuration")

                        ' Add the declaration and the node to the document.
                        _controlServerConfigDocument.InsertBefore(ControlPanelDocDeclaration, _controlServerConfigDocument.DocumentElement)
                        ' With no root yet, InsertBefore with a Nothing reference simply appends
                        ' the declaration. Appending the root afterwards places it after the
                        ' declaration, giving a declaration followed by
                        ' control_panel_configuration.
                        _controlServerConfigDocument.AppendChild(ControlPanelNode)

                        ' Create an Attribute for a Node.
                        NodeAttribute = _controlServerConfigDocument.CreateAttribute("IsSynchronising")
                        ' Stored as the text "False", which CBool in IsControlServerSynchronising
                        ' converts back to a Boolean.
                        NodeAttribute.Value = Boolean.FalseString

                        ' Add the attribute to the Node Element.
                        ControlPanelNode.Attributes.Append(NodeAttribute)

                        'Create a servers Element and append it to the bottom of the Root Node.
                        ServersRootNode = _controlServerConfigDocument.CreateElement("servers")
                        ' Adds an empty servers element under the root, giving the shape
                        ' control_panel_configuration IsSynchronising="False" containing servers.
                        ControlPanelNode.AppendChild(ServersRootNode)

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ControlServerConfigDocument", String.Format("Successfully created the Control Server configuration document {0}.", ControlServerDocumentLocation))

                    End If

                Catch ex As Exception
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ControlServerConfigDocument", String.Format("The exception {0} occurred while attempting to create the Control Server configuration document {1}.", ex.Message, ControlServerDocumentLocation))

                    'Re-initialise the document object and allow it to be re-created.
                    _controlServerDocumentLastModified = 0
                    ' Clears both the document and its timestamp, so the next access tries to load
                    ' or build it again from scratch.
                    _controlServerConfigDocument = Nothing
                End Try

            End If

            Return _controlServerConfigDocument

        End Get
    End Property

    ''' <summary>
    ''' Builds a fixed catalogue of named enumerators on first access. Each value carries a display
    ''' name, a key of the form Helm4Enumerators|EnumeratorName|number, and the number as a string.
    ''' For example, Disabled in DomainStatusEnum gets the key Helm4Enumerators|DomainStatusEnum|1
    ''' and the value "1".
    ''' </summary>
    Public ReadOnly Property Enumerators() As Base.Enumerators.EnumeratorCollection
        Get

            Dim Enumerator As Base.Enumerators.Enumerator = Nothing
            Dim EnumeratorValue As Base.Enumerators.EnumeratorValue

            ' Built only when nothing is cached; later calls return the same collection object.
            If ((_enumerators Is Nothing) = True) Then

                'Create a new object isntance of the enumerators.
                _enumerators = New Base.Enumerators.EnumeratorCollection

                'The Distribution Type Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("DistributionTypeEnum")

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("DomainCount", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("ProviderLoadIndex", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|2"), "2")
                Enumerator.Values.Add(EnumeratorValue)

                ' Added third although its value is 0. The value string, not the position in the
                ' list, carries the number.
                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Random", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

                'The domain Status Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("DomainStatusEnum")

                ' Active is 0 here, so a domain status of 0 maps to Active.
                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Active", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Disabled", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Parked", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|2"), "2")
                Enumerator.Values.Add(EnumeratorValue)

                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

                'The Bandwidth Calculation Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("BandwidthCalculationEnum")

                ' Only two bandwidth calculation choices exist: 0 and 1.
                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Last30Days", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("LastCalendarMonth", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

                'The Bandwidth Bytes In Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("BandwidthBytesInOutEnum")

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("BytesIn", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("BytesOut", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Both", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|2"), "2")
                Enumerator.Values.Add(EnumeratorValue)

                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

                'The CurrencySymbolPositionEnum Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("CurrencySymbolPositionEnum")

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Beginning", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("End", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

                'The CostIntervalTypeEnum Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("CostIntervalTypeEnum")

                ' Interval names repeat across enumerators with different numbers. Days is 1 here
                ' but 2 in ScheduledTaskIntervalEnum, so values must be looked up within their own
                ' enumerator.
                EnumeratorValue = New Base.Enumerators.EnumeratorValue("None", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Days", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Weeks", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|2"), "2")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Months", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|3"), "3")
                Enumerator.Values.Add(EnumeratorValue)

                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

                'The Scheduled Task Interval Type Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("ScheduledTaskIntervalEnum")

                ' Scheduled task intervals run from Minutes as 0 through Months as 4.
                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Minutes", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Hours", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Days", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|2"), "2")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Weeks", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|3"), "3")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Months", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|4"), "4")
                Enumerator.Values.Add(EnumeratorValue)
                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)


                'The Purchase Order Status Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("OrderStatusEnum")

                ' Order statuses are numbered 0 to 4, in the order they are added.
                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Active", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("AwaitingPayment", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("AwaitingAuthorisation", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|2"), "2")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("ToComplete", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|3"), "3")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Invoiced", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|4"), "4")
                Enumerator.Values.Add(EnumeratorValue)

                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

                'The Authorisation Setting Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("AuthorisationSettingEnum")

                ' The last choice, value 3, applies only above a maximum authorised amount.
                EnumeratorValue = New Base.Enumerators.EnumeratorValue("None", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("First", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("All", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|2"), "2")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("AllAboveMaximumAuthorisedAmount", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|3"), "3")
                Enumerator.Values.Add(EnumeratorValue)


                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

                'The Credit Type Enumerator.
                Enumerator = New Base.Enumerators.Enumerator("CreditTypeEnum")

                ' Credit is 0 and Purchase is 1.
                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Credit", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|0"), "0")
                Enumerator.Values.Add(EnumeratorValue)

                EnumeratorValue = New Base.Enumerators.EnumeratorValue("Purchase", String.Concat("Helm4Enumerators", "|", Enumerator.Name, "|1"), "1")
                Enumerator.Values.Add(EnumeratorValue)

                'Add a new Enumerator into the enumerators collection. 
                _enumerators.Add(Enumerator)

            End If

            ' Returns the cached collection, including the case where it was built just now.
            Return _enumerators

        End Get
    End Property

    ''' <summary>
    ''' Computed from the registry SitePath on first use and cached afterwards. Only trailing
    ''' backslashes are trimmed before the file name is appended, so "D:\Site\" gives
    ''' "D:\Site\controlserver.config.xml".
    ''' </summary>
    Public Shared ReadOnly Property ControlServerDocumentLocation() As String
        Get

            If ((_controlServerDocumentLocation Is Nothing = False) AndAlso (_controlServerDocumentLocation.Length > 0)) Then
                Return _controlServerDocumentLocation
            Else
                _controlServerDocumentLocation = Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "SitePath").TrimEnd("\".ToCharArray) & "\controlserver.config.xml"
                Return _controlServerDocumentLocation
            End If

        End Get
    End Property

    ''' <summary>
    ''' The getter reads the IsSynchronising attribute of the configuration root. If the document is
    ''' unavailable, it returns the last known value. A missing node or attribute, or text CBool
    ''' cannot convert, makes it report True.
    ''' </summary>
    Public Property IsControlServerSynchronising() As Boolean
        Get

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsControlServerSynchronising", "Attempting to determine if the Control Server is synchronising.")


            Try

                If (ControlServerConfigDocument Is Nothing = False) Then
                    ' The property is evaluated twice in this statement, and each evaluation may
                    ' reload the file if it changed in between.
                    _isSynchronising = CBool(ControlServerConfigDocument.SelectSingleNode("//control_panel_configuration").Attributes("IsSynchronising").Value)
                End If

            Catch ex As Exception
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsControlServerSynchronising", String.Format("The exception {0} occurred while attempting to get the Control Server Synchronisation flag.", ex.Message))
                ' When the flag cannot be read, the control server is assumed to be synchronising.
                _isSynchronising = True
            End Try

            Return _isSynchronising

        End Get
        Set(ByVal value As Boolean)
            ' The setter writes the attribute into the cached document and persists it through
            ' CommitConfigFileChanges. The in-memory flag is updated whether or not the commit
            ' succeeds.
            Dim Response As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsControlServerSynchronising", String.Format("Attempting to set Control Server synchronising flag to {0}.", value.ToString))

            Try
                If (ControlServerConfigDocument Is Nothing = False) Then

                    ' Writes "True" or "False", the same text form the getter converts back with
                    ' CBool.
                    ControlServerConfigDocument.SelectSingleNode("//control_panel_configuration").Attributes("IsSynchronising").Value = value.ToString

                    'Save the changes made to the ControlServerConfigDocument
                    Response = CommitConfigFileChanges()

                    ' The commit result only affects logging; no exception is raised on failure.
                    If (Response.Status = ResponseStatus.Success) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsControlServerSynchronising", String.Format("Successfully set the IsSynchronising Flag to {0}", value.ToString))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsControlServerSynchronising", String.Format("Failed to set the IsSynchronising Flag to {0}", value.ToString))
                    End If

                End If

                ' Recorded even when no document was available, so the getter can still return it
                ' in that case.
                _isSynchronising = value

                If (_isSynchronising = True) Then
                    ' Setting the flag to True drops the cached document, so the next access
                    ' re-reads it from disk.
                    _controlServerConfigDocument = Nothing
                End If


            Catch ex As Exception
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsControlServerSynchronising", String.Format("The exception {0} occurred while attempting to set the Control Server Synchronisation flag.", ex.Message))
            End Try
        End Set
    End Property

    Friend Shared ReadOnly Property SymmetricEncryptionLib() As Security.SymmetricEncryption
        Get
            ' Created on first use and shared from then on.
            If _encryptionLib Is Nothing Then _encryptionLib = New Security.SymmetricEncryption
            Return _encryptionLib
        End Get
    End Property

    Friend ReadOnly Property IsAutoSynchronise() As Boolean
        Get
            ' Read from the registry on every access and converted with CBool. Text that is not a
            ' valid Boolean raises an exception to the caller.
            Return CBool(Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "AutoSynchronise"))
        End Get
    End Property

    Public ReadOnly Property SchedulableMethods() As Xml.XmlDocument
        Get

            ' Read fresh on each access with no caching. A missing file yields an empty
            ' XmlDocument that has no DocumentElement.
            Dim InstallPath As String = Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath")
            Dim XmlFile As New IO.FileInfo(InstallPath.TrimEnd(New Char() {"\"c}) & "\SchedulableMethods.xml")
            Dim XML As New Xml.XmlDocument

            If XmlFile.Exists Then
                ' Using closes the stream even if Load throws. FileShare.Read blocks writers while
                ' the file is being read.
                Using XmlFileStream As IO.FileStream = XmlFile.Open(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    XML.Load(XmlFileStream)
                End Using
            End If

            Return XML

        End Get
    End Property

    ''' <summary>
    ''' Gets a read only property of the Control Server's Scheduled Tasks.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ScheduledTasks() As Xml.XmlDocument
        Get

            ' Builds a new document on each call, with a scheduled_tasks root. The root element of
            ' every task file in the folder is copied under it. A missing folder leaves just the
            ' empty root.
            Dim ScheduledTasksDirectoryInfo As New System.IO.DirectoryInfo(ScheduledTasksLocation)
            Dim ScheduledTaskFileInfoTable() As System.IO.FileInfo = Nothing
            Dim ScheduledTasksDocument As Xml.XmlDocument = New Xml.XmlDocument

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ScheduledTasks", "schedtask:Attempting to retrieve the Control Server's Scheduled Tasks.")

            'Create a root node within the ScheduledTask.
            ScheduledTasksDocument.AppendChild(ScheduledTasksDocument.CreateElement("scheduled_tasks"))

            If (ScheduledTasksDirectoryInfo.Exists = True) Then
                ' Only the folder's top level is searched, the same as in NextTaskId.
                ScheduledTaskFileInfoTable = ScheduledTasksDirectoryInfo.GetFiles("*.xml")

                For FileIndex As Integer = 0 To (ScheduledTaskFileInfoTable.Length - 1)
                    ' ImportNode with deep True copies each task file's root and its whole subtree
                    ' into this document. A node belonging to one XmlDocument cannot be appended
                    ' to another without being imported.
                    ScheduledTasksDocument.DocumentElement.AppendChild(ScheduledTasksDocument.ImportNode(OpenDocument(ScheduledTaskFileInfoTable(FileIndex)).DocumentElement, True))
                Next

            End If

            Return ScheduledTasksDocument

        End Get
    End Property

    ''' <summary>
    ''' Returns the shared hashtable itself rather than a copy, so entries added or removed by
    ''' callers change what GetServerPassword returns.
    ''' </summary>
    Friend Shared ReadOnly Property Cache() As Hashtable
        Get
            Return _passwordCache
        End Get
    End Property

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Returns Nothing when the file does not exist, and otherwise the parsed document. Read errors
    ''' propagate to the caller. The Finally block closes the stream whether or not Load succeeds.
    ''' </summary>
    Friend Shared Function OpenDocument(ByVal FileObj As IO.FileInfo) As Xml.XmlDocument

        Dim XML As Xml.XmlDocument = Nothing
        Dim ServerConfigFile As IO.FileStream = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "OpenDocument", String.Format("Attempting to open the Xml Document {0}.", FileObj.FullName))

        If (FileObj.Exists = True) Then

            XML = New Xml.XmlDocument
            ServerConfigFile = FileObj.Open(IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            Try
                XML.Load(ServerConfigFile)
            Finally
                ServerConfigFile.Close()
                ServerConfigFile.Dispose()
            End Try

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "OpenDocument", String.Format("Successfully loaded the Xml document {0}.", FileObj.FullName))

        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "OpenDocument", String.Format("Unable to load the Xml document {0} as the specified file does not exist.", FileObj.FullName))
        End If
        Return XML

    End Function

    ''' <summary>
    ''' Creates the file or overwrites it completely, holding it exclusively while writing. The
    ''' document is written through an indenting UTF-8 XmlWriter.
    ''' </summary>
    Private Shared Sub SaveDocument(ByRef FileInfoRef As IO.FileInfo, ByRef DocumentRef As Xml.XmlDocument)
        Dim XMLDocWriter As Xml.XmlWriter = Nothing
        Dim XMLWriterSettings As Xml.XmlWriterSettings = New Xml.XmlWriterSettings
        Dim XMLFileStream As IO.FileStream = Nothing

        Try
            XMLFileStream = FileInfoRef.Open(IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)

            'Create an XMLWriter Settings object to allow us to design the output of the written document.
            XMLWriterSettings.CloseOutput = False
            XMLWriterSettings.Encoding = System.Text.Encoding.UTF8
            XMLWriterSettings.Indent = True
            XMLWriterSettings.OmitXmlDeclaration = False

            'Save the Document.
            XMLDocWriter = Xml.XmlWriter.Create(XMLFileStream, XMLWriterSettings)
            ' WriteContentTo writes the document's child nodes, which include any declaration node
            ' the document holds.
            DocumentRef.WriteContentTo(XMLDocWriter)

        Finally

            If Not XMLDocWriter Is Nothing Then
                ' The writer is flushed and closed before the stream is closed below. Closing the
                ' stream first would lose output still buffered in the writer.
                XMLDocWriter.Flush()
                XMLDocWriter.Close()
            End If

            If Not XMLFileStream Is Nothing Then
                XMLFileStream.Close()
                XMLFileStream.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Starts from a new Result and changes it only for a demo login when permission checks are not
    ''' overridden. Even then, only Write and Delete are refused; every other permission type passes
    ''' unchanged.
    ''' </summary>
    Friend Function CheckPermission(ByVal PermissionType As SOLTAVIK.Helm.Core.Enumerators.PermissionTypeEnum) As Result
        Dim Response As Result = New Result

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckPermission", "Attempting to verify Login Permission.")

        ' Uses GetInstance rather than Me; since only one instance exists, both refer to the same
        ' object.
        If ((GetInstance().IsCurrentLoginDemo = True) AndAlso (GetInstance().OverridePermissionChecks = False)) Then
            Select Case PermissionType
                Case SOLTAVIK.Helm.Core.Enumerators.PermissionTypeEnum.Write
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckPermission", "The Login current Login is for Demonstration only. A Save is not permitted.")
                    Response.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Case SOLTAVIK.Helm.Core.Enumerators.PermissionTypeEnum.[Delete]
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckPermission", "The current Login is for Demonstration only. A Delete is not permitted.")
                    Response.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            End Select
        End If

        Return Response

    End Function

    ''' <summary>
    ''' Looks up the server's id in the shared cache first. On a miss it decrypts the stored
    ''' password and caches the result. Once cached, the cached text is returned for later calls
    ''' with the same id, even if ServerRef.Password has changed. A server id of -1 is never cached,
    ''' so such a password is decrypted on every call.
    ''' </summary>
    Friend Shared Function GetServerPassword(ByRef ServerRef As Server) As String
        Dim DecryptedPassword As String

        If Cache.Contains(ServerRef.ServerId) = True Then
            'Get the details from the Cache.
            DecryptedPassword = Cache.Item(ServerRef.ServerId).ToString

        Else

            'Get and Decrypt the Password.
            DecryptedPassword = SymmetricEncryptionLib.Decrypt(ServerRef.Password)

            'Store the Password in the Cache.
            If (ServerRef.ServerId <> -1) Then Cache.Add(ServerRef.ServerId, DecryptedPassword)

        End If

        Return DecryptedPassword

    End Function

#End Region

End Class
