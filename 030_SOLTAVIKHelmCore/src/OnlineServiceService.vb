' Represents one service attached to an online service and drives its lifecycle against the broker
' and the database. Related data is loaded on first access and kept in private fields: settings,
' extensions, limits, backups, the parent online service and the resolved IP address. The cached
' lists have Clean called on them on later reads. Any work that reaches the provider goes through
' CoreEngine.ExecuteBrokerTasks with a single Task built from this object and the public
' properties computed against the parent's services. Backup, Execute, Save and Delete each run
' licence, demo-login and permission checks in turn and report through a Result rather than
' throwing, and Backup also raises progress events as it goes.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Security
Imports System.Text
Imports System.Xml

''' <summary>
''' An OnlineServiceId of -1 marks an instance that has not been stored yet. That value drives IsNew
''' and makes the Bandwidth and Diskspace tags read as zero.
''' </summary>
Public Class OnlineServiceService
    Inherits Service

    ''' <summary>
    ''' Raised once at the end of Backup with the same Result it returns, including on licence, demo
    ''' or permission failure. It is not raised when an exception escapes Backup.
    ''' </summary>
    Public Event BackupCompleted(ByVal BackupResult As Result)
    Public Event RestoreCompleted(ByVal RestoreResult As Result)
    ''' <summary>
    ''' Backup raises this with readable progress text: before the broker call, after the broker
    ''' returns data, before and after writing the XML file, or when the broker call fails.
    ''' </summary>
    Public Event BackupStatusChanged(ByVal Status As String)

    ''' <summary>
    ''' -1 means not yet stored. The constructor sets IsNew from it, and Bandwidth and Diskspace
    ''' skip the limit lookup for that value.
    ''' </summary>
    Private _onlineServiceId As Integer
    ''' <summary>
    ''' Raw address text as passed in. IpAddress turns it into an InternetProtocolAddress unless it
    ''' equals the marker string compared there.
    ''' </summary>
    Private _ipAddress As String
#Region "  Constants  "
    ''' <summary>
    ''' Passed as the source name in every Log call of this class.
    ''' </summary>
    Private Shared CLASS_NAME As String = "OnlineServiceService"
#End Region
#Region "  Members  "
    ''' <summary>
    ''' Holds the resolved address once IpAddress has found one.
    ''' </summary>
    Private _internetProtocolAddress As InternetProtocolAddress = Nothing
    ''' <summary>
    ''' Cache behind Settings, loaded on first read.
    ''' </summary>
    Private _settings As OnlineServiceServiceSettingList = Nothing
    ''' <summary>
    ''' Cache behind Extensions, loaded on first read.
    ''' </summary>
    Private _extensions As OnlineServiceServiceExtensionList = Nothing
    ''' <summary>
    ''' Parent online service, fetched by OnlineServiceEngine on the first read of Parent. Most
    ''' other members reach data through Parent, so the first call of any of them may go to the
    ''' engine.
    ''' </summary>
    Private _onlineService As OnlineService = Nothing
    ''' <summary>
    ''' Cache behind Limits, holding only the parent limits that match this service's provider and
    ''' types.
    ''' </summary>
    Private _limits As OnlineServiceLimitList = Nothing
    ''' <summary>
    ''' Cache behind Backups. AddBackupService appends to it and Delete drains it.
    ''' </summary>
    Private _backupServices As OnlineServiceServiceBackupCollection = Nothing
#End Region
#Region "  Constructors  "
    ''' <summary>
    ''' Every value except OnlineServiceId and IpAddress is handed on to the Service base. Passing
    ''' -1 as OnlineServiceId creates an unsaved instance.
    ''' </summary>
    Friend Sub New( _
        ByVal OnlineServiceId As Integer, _
        ByVal ServiceId As Integer, _
        ByVal IpAddress As String, _
        ByVal ServerId As Integer, _
        ByVal Name As String, _
        ByVal FriendlyName As String, _
        ByVal ProviderGuid As System.Guid, _
        ByVal ProviderType As Integer, _
        ByVal OnlineServiceTypeCode As Integer, _
        ByVal ProviderVersion As String, _
        ByVal IsInstalled As Boolean, _
        ByVal ProviderFriendlyName As String, _
        ByVal IsIpRequired As Boolean, _
        ByVal CreationDate As Date, _
        ByVal LastModifiedDate As Date _
        )
        MyBase.New(ServiceId, ServerId, Name, FriendlyName, ProviderGuid, ProviderType, OnlineServiceTypeCode, ProviderVersion, IsInstalled, ProviderFriendlyName, IsIpRequired, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        _onlineServiceId = OnlineServiceId
        _ipAddress = IpAddress
        ' Save writes a new instance even when IsDirty is False, because it also tests IsNew.
        IsNew = (_onlineServiceId = -1)
    End Sub
#End Region
#Region "  Properties  "
    ''' <summary>
    ''' Identifier of the owning online service. Key, Parent and the Settings, Extensions and
    ''' Backups loads are all built from it.
    ''' </summary>
    Public ReadOnly Property OnlineServiceId() As Integer
        Get
            Return _onlineServiceId
        End Get
    End Property

    ''' <summary>
    ''' The setter marks the base object dirty only when the text really changes, so assigning the
    ''' same value does not force Save to write.
    ''' </summary>
    Friend Property IpAddressValue() As String
        Get
            Return _ipAddress
        End Get
        Set(ByVal Value As String)
            If _ipAddress <> Value Then
                _ipAddress = Value
                MyBase.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The first read creates the list and has OnlineServiceServiceSettingEngine fill it for this
    ''' online service and service id, with VoidInteger as the third key. Later reads return the
    ''' same list after calling Clean on it, without reloading it.
    ''' </summary>
    Public ReadOnly Property Settings() As OnlineServiceServiceSettingList
        Get
            If _settings Is Nothing Then
                _settings = New OnlineServiceServiceSettingList
                OnlineServiceServiceSettingEngine.GetSettings(_onlineServiceId, MyBase.ServiceId, Structures.VoidValue.VoidInteger, _settings)
            Else
                _settings.Clean()
            End If
            Return _settings
        End Get
    End Property

    ''' <summary>
    ''' Same load-once pattern as Settings, keyed by OnlineServiceId and ServiceId. Delete reads
    ''' this property on every pass of its loop, so each pass calls Clean on the cached list.
    ''' </summary>
    Public ReadOnly Property Extensions() As OnlineServiceServiceExtensionList
        Get
            If _extensions Is Nothing Then
                _extensions = New OnlineServiceServiceExtensionList
                OnlineServiceServiceExtensionEngine.GetExtensions(_onlineServiceId, ServiceId, _extensions)
            Else
                _extensions.Clean()
            End If
            Return _extensions
        End Get
    End Property

    ''' <summary>
    ''' The lookup runs on a read where the cache is empty and the raw text is not the marker. If
    ''' the text is the marker, or the engine leaves the reference empty, Nothing is returned and
    ''' the lookup is tried again on the next read. Once resolved, the cached object is returned as
    ''' is, even if IpAddressValue later changes.
    ''' </summary>
    Public ReadOnly Property IpAddress() As InternetProtocolAddress
        Get
            If _internetProtocolAddress Is Nothing Then
                ' String.Compare with two arguments is case-sensitive, so only an exact match of
                ' the marker skips the lookup.
                If String.Compare(_ipAddress, "!$%NULL%$!") <> 0 Then
                    InternetProtocolAddressEngine.GetIpAddress(_ipAddress, _internetProtocolAddress)
                End If
            End If
            Return _internetProtocolAddress
        End Get
    End Property

    ''' <summary>
    ''' Scans the parent's plan template resources for the first one whose provider GUID matches
    ''' this service's and whose Services collection has an entry for this ServiceId, then returns
    ''' that resource's flag. It returns False when no resource qualifies. IsBandwidthCollected and
    ''' IsDiskspaceCollected use the same search.
    ''' </summary>
    Public ReadOnly Property AllowStaticIPs() As Boolean
        Get
            Dim _allowStaticIPs As Boolean = False
            Dim _service As Service = Nothing
            For Each _planTemplateResource As PlanTemplateResource In Me.Parent.ParentPlanTemplate.Resources
                ' A resource with the right provider but without this ServiceId is passed over and
                ' the search goes on to the next resource.
                If _planTemplateResource.ProviderGuid.CompareTo(Me.ProviderGuid) = 0 Then
                    _service = _planTemplateResource.Services.Entry(Me.ServiceId)
                    If Not (_service Is Nothing) Then
                        Return _planTemplateResource.AllowStaticIPs
                    End If
                End If
            Next
            Return _allowStaticIPs
        End Get
    End Property

    ''' <summary>
    ''' Same search as AllowStaticIPs. It returns the matching resource's IsBandwidthCollected flag,
    ''' or False when none matches.
    ''' </summary>
    Public ReadOnly Property IsBandwidthCollected() As Boolean
        Get
            Dim _isBandwidthCollected As Boolean = False
            Dim _service As Service = Nothing
            For Each _planTemplateResource As PlanTemplateResource In Me.Parent.ParentPlanTemplate.Resources
                If _planTemplateResource.ProviderGuid.CompareTo(Me.ProviderGuid) = 0 Then
                    _service = _planTemplateResource.Services.Entry(Me.ServiceId)
                    If Not (_service Is Nothing) Then
                        Return _planTemplateResource.IsBandwidthCollected
                    End If
                End If
            Next
            Return _isBandwidthCollected
        End Get
    End Property

    ''' <summary>
    ''' Same search as AllowStaticIPs. It returns the matching resource's IsDiskspaceCollected flag,
    ''' or False when none matches.
    ''' </summary>
    Public ReadOnly Property IsDiskspaceCollected() As Boolean
        Get
            Dim _isDiskspaceCollected As Boolean = False
            Dim _service As Service = Nothing
            For Each _planTemplateResource As PlanTemplateResource In Me.Parent.ParentPlanTemplate.Resources
                If _planTemplateResource.ProviderGuid.CompareTo(Me.ProviderGuid) = 0 Then
                    _service = _planTemplateResource.Services.Entry(Me.ServiceId)
                    If Not (_service Is Nothing) Then
                        Return _planTemplateResource.IsDiskspaceCollected
                    End If
                End If
            Next
            Return _isDiskspaceCollected
        End Get
    End Property

    ''' <summary>
    ''' Loaded by OnlineServiceId on first access. If the engine leaves it empty, the lookup is
    ''' repeated on every read, and callers that use Parent directly get a Nothing reference.
    ''' </summary>
    Public ReadOnly Property Parent() As OnlineService
        Get
            If _onlineService Is Nothing Then
                OnlineServiceEngine.GetOnlineService(_onlineServiceId, _onlineService)
            End If
            Return _onlineService
        End Get
    End Property
#End Region
#Region "  Custom Tags  "
    ''' <summary>
    ''' Reports the Usage of the parent's limit named Bandwidth for this provider GUID, with 0 as
    ''' the third argument of GetLimit. It returns 0 for an unsaved instance (id -1) or when the
    ''' parent has no such limit.
    ''' </summary>
    Friend ReadOnly Property Bandwidth() As Long
        Get
            Dim _bandwidth As Long = 0

            'Match the Limit in line with the same name contained in the Service.
            If Not (Me._onlineServiceId = -1) Then
                'Get Bandwidth limit used by Online Service Service. 
                Dim _onlineServiceLimit As OnlineServiceLimit = Me.Parent.GetLimit("Bandwidth", Me.ProviderGuid, 0)
                ' GetLimit may return Nothing; the usage then stays at 0.
                If Not (_onlineServiceLimit Is Nothing) Then
                    _bandwidth = _onlineServiceLimit.Usage
                End If
            End If
            Return _bandwidth
        End Get
    End Property

    ''' <summary>
    ''' Same as Bandwidth, but for the parent's limit named Diskspace. It returns 0 for an unsaved
    ''' instance or when no limit is found.
    ''' </summary>
    Friend ReadOnly Property Diskspace() As Long
        Get
            Dim _diskspace As Long = 0

            'Match the Limit in line with the same name contained in the Service.
            If Not (Me._onlineServiceId = -1) Then
                'Get Diskspace limit used by Online Service Service. 
                Dim _onlineServiceLimit As OnlineServiceLimit = Me.Parent.GetLimit("Diskspace", Me.ProviderGuid, 0)
                ' A missing Diskspace limit leaves the value at 0.
                If Not (_onlineServiceLimit Is Nothing) Then
                    _diskspace = _onlineServiceLimit.Usage
                End If
            End If
            Return _diskspace
        End Get
    End Property

    ''' <summary>
    ''' Adds the bandwidth and diskspace tags only while p_customTags is Nothing. The values are the
    ''' usage numbers as decimal text, so computing them reads Parent and its limits. Whether a
    ''' later call adds them again depends on the base property assigning p_customTags.
    ''' </summary>
    Public Overrides ReadOnly Property CustomTags() As Base.TagTextValueCollection
        Get
            If p_customTags Is Nothing Then
                MyBase.CustomTags.Add(New Base.TagTextValue("bandwidth", Me.Bandwidth.ToString))
                MyBase.CustomTags.Add(New Base.TagTextValue("diskspace", Me.Diskspace.ToString))
            End If
            Return MyBase.CustomTags
        End Get
    End Property
#End Region
#Region "  Limits  "
    ''' <summary>
    ''' Built once from Parent.Limits, keeping only entries whose provider GUID, provider type code
    ''' and online service type code all equal this service's. Later reads only call Clean on the
    ''' cached list and do not filter again, so limits added to the parent afterwards do not appear.
    ''' </summary>
    Public ReadOnly Property Limits() As OnlineServiceLimitList
        Get
            If _limits Is Nothing Then
                _limits = New OnlineServiceLimitList
                For Each _limit As OnlineServiceLimit In Parent.Limits
                    If _limit.ProviderGuid.CompareTo(Me.ProviderGuid) = 0 AndAlso _
                        _limit.ProviderType.Code = Me.Type.Code AndAlso _
                        _limit.OnlineServiceType.Code = Me.OnlineServiceType.Code Then
                        _limits.Add(_limit)
                    End If
                Next
            Else
                _limits.Clean()
            End If
            Return _limits
        End Get
    End Property
#End Region
#Region "  Backups  "
    ''' <summary>
    ''' The first read loads the backup assignments for OnlineServiceId and ServiceId through
    ''' OnlineServiceServiceBackupEngine. Later reads call Clean on the cached collection instead of
    ''' reloading it.
    ''' </summary>
    Public ReadOnly Property Backups() As OnlineServiceServiceBackupCollection
        Get
            If _backupServices Is Nothing Then
                _backupServices = New OnlineServiceServiceBackupCollection
                OnlineServiceServiceBackupEngine.GetOnlineServiceServiceBackups(OnlineServiceId, ServiceId, _backupServices)
            Else
                _backupServices.Clean()
            End If
            Return _backupServices
        End Get
    End Property
#End Region
#Region "  Methods  "
    ''' <summary>
    ''' Joins the two ids with a pipe; for example, OnlineServiceId 12 and ServiceId 7 give "12|7".
    ''' It appears in log text and is the string a successful Delete places on its Result.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _onlineServiceId & "|" & MyBase.ServiceId
        End Get
    End Property

    ''' <summary>
    ''' Assigns a backup service to this service unless Backups already holds one with the same
    ''' ServiceId and ParentServiceId. Demo logins fail before permissions are looked at, and the
    ''' UpdateOnlineService permission is required. BackupServiceRef is read for the log line before
    ''' the Try, so it must not be Nothing.
    ''' </summary>
    Public Function AddBackupService(ByRef BackupServiceRef As ServiceBackup) As Result
        Dim _result As New Result
        Dim _innerResult As Result = Nothing
        Dim _backupService As OnlineServiceServiceBackup = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddBackupService", String.Format("Attempting assign the Backup Service {0} to the Online Service Service {1}.", BackupServiceRef.Key, Key))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddBackupService", "The current Login is for Demonstration only. A Backup Service cannot be assigned to an Online Service Service.")
            _result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") = True Then
                Try
                    ' An existing assignment gets the same success response as a new one. Callers
                    ' therefore cannot tell from the status whether anything was added.
                    If Backups.Contains(OnlineServiceId, BackupServiceRef.ServiceId, BackupServiceRef.ParentServiceId, _backupService) = True Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddBackupService", String.Format("Unable to assign the Backup Service {0} to Online Service Service {1} as it has already been assigned.", BackupServiceRef.Key, Key))
                        _result.SetResponse(ResponseStatus.Success, 53, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", String.Format("friendlyname={0}", BackupServiceRef.FriendlyName))
                    Else
                        ' The object Create leaves in _backupService is added to the cached
                        ' Backups only after Create reports success, so a failed create leaves the
                        ' cache as it was.
                        _innerResult = OnlineServiceServiceBackup.Create(Me, BackupServiceRef, _backupService)
                        If _innerResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddBackupService", String.Format("Successfully assigned the Backup Service {0} to Online Service Service {1}.", BackupServiceRef.Key, Key))
                            _result.SetResponse(ResponseStatus.Success, 53, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", String.Format("friendlyname={0}", BackupServiceRef.FriendlyName))
                            Backups.Add(_backupService)
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddBackupService", String.Format("Failed to assign the Backup Service {0} to Online Service Service {1}.", BackupServiceRef.Key, Key))
                            _result.SetResponse(ResponseStatus.Failure, 86, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("friendlyname={0}", BackupServiceRef.FriendlyName))
                        End If
                    End If
                Catch e As Exception
                    ' Any exception becomes a generic failure, with the stack trace kept in
                    ' AdvancedErrors.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddBackupService", String.Format("The exception {0} occurred while attempting to assign a Backup Service to an Online Service Service.", e.Message))
                    _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _result.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Backup Service to Online Service Service {0}: {1}.", Key, e.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddBackupService", String.Format("The Account Id: {0} has insufficient permissions to assign a Backup Service to an Online Service Service.", SystemSetting.CurrentLogin.AccountId))
                _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Shorthand for Backup with an empty parameter collection.
    ''' </summary>
    Public Overridable Function Backup(ByVal TimeStamp As String) As Result
        Return Backup(TimeStamp, New Base.ParameterPropertyCollection)
    End Function

    ''' <summary>
    ''' Has the broker run a Backup task for this service and writes the returned XML under a folder
    ''' named by TimeStamp. It then runs the backup services attached to this service for the same
    ''' TimeStamp. The Result comes from the licence check and later steps overwrite its response in
    ''' place, except that a broker failure replaces it with the broker's own Result.
    ''' </summary>
    Public Overridable Function Backup(ByVal TimeStamp As String, ByRef Parameters As Base.ParameterPropertyCollection) As Result
        Dim _result As Result = Nothing
        Dim _innerResult As Result = Nothing
        Dim _task As Task = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Attempting to backup data for Domain Service {0}.", Key))
        ' If the licence check fails, its Result is returned unchanged and BackupCompleted still
        ' fires.
        _result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
        If _result.Status = ResponseStatus.Success Then
            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", "The current Login is for Demonstration only. A Domain Service cannot be backed up.")
                _result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                If PermissionEngine.GetInstance().CheckPermission("UpdateOnlineService") = True Then
                    RaiseEvent BackupStatusChanged(String.Format("Backing up '{0}'", Me.Parent.Name))

                    Dim _tasks As New TaskCollection
                    ' The task collection is new, so the task id is always "1". The task carries
                    ' the caller's parameters and this service's public properties computed
                    ' against all of the parent's services.
                    _task = New Task((_tasks.Count + 1).ToString, "Backup", Me, Parameters, OnlineServiceServiceEngine.GetPublicProperties(Me, Me.Parent.Services))
                    _task.SetOnlineService(Me.Parent)
                    _tasks.Add(_task)
                    _innerResult = CoreEngine.GetInstance.ExecuteBrokerTasks(_tasks)
                    ' The file is written only when the broker succeeds and also returns a
                    ' document. A success without XML takes the failure branch and returns the
                    ' broker's Result.
                    If _innerResult.Status = ResponseStatus.Success AndAlso Not _innerResult.GetXml Is Nothing Then
                        'Retrieve Status
                        RaiseEvent BackupStatusChanged(String.Format("Successfully retrieved backup information for '{0}'", Me.Parent.Name))

                        Dim _xmlDoc As XmlDocument = _innerResult.GetXml
                        Dim _path As New StringBuilder
                        ' The folder is the BackUpPath registry value, then the parent name, then
                        ' the provider GUID in upper case. For example, base C:\Backups, parent
                        ' name P and TimeStamp T1 give C:\Backups\P\<GUID>\T1\data.xml.
                        _path.Append(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "BackUpPath"))
                        _path.AppendFormat("\{0}\{1}", Me.Parent.Name, Me.ProviderGuid.ToString.ToUpper)
                        Dim _directoryInfo As New System.IO.DirectoryInfo(_path.ToString)
                        ' Directory creation sits outside the Try, so an error here leaves Backup
                        ' as an exception and BackupCompleted is not raised.
                        If Not _directoryInfo.Exists Then _directoryInfo.Create()
                        'Create populated directory.
                        _directoryInfo.CreateSubdirectory(TimeStamp)
                        ' The TimeStamp folder was created just above; CreateSubdirectory returns
                        ' the existing folder rather than failing if it is already there.
                        _path.AppendFormat("\{0}\data.xml", TimeStamp)
                        'Save populated data to file.
                        Try
                            RaiseEvent BackupStatusChanged(String.Format("Saving backup information for '{0}'", Me.Parent.Name))

                            ' XmlDocument.Save overwrites any data.xml already in that folder.
                            ' Only IOException is caught; other exceptions propagate out of
                            ' Backup.
                            _xmlDoc.Save(_path.ToString)

                            RaiseEvent BackupStatusChanged(String.Format("Successfully saved backup information for '{0}'", Me.Parent.Name))

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Successfully backed up data for Domain Service {0}.", Key))
                            _result.SetResponse(ResponseStatus.Success, 38, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("servicefriendlyname={0}|domainname={1}", Me.FriendlyName, Me.Parent.Name))
                        Catch e As IO.IOException
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Failed to back up data for Domain Service {0}.", Key))
                            ' A failed write still continues to the attached backup services
                            ' below.
                            _result.SetResponse(ResponseStatus.Failure, 38, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("servicefriendlyname={0}|domainname={1}", Me.FriendlyName, Me.Parent.Name))
                        End Try
                        ' Attached backup services run even when writing data.xml failed. Their
                        ' failure is appended as a child of the Result; their success adds nothing
                        ' to it.
                        _innerResult = OnlineServiceServiceEngine.ExecuteOnlineServiceServiceBackups(Me, TimeStamp)
                        If _innerResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Successfully backed up Backup Services for Domain Service {0}.", Key))
                        Else
                            _result.AppendChild(_innerResult)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Failed to back up data for Domain Service {0} due to an error in the Broker.", Key))
                        ' The broker's Result, including its own status and messages, becomes the
                        ' return value.
                        _result = _innerResult
                        RaiseEvent BackupStatusChanged(String.Format("Unable to get backup information for '{0}'", Me.Parent.Name))
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("The Account Id: {0} has insufficient permissions to backup a Domain Service.", SystemSetting.CurrentLogin.AccountId))
                    _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If
        ' Fires on every path that reaches here: licence failure, demo, permission denial, broker
        ' failure or completion.
        RaiseEvent BackupCompleted(_result)
        Return _result
    End Function

    ''' <summary>
    ''' Runs the named provider method through the broker after licence, demo and limit checks.
    ''' After a successful run it updates usage of the method's limits from the part of the broker's
    ''' answer named "limits". On licence failure it returns the licence Result; otherwise it
    ''' returns a fresh Result or the broker's.
    ''' </summary>
    Friend Function Execute(ByVal Name As String, ByRef MethodParametersRef As Base.ParameterPropertyCollection) As Result
        ' This function has been enhanced to check limits before executing the service method, if the service has already reached
        ' the limit and can't be executed the function returns a failure.

        ' Limit check variables
        Dim _limitReached As Boolean = False 'used to hold the value of the limit reached true/false
        ' Set by the limit loop and read afterwards to decide whether the broker call happens. It
        ' stays False for administrator-owned services.
        Dim _methodLimitReached As Boolean = False ' flag indicating that service method limit has been reached.

        Dim _result As Result = Nothing
        Dim _innerResult As Result = Nothing
        Dim _task As Task = Nothing
        Dim _tasks As New TaskCollection
        Dim _methodLimits As ServiceLimitCollection = Nothing
        Dim _providerLimits As Base.Provider.ProviderLimitBaseCollection = Nothing
        Dim _nameValues As Base.NameValueBaseCollection = Nothing
        Dim _setting As OnlineServiceServiceSetting = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Attempting to execute method {0} against Service Id {1}.", Name, ServiceId))
        _result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
        If _result.Status = ResponseStatus.Success Then
            ' Demo logins may run only methods that exist and are marked read-only. An unknown
            ' method name is refused for them too.
            If CoreEngine.GetInstance.IsCurrentLoginDemo AndAlso (Method(Name) Is Nothing OrElse Method(Name).IsReadOnly = False) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "The current Login is Demo. Unable to execute Service Method.")
                _result = New Result
                _result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                Try
                    ' check for the limits of the service
                    _methodLimits = MyBase.Limits.MethodLimits(Name)
                    ' An online service whose owning account has no parent account is treated as
                    ' administrator-owned and skips every limit check. Reading Parent and
                    ' ParentAccount is inside the Try, so an exception there becomes a generic
                    ' failure.
                    If Parent.ParentAccount.Parent Is Nothing Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The owner Account of Online Service {0} is an administrator. No limit checking is required.", Parent.Key))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "Performing limit checking for Service execution.")

                        For Each _methodLimit As ServiceLimit In _methodLimits
                            ' Only SinglePoint and Enforce limits are checked before running;
                            ' other action types are not checked here.
                            If _methodLimit.Action = Base.Enumerators.LimitActionType.SinglePoint OrElse _
                                _methodLimit.Action = Base.Enumerators.LimitActionType.Enforce Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Checking Service Method Limit {0}.", _methodLimit.Name))
                                ' The package's CheckLimit returns True when the limit is reached.
                                ' The first reached limit ends the loop, and its friendly name
                                ' goes into the failure parameters.
                                _methodLimitReached = Parent.ParentPackage.CheckLimit(_methodLimit.Name, _methodLimit.ProviderGuid, _methodLimit.ProviderType.Code, _methodLimit.OnlineServiceType.Code, _methodLimit.Action)
                                If _methodLimitReached = True Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The Service Method Limit of {0} has been reached. The method cannot be executed.", _methodLimit.Name))
                                    _result = New Result
                                    _result.SetResponse(ResponseStatus.Failure, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("methodname={0}|servicefriendlyname={1}|domainname={2}|limitfriendlyname={3}", Name, Me.FriendlyName, Me.Parent.Name, _methodLimit.FriendlyName))
                                    Exit For
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The Service Method Limit check of Limit {0} has passed.", _methodLimit.Name))
                                End If
                            End If
                        Next
                    End If
                    If Not _methodLimitReached Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("All limits have passed. Attempting to execute method {0}.", Name))
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Creating task for method {0} Service Id {1}.", Name, ServiceId))

                        ' As in Backup, the single task gets id "1" and carries the method name,
                        ' the caller's parameters and the public properties against the parent's
                        ' services.
                        _task = New Task((_tasks.Count + 1).ToString, Name, Me, MethodParametersRef, OnlineServiceServiceEngine.GetPublicProperties(Me, Me.Parent.Services))
                        _task.SetOnlineService(Parent)
                        _tasks.Add(_task)
                        ' Package limits are attached only when the parent has a package. A parent
                        ' whose PackageId is VoidInteger sends the task without limits.
                        If Parent.PackageId <> Structures.VoidValue.VoidInteger Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "Setting Limits.")
                            _task.SetLimits(Parent.ParentPackage.GetLimits)
                        End If
                        _result = CoreEngine.GetInstance.ExecuteBrokerTasks(_tasks)
                        If _result.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Successfully executed method {0} for the Service Id {1} for Online Service Id {2}.", Name, ServiceId, _onlineServiceId))
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "Successfully executed Broker Tasks. Updating affected Limits.")
                            ' If updating usage fails, the overall status is forced to Failure
                            ' even though the method itself ran, and the update's Result is
                            ' attached as a child.
                            _innerResult = OnlineServiceEngine.UpdateLimits(Parent, _methodLimits, _result.GetResult("limits"))
                            If _innerResult.Status = ResponseStatus.Failure Then
                                _result.Status = ResponseStatus.Failure
                                _result.AppendChild(_innerResult)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Failed to execute method {0} for the Service Id {1} for Online Service Id {2}.", Name, ServiceId, _onlineServiceId))
                        End If
                    End If
                Catch e As Exception
                    ' Any exception, including one from the limit checks, replaces the Result with
                    ' a generic failure carrying the stack trace.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The exception {0} occurred while attempting to set a execute a Service Method.", e.Message))
                    _result = New Result
                    _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _result.AdvancedErrors = String.Format("The following exception occurred while attempting to execute a Service Method: {0}", e.StackTrace)
                End Try
            End If
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Returns False for administrator-owned services (owning account without a parent) and when no
    ''' limit of this service has exactly this name; String.Equals here is case-sensitive. Otherwise
    ''' the package is asked about the first limit with that name, always with the SinglePoint
    ''' action whatever the limit's own action is.
    ''' </summary>
    Friend Function IsLimitReached(ByVal LimitName As String) As Boolean
        If Not Me.Parent.ParentAccount.Parent Is Nothing Then
            For Each _limit As ServiceLimit In MyBase.Limits
                If Not (_limit Is Nothing) AndAlso String.Equals(_limit.Name, LimitName) Then
                    Return Me.Parent.ParentPackage.CheckLimit(_limit.Name, _limit.ProviderGuid, _limit.ProviderType.Code, _limit.OnlineServiceType.Code, Base.Enumerators.LimitActionType.SinglePoint)
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks the setting up in Settings by online service id, service id, VoidInteger and name.
    ''' </summary>
    Public Function GetSetting(ByVal Name As String) As OnlineServiceServiceSetting
        Dim _setting As OnlineServiceServiceSetting = Nothing
        _setting = Settings(_onlineServiceId, ServiceId, Structures.VoidValue.VoidInteger, Name)
        If _setting Is Nothing Then
            ' A missing setting yields a new unsaved object numbered by the current Settings
            ' count, with an empty value and the current local time as both dates. It is not added
            ' to Settings here.
            _setting = New OnlineServiceServiceSetting(Settings.Count, _onlineServiceId, ServiceId, Structures.VoidValue.VoidInteger, Name, String.Empty, DateTime.Now, DateTime.Now)
        End If
        Return _setting
    End Function

    ''' <summary>
    ''' Runs base Save first. Only if that succeeds are the licence and either the
    ''' CreateOnlineService or the UpdateOnlineService permission checked, and the Result from each
    ''' step replaces or carries the previous one.
    ''' </summary>
    Public Overrides Function Save() As Result
        Dim _result As Result = Nothing
        Dim _innerResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save Online Service Service (Online Service Id: {0}, Service Id {1}).", _onlineServiceId, ServiceId))
        _result = MyBase.Save
        If _result.Status = ResponseStatus.Success Then
            _result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            If _result.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance.CheckPermission("CreateOnlineService") OrElse PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then
                    ' Nothing is written unless IsDirty or IsNew. An unchanged, stored instance
                    ' gets the same success response as a real write.
                    If MyBase.IsDirty OrElse IsNew Then
                        Try
                            ' The UTC modification time is stamped before the engine save so that
                            ' it is part of what gets stored. It stays changed on this object even
                            ' if the save fails.
                            MyBase.LastModifiedDateUTC = DateTime.UtcNow
                            _innerResult = OnlineServiceServiceEngine.Save(Me)
                            If _innerResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Online Service Service (Online Service Id: {0}, Service Id {1}).", _onlineServiceId, ServiceId))
                                _result.SetResponse(ResponseStatus.Success, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Domain Service (Domain Id: {0}, Service Id {1}).", OnlineServiceId, ServiceId))
                                _result.SetResponse(ResponseStatus.Failure, 35, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                                ' The engine's own failure is kept as a child so its detail is not
                                ' lost under the generic response.
                                _result.AppendChild(_innerResult)
                            End If
                        Catch e As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Domain Service.", e.Message))
                            _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            _result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Domain Service: {0}.", e.StackTrace)
                        End Try
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Domain Service (Domain Id {0}, Service Id {1}). A save is not required.", OnlineServiceId, ServiceId))
                        _result.SetResponse(ResponseStatus.Success, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Domain Service.", SystemSetting.CurrentLogin.AccountId))
                    _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Defaults to the Uninstall option with the licence check on and no parameters.
    ''' </summary>
    Public Overridable Shadows Function Delete() As Result
        Return Delete(Enumerators.DeleteOptionsEnum.Uninstall, True, Nothing)
    End Function

    ''' <summary>
    ''' Passes Nothing as the broker parameters.
    ''' </summary>
    Public Overridable Shadows Function Delete(ByVal DeleteOptions As Enumerators.DeleteOptionsEnum, ByVal PerformCheck As Boolean) As Result
        Return Delete(DeleteOptions, PerformCheck, Nothing)
    End Function

    ''' <summary>
    ''' Uses the Uninstall option with the licence check on.
    ''' </summary>
    Public Overridable Shadows Function Delete(ByRef Parameters As Base.ParameterPropertyCollection) As Result
        Return Delete(Enumerators.DeleteOptionsEnum.Uninstall, True, Parameters)
    End Function

    ''' <summary>
    ''' Removes child extensions, then child backups, optionally uninstalls through the broker and
    ''' resets limit usage, then deletes the database row. Each stage runs only if the previous one
    ''' left nothing behind. The Result is the one returned by the Delete permission check, with
    ''' later responses written into it.
    ''' </summary>
    Public Overridable Shadows Function Delete(ByVal DeleteOptions As Enumerators.DeleteOptionsEnum, ByVal PerformCheck As Boolean, ByRef Parameters As Base.ParameterPropertyCollection) As Result
        'This method deletes the Online Service Service from the database. In addition an HMP delete task is created for the Domain Service.
        Dim _result As Result = Nothing
        Dim _innerResult As Result = Nothing
        Dim _task As Task = Nothing
        Dim _tasks As New TaskCollection
        Dim _publicProperties As Base.Provider.PublicPropertiesCollection = Nothing
        Dim _uninstallSuccess As Boolean = False
        Dim _taskResult As Result = Nothing
        Dim _onlineServiceLimits As OnlineServiceLimitList = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Online Service Service {0}.", Key))
        ' Invoke the CoreEngine to confirm that the currently logged in 
        ' user has permission to delete a Domain Service.
        _result = CoreEngine.GetInstance.CheckPermission(Enumerators.PermissionTypeEnum.Delete)
        ' The generic Delete permission comes from CoreEngine; UpdateOnlineService is checked
        ' separately below.
        If _result.Status = ResponseStatus.Success Then
            ' PerformCheck False skips only the licence check; both permission checks still apply.
            ' It is also passed on to the child deletes.
            If PerformCheck = True Then
                _result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            End If
            If _result.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance().CheckPermission("UpdateOnlineService") = True Then
                    Try
                        'First ensure any child Online Service Service Extensions are deleted.
                        While Extensions.Count <> 0
                            ' Always deletes the first extension and then rereads the list, so
                            ' each successful delete must take the entry out of it. The first
                            ' failure stops the loop and leaves the rest in place, and the count
                            ' check below then reports failure.
                            _innerResult = Extensions(0).Delete(DeleteOptions, PerformCheck)
                            If _innerResult.Status = ResponseStatus.Failure Then
                                _result.AppendChild(_innerResult)
                                _uninstallSuccess = False
                                Exit While
                            End If
                        End While
                        ' Any extension left behind stops the delete before backups, uninstall or
                        ' the row are touched.
                        If Extensions.Count = 0 Then
                            'Now ensure any child Online Service Service Backups are deleted.
                            While Backups.Count <> 0
                                ' Same drain-from-the-front pattern as for extensions, and it
                                ' stops at the first failed backup delete.
                                _innerResult = Backups(0).Delete(DeleteOptions, PerformCheck)
                                If _innerResult.Status = ResponseStatus.Failure Then
                                    _result.AppendChild(_innerResult)
                                    _uninstallSuccess = False
                                    Exit While
                                End If
                            End While
                            If Backups.Count = 0 Then
                                ' Only DoUninstall and ForceDelete create the Uninstall task.
                                ' Every other option, including the Uninstall default of the short
                                ' overloads, skips it and leaves _uninstallSuccess False.
                                If DeleteOptions = Enumerators.DeleteOptionsEnum.DoUninstall OrElse _
                                    DeleteOptions = Enumerators.DeleteOptionsEnum.ForceDelete Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Creating Uninstall task for Online Service Service {0}.", Key))
                                    _publicProperties = OnlineServiceServiceEngine.GetPublicProperties(Me, Parent.Services)
                                    ' As elsewhere, the single task gets id "1"; its parameters
                                    ' may be Nothing when a short overload was used.
                                    _task = New Task((_tasks.Count + 1).ToString, "Uninstall", Me, Parameters, _publicProperties)
                                    _task.SetOnlineService(Parent)
                                    _tasks.Add(_task)
                                    ' Set the Limits for the Delete process.
                                    If Parent.PackageId <> Structures.VoidValue.VoidInteger Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Setting Limits for Uninstall task.")
                                        _task.SetLimits(Parent.ParentPackage.GetLimits())
                                    End If
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Uninstall Online Service Service {0} for Online Service Id {1}.", Key, Me.OnlineServiceId))
                                    _innerResult = CoreEngine.GetInstance.ExecuteBrokerTasks(_tasks)
                                    ' AllStatus covers the whole result tree. Otherwise the broker
                                    ' Result and each one reached through NextChild is inspected:
                                    ' a Failure with ErrorCode -4 is tolerated, while any other
                                    ' Failure marks the uninstall failed. For example, failures
                                    ' coded -4 and -4 still count as success, but a single failure
                                    ' coded 3 does not.
                                    If _innerResult.AllStatus = ResponseStatus.Success Then
                                        _uninstallSuccess = True
                                    Else
                                        _taskResult = _innerResult
                                        _uninstallSuccess = True
                                        Do
                                            If _taskResult.Status = ResponseStatus.Failure AndAlso _taskResult.ErrorCode <> -4 Then
                                                _uninstallSuccess = False
                                                Exit Do
                                            End If
                                            _taskResult = _innerResult.NextChild
                                        Loop While _taskResult IsNot Nothing
                                    End If
                                    If _uninstallSuccess = True Then
                                        ' Clear all usage of the Service's Limits.
                                        _onlineServiceLimits = Me.Parent.GetLimits().InUse
                                        For Each _onlineServiceLimit As OnlineServiceLimit In _onlineServiceLimits
                                            For Each _serviceLimit As ServiceLimit In MyBase.Limits
                                                If String.Compare(_onlineServiceLimit.Name, _serviceLimit.Name, False, System.Globalization.CultureInfo.InvariantCulture) = 0 AndAlso _
                                                    _onlineServiceLimit.ProviderGuid.CompareTo(_serviceLimit.ProviderGuid) = 0 AndAlso _
                                                    _onlineServiceLimit.ProviderType.Code = _serviceLimit.ProviderType.Code Then
                                                    _innerResult = _onlineServiceLimit.SetUsage(0, Base.Enumerators.LimitActionType.NotApplicable, True)
                                                    If _innerResult.Status = ResponseStatus.Success Then
                                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully set Limit {0} for Online Service Service {1} to zero.", _onlineServiceLimit.Name, Key))
                                                    Else
                                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to set Limit {0} for Online Service Service {1} to zero.", _onlineServiceLimit.Name, Key))
                                                        _result.AppendChild(_innerResult)
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    End If
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Skipping Uninstall task for Online Service Service {0}.", Key))
                                End If
                                ' ForceDelete removes the row even when the uninstall failed,
                                ' while DoUninstall needs a successful uninstall. Options that
                                ' skipped the uninstall go straight to the row delete. For
                                ' example, DoUninstall with a failed uninstall returns the
                                ' broker's Result and keeps the row.
                                If DeleteOptions <> Enumerators.DeleteOptionsEnum.DoUninstall OrElse _uninstallSuccess Then
                                    ' Attempt to delete the entry from the database.
                                    _innerResult = OnlineServiceServiceEngine.Delete(Me)
                                    If _innerResult.Status = ResponseStatus.Success Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Online Service Service {0}.", Key))
                                        _result.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                                        _result.SetString(Key)
                                        ' IsDeleted is set only after the database delete
                                        ' succeeds.
                                        MyBase.IsDeleted = True
                                    Else
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Online Service Service {0}.", Key))
                                        _result.SetResponse(ResponseStatus.Failure, 67, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                                    End If
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to uninstall Domain Service {0} from Online Service Id {1}.", Key, Me.OnlineServiceId))
                                    ' On this path _innerResult is still the broker's uninstall
                                    ' Result, because usage is reset only after a successful
                                    ' uninstall.
                                    _result = _innerResult
                                End If
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Online Service Service Bckups for Online Service Id {0}.", Me.OnlineServiceId))
                                ' Reached when a backup could not be deleted; the child failure
                                ' was appended above.
                                _result.SetResponse(ResponseStatus.Failure, 67, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Online Service Service Extensions for Online Service Id {0}.", Me.OnlineServiceId))
                            ' Reached when an extension could not be deleted; the child failure
                            ' was appended above.
                            _result.SetResponse(ResponseStatus.Failure, 67, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                        End If
                    Catch e As Exception
                        ' Any exception during the child deletes, the uninstall, the usage reset
                        ' or the row delete ends in a generic failure carrying the stack trace.
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete Online Service Service {1}.", e.Message, Key))
                        _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        _result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete Online Service Service {0}: {1}.", Key, e.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Online Service Service.", SystemSetting.CurrentLogin.AccountId))
                    _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If
        Return _result
    End Function
#End Region

End Class
