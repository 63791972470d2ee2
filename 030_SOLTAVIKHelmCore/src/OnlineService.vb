Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Holds one online service record and lazily loads its account, package, plan template, services,
''' properties and limits through the engine classes, caching each after the first read. The
''' broker-backed operations (Disable, Execute, RefreshUsage) send their returned results through
''' SetServiceSettings so that settings reported back are stored against the matching services and
''' extensions.
''' </summary>
Public Class OnlineService
    Inherits HelmDataObject
    ''' <summary>
    ''' Passed as the class argument of every Log call in this class, so log lines can be filtered
    ''' by this value.
    ''' </summary>
    Private Const CLASS_NAME As String = "OnlineService"
    ''' <summary>
    ''' Holds -1 for an object not yet stored. The constructor derives IsNew from that value,
    ''' TotalBandwidth and TotalDiskspace skip their lookups while it is -1, and Save overwrites it
    ''' with the integer returned by OnlineServiceEngine.Save. The public property is read-only, but
    ''' the field still changes after a first save.
    ''' </summary>
    Private _onlineServiceId As Int32
    Private _onlineServiceTypeCode As Int32
    Private _name As String
    Private _accountId As Int32
    ''' <summary>
    ''' Compared against Structures.VoidValue.VoidInteger to decide whether a package exists;
    ''' ParentPackage and the SetLimits step in Disable both depend on that check.
    ''' </summary>
    Private _packageId As Int32
    ''' <summary>
    ''' Read only when ParentPackage is Nothing; with a package, ParentPlanTemplate takes the
    ''' template from the package's plan and ignores this id.
    ''' </summary>
    Private _planTemplateId As Int32

    ' Extended Attributes

    Private _onlineServiceType As OnlineServiceType = Nothing
    ''' <summary>
    ''' These caches start as Nothing and are filled on first access by the matching property or
    ''' method. A lookup that leaves a single-object field Nothing (account, package, template,
    ''' type) is simply retried on the next read. The list caches are created before the engine
    ''' fills them, so after the first read they are never Nothing, and later reads reuse the same
    ''' list instance.
    ''' </summary>
    Private _account As Account = Nothing
    Private _services As OnlineServiceServiceList = Nothing
    Private _package As Package = Nothing
    Private _parentTemplate As PlanTemplate = Nothing
    Private _properties As OnlineServicePropertyList = Nothing
    Private _limits As OnlineServiceLimitList = Nothing

    ''' <summary>
    ''' Friend, so only code in this assembly can construct instances; the creation and modification
    ''' dates go straight to the base class.
    ''' </summary>
    Friend Sub New(ByVal OnlineServiceId As Int32, ByVal OnlineServiceTypeCode As Int32, ByVal Name As String, ByVal AccountId As Int32, ByVal PackageId As Int32, ByVal PlanTemplateId As Int32, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        _onlineServiceId = OnlineServiceId
        _onlineServiceTypeCode = OnlineServiceTypeCode
        _name = Name
        _accountId = AccountId
        _packageId = PackageId
        _planTemplateId = PlanTemplateId
        ' IsNew is set only here, from the id. Example: New(-1, ...) gives IsNew True, which makes
        ' Save write through OnlineServiceEngine.Save even while IsDirty is False.
        IsNew = (_onlineServiceId = -1)
    End Sub

#Region "Public Interfaces"

    Public ReadOnly Property OnlineServiceId() As Int32
        Get
            Return _onlineServiceId
        End Get
    End Property

    Public ReadOnly Property AccountId() As Int32
        Get
            Return _accountId
        End Get
    End Property

    Public ReadOnly Property PackageId() As Int32
        Get
            Return _packageId
        End Get
    End Property

    Public ReadOnly Property PlanTemplateId() As Int32
        Get
            Return _planTemplateId
        End Get
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' The assignment takes effect only when the new value differs under a case-sensitive
            ' invariant-culture comparison and the current login passes the "UpdateOnlineService"
            ' check; otherwise it is dropped with no error and IsDirty is left unchanged. The
            ' permission is checked only after the comparison finds a difference. Example: "Alpha"
            ' to "alpha" marks the object dirty, while assigning "Alpha" again does nothing.
            If String.Compare(value, _name, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateOnlineService") Then
                _name = value
                IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property ParentAccount() As Account
        Get
            If _account Is Nothing Then
                ' The account singleton is handed _account to fill; if it leaves the field
                ' Nothing, the next read of ParentAccount asks again.
                AccountEngine.GetInstance().GetAccount(_accountId, _account)
            End If
            Return _account
        End Get
    End Property

    Public ReadOnly Property Services(ByVal IsReset As Boolean) As OnlineServiceServiceList
        Get
            ' IsReset True discards the cached list, so the engine loads a new one for this id.
            ' Otherwise the cached list is returned after Clean is called on it. Every caller
            ' inside this class uses the parameterless form, so within this class the list is
            ' loaded once per object.
            If IsReset = True Then
                _services = Nothing
            End If
            If _services Is Nothing Then
                _services = New OnlineServiceServiceList
                ' The list is created before GetServices fills it, so a failed or empty load still
                ' leaves a non-Nothing list, and later reads do not reload it.
                OnlineServiceServiceEngine.GetServices(_onlineServiceId, _services)
            Else
                _services.Clean()
            End If
            Return _services
        End Get
    End Property

    Public ReadOnly Property Services() As OnlineServiceServiceList
        Get
            Return Me.Services(False)
        End Get
    End Property

    Public ReadOnly Property Extensions() As OnlineServiceServiceExtensionList
        Get
            ' Builds a new flattened list of the extensions under all services, keeping the first
            ' extension seen for each Key so that one reachable through two services appears once.
            ' Nothing is cached, so SetServiceSettings rebuilds this list for every setting it
            ' handles, and GetExtension rebuilds it on each call.
            Dim m_extensions As New OnlineServiceServiceExtensionList
            For Each m_service As OnlineServiceService In Services
                For Each m_extension As OnlineServiceServiceExtension In m_service.Extensions
                    If Not m_extensions.Contains(m_extension.Key) Then
                        m_extensions.Add(m_extension)
                    End If
                Next
            Next
            Return m_extensions
        End Get
    End Property

    Public ReadOnly Property ParentPackage() As Package
        Get
            ' The package is fetched only when PackageId is not the void value; without a package
            ' this stays Nothing on every read, which ParentPlanTemplate and UnassignedResources
            ' use to pick their fallback paths.
            If _package Is Nothing AndAlso PackageId <> Structures.VoidValue.VoidInteger Then
                PackageEngine.GetPackage(_packageId, _package)
            End If
            Return _package
        End Get
    End Property

    Public ReadOnly Property ParentPlanTemplate() As PlanTemplate
        Get
            ' With a package, the template reached through ParentPackage.ParentPlan.ParentTemplate
            ' wins and _planTemplateId is ignored; without one, the template is fetched by
            ' _planTemplateId. Either way the result is cached, so a later package change does not
            ' alter it for this object.
            If _parentTemplate Is Nothing Then
                If ParentPackage IsNot Nothing Then
                    _parentTemplate = ParentPackage.ParentPlan.ParentTemplate
                Else
                    PlanTemplateEngine.GetPlanTemplate(_planTemplateId, _parentTemplate)
                End If
            End If
            Return _parentTemplate
        End Get
    End Property

    Public ReadOnly Property UnassignedExtensions() As ServiceExtensionCollection
        Get
            Dim m_extensions As New ServiceExtensionCollection
            Dim m_onlineServiceService As OnlineServiceService = Nothing
            ' Walks the system-wide service list. Only services that this online service also has
            ' are considered; Contains returns the matching OnlineServiceService through its last
            ' argument, and that entry is what the inner loop checks against.
            For Each m_service As Service In SystemSetting.Services
                If Services.Contains(m_service.ServiceId, m_onlineServiceService) = True Then
                    For Each m_extension As ServiceExtension In m_service.Extensions
                        ' Probes the service's extensions with a key built as
                        ' onlineServiceId|extensionServiceId|serviceId; for online service 12,
                        ' service 3 and extension service 7 the key is "12|7|3". An extension
                        ' whose key is absent is reported as unassigned, so changing the order of
                        ' parts changes which extensions count as assigned.
                        If Not m_onlineServiceService.Extensions.Contains(String.Concat(_onlineServiceId, "|", m_extension.ServiceId, "|", m_service.ServiceId)) = True Then
                            m_extensions.Add(m_extension)
                        End If
                    Next
                End If
            Next
            Return m_extensions
        End Get
    End Property

    Friend ReadOnly Property TotalBandwidth() As Int64
        Get
            Dim m_limit As OnlineServiceLimit = Nothing
            Dim m_bandwidth As Int64 = 0

            ' Reads the MaxTotalBandwidth usage from the unfiltered GetLimits list, not the
            ' filtered Limits list, so the figure is available even when Limits hides that entry.
            ' It returns 0 for an unsaved object (id -1) or when no such limit is found.
            If _onlineServiceId <> -1 Then
                m_limit = GetLimit("MaxTotalBandwidth", Guid.Empty, 0)
                If Not m_limit Is Nothing Then
                    m_bandwidth = m_limit.Usage
                End If
            End If

            Return m_bandwidth
        End Get
    End Property

    Friend ReadOnly Property TotalDiskspace() As Int64
        Get
            Dim m_limit As OnlineServiceLimit = Nothing
            Dim m_diskspace As Int64 = 0

            ' Same rule as TotalBandwidth, applied to MaxTotalDiskspace: 0 for an unsaved object
            ' or a missing limit, otherwise the limit's Usage from the unfiltered list.
            If _onlineServiceId <> -1 Then
                m_limit = GetLimit("MaxTotalDiskspace", Guid.Empty, 0)
                If Not m_limit Is Nothing Then
                    m_diskspace = m_limit.Usage
                End If
            End If

            Return m_diskspace
        End Get
    End Property

    Friend ReadOnly Property Properties() As OnlineServicePropertyList
        Get
            ' Uses the same cache-or-load pattern as Services. GetProperty, SetProperty and Delete
            ' all go through this one list, and SetProperty adds or removes entries so the cache
            ' stays in step with what it stored.
            If _properties Is Nothing Then
                _properties = New OnlineServicePropertyList
                OnlineServicePropertyEngine.GetProperties(_onlineServiceId, _properties)
            Else
                _properties.Clean()
            End If
            Return _properties
        End Get
    End Property

    Public ReadOnly Property OnlineServiceType() As OnlineServiceType
        Get
            ' Loaded by _onlineServiceTypeCode on first read; Disable, Execute's callers and the
            ' date-range usage methods read its Code, so those fail if the type cannot be loaded.
            If _onlineServiceType Is Nothing Then
                OnlineServiceTypeEngine.GetOnlineServiceType(_onlineServiceTypeCode, _onlineServiceType)
            End If
            Return _onlineServiceType
        End Get
    End Property

    Public ReadOnly Property Limits() As OnlineServiceLimitList
        Get
            ' Builds a new, filtered view of the cached limits on each read. Only installed limits
            ' are considered. Per-provider MaxBandwidth and MaxDiskspace limits can be hidden by
            ' the rules below, and the aggregate totals are removed when no per-provider limit
            ' justified them. The cached _limits list itself is never altered here.
            Dim m_limits As New OnlineServiceLimitList
            Dim m_readCAP As Boolean = False
            Dim m_readCPD As Boolean = False
            Dim m_readLimit As Boolean = False
            Dim m_limit As OnlineServiceLimit = Nothing

            ' m_readLimit is set back to True for each installed limit before the checks, so a
            ' limit hidden earlier does not affect the next one; limits that are not installed are
            ' skipped without touching any flag.
            For Each m_limit In GetLimits()
                If m_limit.IsInstalled Then
                    m_readLimit = True
                    If String.Compare(m_limit.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0 OrElse String.Compare(m_limit.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        ' For MaxBandwidth and MaxDiskspace, the first plan-template resource that
                        ' matches the limit's provider guid, provider type code and online service
                        ' type code decides the outcome. If no resource matches, the limit stays
                        ' listed and neither aggregate flag changes. This loop needs
                        ' ParentPlanTemplate to resolve.
                        For Each m_resource As PlanTemplateResource In ParentPlanTemplate.Resources
                            If m_resource.ProviderGuid.CompareTo(m_limit.ProviderGuid) = 0 AndAlso m_resource.Type.Code = m_limit.ProviderType.Code AndAlso m_resource.OnlineServiceType.Code = m_limit.OnlineServiceType.Code Then
                                If String.Compare(m_limit.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    ' m_readCAP becomes True once any matching MaxBandwidth limit
                                    ' has non-zero usage or sits on a resource that collects
                                    ' bandwidth, and it never goes back to False within this read.
                                    If m_limit.Usage <> 0 OrElse (m_resource.IsBandwidthCollected = True AndAlso m_readCAP = False) Then
                                        m_readCAP = True
                                    End If
                                    ' A MaxBandwidth limit is hidden only when its resource does
                                    ' not collect bandwidth and its usage is zero. Example: usage
                                    ' 0 on a resource with IsBandwidthCollected False is dropped;
                                    ' usage 500 on the same resource is kept and also sets
                                    ' m_readCAP.
                                    If m_resource.IsBandwidthCollected = False AndAlso m_limit.Usage = 0 Then
                                        m_readLimit = False
                                    End If
                                ElseIf String.Compare(m_limit.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    ' Mirrors the bandwidth rule for MaxDiskspace using
                                    ' IsDiskspaceCollected and m_readCPD: a zero-usage limit on a
                                    ' resource that does not collect diskspace is hidden, and any
                                    ' other match keeps the limit and sets m_readCPD.
                                    If m_limit.Usage <> 0 OrElse (m_resource.IsDiskspaceCollected = True AndAlso m_readCPD = False) Then
                                        m_readCPD = True
                                    End If
                                    If m_resource.IsDiskspaceCollected = False AndAlso m_limit.Usage = 0 Then
                                        m_readLimit = False
                                    End If
                                End If
                                ' Only the first matching resource is used, so a second resource
                                ' with the same guid and type codes never affects the outcome.
                                Exit For
                            End If
                        Next
                    End If
                    If m_readLimit = True Then
                        m_limits.Add(m_limit)
                    End If
                End If
            Next

            ' The aggregate MaxTotalBandwidth entry is removed from the returned list when no
            ' per-provider bandwidth limit set m_readCAP. For example, a service whose only
            ' MaxBandwidth limit has zero usage on a non-collecting resource shows neither that
            ' limit nor the total. The removal affects only this local list.
            If m_readCAP = False Then
                m_limit = m_limits.Entry(Me, "MaxTotalBandwidth", Guid.Empty, 0, _onlineServiceTypeCode)
                If m_limit IsNot Nothing Then
                    m_limits.Remove(m_limit)
                End If
            End If

            ' Same removal for MaxTotalDiskspace when m_readCPD stayed False.
            If m_readCPD = False Then
                m_limit = m_limits.Entry(Me, "MaxTotalDiskspace", Guid.Empty, 0, _onlineServiceTypeCode)
                If m_limit IsNot Nothing Then
                    m_limits.Remove(m_limit)
                End If
            End If

            Return m_limits
        End Get
    End Property

    Public ReadOnly Property Limit(ByVal LimitName As String, ByVal ProviderGuid As Guid) As OnlineServiceLimit
        Get
            Dim m_providerType As ProviderType = Nothing
            ' The provider type is resolved by the same search order as Execute and
            ' IsLimitReached: each service's own guid first, then that service's extensions,
            ' before moving to the next service.
            If String.Compare(ProviderGuid.ToString(), "00000000-0000-0000-0000-000000000000", True, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                ' Find the Provider Type
                For Each m_service As OnlineServiceService In Services
                    ' When a service's own guid matches, its extensions are not searched. The
                    ' inner Exit For stops at the first matching extension, and the check below
                    ' then ends the service loop.
                    If m_service.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                        m_providerType = m_service.Type
                    Else
                        For Each m_extension As OnlineServiceServiceExtension In m_service.Extensions
                            If m_extension.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                                m_providerType = m_extension.Type
                                Exit For
                            End If
                        Next
                    End If
                    If Not m_providerType Is Nothing Then
                        Exit For
                    End If
                Next
            End If
            ' When nothing matched, ProviderType.None supplies the type code, so the lookup below
            ' still runs.
            If m_providerType Is Nothing Then
                m_providerType = ProviderType.None
            End If

            ' The entry is searched in the filtered Limits list, not GetLimits, so the result
            ' follows the visibility rules in Limits; GetLimit searches the unfiltered list
            ' instead.
            Return Limits.Entry(Me, LimitName, ProviderGuid, m_providerType.Code, _onlineServiceTypeCode)
        End Get
    End Property

    Public ReadOnly Property UnassignedResources() As ResourceCollection
        Get
            Dim m_resources As New ResourceCollection
            Dim m_assigned As Boolean = False
            Dim m_resource As Resource = Nothing

            ' For each template resource, the package's resource with the same provider guid is
            ' used when a package exists and has one; otherwise the template resource stands in.
            For Each m_plantemplateResource As PlanTemplateResource In ParentPlanTemplate.Resources
                m_assigned = False
                If ParentPackage Is Nothing Then
                    m_resource = m_plantemplateResource
                Else
                    m_resource = ParentPackage.Resources.GetByGuid(m_plantemplateResource.ProviderGuid)
                    If m_resource Is Nothing Then
                        m_resource = m_plantemplateResource
                    End If
                End If
                For Each m_service As OnlineServiceService In Services
                    ' A resource counts as assigned only when some service matches all three of
                    ' provider guid, type code and online service type code. Example: a resource
                    ' for guid G with type code 2 is still returned when the only service with
                    ' guid G has type code 3.
                    If m_resource.ProviderGuid.CompareTo(m_service.ProviderGuid) = 0 AndAlso m_resource.Type.Code = m_service.Type.Code AndAlso m_resource.OnlineServiceType.Code = m_service.OnlineServiceType.Code Then
                        m_assigned = True
                        Exit For
                    End If
                Next
                If m_assigned = False Then
                    m_resources.Add(m_resource)
                End If
            Next
            Return m_resources
        End Get
    End Property

    Public Overrides ReadOnly Property CustomTags() As SOLTAVIK.Base.TagTextValueCollection
        Get
            Dim m_tag As SOLTAVIK.Base.TagTextValue
            ' Tags are built only while p_customTags is Nothing. The first login of ParentAccount
            ' supplies the primaryuser tags and SystemSetting.CurrentLogin supplies the
            ' currentuser tags; both are read without checks, so the account needs at least one
            ' login and a current login must be set. Password values pass through
            ' SymmetricEncryptionLib.Decrypt before they are stored in the tag.
            If p_customTags Is Nothing Then
                ' owner
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.primaryuser.password", CoreEngine.SymmetricEncryptionLib.Decrypt(ParentAccount.Logins(0).Password))
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.primaryuser.emailaddress", ParentAccount.Logins(0).EmailAddress)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.primaryuser.firstname", ParentAccount.Logins(0).FirstName)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.primaryuser.lastname", ParentAccount.Logins(0).LastName)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.primaryuser.username", ParentAccount.Logins(0).Name)
                MyBase.CustomTags.Add(m_tag)
                ' currentuser
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.currentuser.password", CoreEngine.SymmetricEncryptionLib.Decrypt(SystemSetting.CurrentLogin.Password))
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.currentuser.emailaddress", SystemSetting.CurrentLogin.EmailAddress)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.currentuser.firstname", SystemSetting.CurrentLogin.FirstName)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.currentuser.lastname", SystemSetting.CurrentLogin.LastName)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.currentuser.username", SystemSetting.CurrentLogin.Name)
                MyBase.CustomTags.Add(m_tag)
                ' legacy owner tags
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.password", CoreEngine.SymmetricEncryptionLib.Decrypt(ParentAccount.Logins(0).Password))
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.emailaddress", ParentAccount.Logins(0).EmailAddress)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.firstname", ParentAccount.Logins(0).FirstName)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.lastname", ParentAccount.Logins(0).LastName)
                MyBase.CustomTags.Add(m_tag)
                m_tag = New SOLTAVIK.Base.TagTextValue("owner.username", ParentAccount.Logins(0).Name)
                MyBase.CustomTags.Add(m_tag)
            End If

            Return MyBase.CustomTags
        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' The id as text, so an unsaved object has the key "-1"; SetServiceSettings and
            ' RefreshUsage print this value in their log lines.
            Return Me._onlineServiceId.ToString
        End Get
    End Property

    Public Function ExecuteProvisioningMethods() As Result
        ' Runs the plan template's methods against this object with Nothing as the third argument;
        ' this requires ParentPlanTemplate to resolve.
        Return OnlineServiceEngine.ExecuteProvisionMethods(Me, ParentPlanTemplate.Methods, Nothing)
    End Function

    Friend Function Disable() As Result
        ' Sends one "Suspend" broker task per service in a single batch. If the batch succeeds,
        ' returned settings are stored through SetServiceSettings, but the outcome of that step is
        ' only logged and does not change the success response. If the batch fails, the broker
        ' result is attached as a child of the error. Any exception becomes a Generic error.
        Dim m_disable As Result = New Result
        Dim m_result As Result = Nothing
        Dim m_task As Task = Nothing
        Dim m_taskCollection As New TaskCollection
        Dim m_parameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Disable", String.Format("Attempting to Disable Online Service Id {0}.", Me.OnlineServiceId))
        Try
            For Each m_service As OnlineServiceService In Services
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Disable", String.Format("Creating Suspend task for Service Id {0}.", m_service.ServiceId))
                ' The type is the same for every iteration, so either every task gets its own
                ' DomainName parameter collection or every task gets Nothing for parameters.
                If Me.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN Then
                    m_parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                    m_parameters.Add("DomainName", Name)
                End If
                ' Task ids are the 1-based position in the batch as text ("1", "2", ...); the same
                ' numbering is used by every method here that builds a TaskCollection.
                m_task = New Task(CStr(m_taskCollection.Count + 1), "Suspend", m_service, m_parameters, OnlineServiceServiceEngine.GetPublicProperties(m_service, Services))
                m_task.SetOnlineService(Me)
                ' Package limits are attached only when a package id is set, so Suspend tasks for
                ' a service without a package carry no limits.
                If Me.PackageId <> Structures.VoidValue.VoidInteger Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Disable", "Setting Limits for Suspend task.")
                    m_task.SetLimits(ParentPackage.GetLimits)
                End If
                m_taskCollection.Add(m_task)
            Next

            m_result = CoreEngine.GetInstance.ExecuteBrokerTasks(m_taskCollection)

            If m_result.Status = ResponseStatus.Success Then
                If SetServiceSettings(m_result) = True Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Disable", String.Format("Successfully Updated Online Service Service Settings for the Execution of command {0} against Online Service Id: {1}.", "Disable", OnlineServiceId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Disable", String.Format("Failed to Update Online Service Service Settings for the Execution of command {0} against Online Service Id: {1}.", "Disable", OnlineServiceId))
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Disable", String.Format("Successfully suspended Online Service Id {0}.", OnlineServiceId))
                m_disable.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Disable", String.Format("Failed to suspend Online Service Id {0}.", OnlineServiceId))
                m_disable.SetResponse(ResponseStatus.Error, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                ' The broker result is attached so the caller can see the underlying failure
                ' beneath the generic Disable error.
                m_disable.AppendChild(m_result)
            End If
        Catch _exception As Exception
            ' Only the message goes to the log; the stack trace is returned in AdvancedErrors, and
            ' the response carries the Generic code 1.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Disable", String.Format("The exception {0} occurred while attempting to disable an Online Service.", _exception.Message))
            m_disable.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            m_disable.AdvancedErrors = String.Format("The following exception occurred while attempting to disable an Online Service: {0}", _exception.StackTrace)
        End Try

        Return m_disable
    End Function

    Friend Function SetServiceSettings(ByRef ResultRef As Result) As Boolean
        ' Walks a result tree and stores every non-empty setting it reports against the service or
        ' extension named by the result's Key. It returns True only when this node and all its
        ' descendants count as successful. A node with no setting collection counts as successful,
        ' and a node with settings counts as successful once any one of them is saved. Any
        ' exception, including a malformed key, makes the whole call return False.
        Dim m_return As Boolean = False
        Dim m_subParts() As String
        Dim m_subResult As Result = Nothing
        Dim m_resultSettings As NameValueBaseCollection = Nothing
        Dim m_onlineServiceServiceSetting As OnlineServiceServiceSetting = Nothing
        Dim m_result As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetServiceSettings", String.Format("Attempting to set the Service Settings for the Online Service {0}.", Key))
        Try
            ' "Settings" is read first, and "DomainSettings" only when that is missing. A node
            ' with neither counts as successful, and its children are still processed.
            m_resultSettings = ResultRef.GetResult("Settings")
            If m_resultSettings Is Nothing Then
                m_resultSettings = ResultRef.GetResult("DomainSettings")
            End If
            If m_resultSettings Is Nothing Then
                m_return = True
            Else
                For Each m_resultSetting As NameValueBase In m_resultSettings
                    ' Empty values are skipped, so an empty value returned by a provider leaves
                    ' any stored setting unchanged.
                    If m_resultSetting.Value.Length <> 0 Then
                        ' Dispatches on the Key prefix. The four prefixes cannot shadow one
                        ' another: "oss-ext:" does not start with "oss:" and "s-ext:" does not
                        ' start with "s:", so the order of the branches does not matter. A Key
                        ' with none of these prefixes is ignored, and m_return for this node keeps
                        ' its previous value.
                        If ResultRef.Key.StartsWith("oss:") = True Then
                            Dim m_onlineServiceService As OnlineServiceService = Nothing
                            ' "oss:12|3" becomes "12|3" after Substring(4) and splits into online
                            ' service 12 and service 3. Integer.Parse throws on a non-numeric
                            ' part, and the Catch below then turns the whole call into False.
                            m_subParts = ResultRef.Key.Substring(4).Split(CChar("|"))
                            If Services.Contains(Integer.Parse(m_subParts(0)), Integer.Parse(m_subParts(1)), m_onlineServiceService) = True Then
                                ' An existing setting is updated in place and saved. Otherwise one
                                ' is created through the engine and added to the service's
                                ' Settings only if creation succeeded, so the in-memory list never
                                ' holds a setting that failed to store.
                                If m_onlineServiceService.Settings.Contains(m_onlineServiceService.OnlineServiceId, m_onlineServiceService.ServiceId, Structures.VoidValue.VoidInteger, m_resultSetting.Name, m_onlineServiceServiceSetting) Then
                                    m_onlineServiceServiceSetting.SettingValue = m_resultSetting.Value
                                    m_result = m_onlineServiceServiceSetting.Save
                                Else
                                    m_result = OnlineServiceServiceSettingEngine.Create(m_onlineServiceService.OnlineServiceId, m_onlineServiceService.ServiceId, Structures.VoidValue.VoidInteger, m_resultSetting.Name, m_resultSetting.Value, m_onlineServiceServiceSetting)
                                    If m_result.Status = ResponseStatus.Success Then
                                        m_onlineServiceService.Settings.Add(m_onlineServiceServiceSetting)
                                    End If
                                End If
                                ' Once any setting at this node is saved, m_return stays True even
                                ' if later settings fail; if none is saved, the node reports
                                ' False.
                                If m_result.Status = ResponseStatus.Success Then
                                    m_return = True
                                End If
                            End If
                        ElseIf ResultRef.Key.StartsWith("s:") = True Then
                            Dim m_onlineServiceService As OnlineServiceService = Nothing
                            ' The "s:" form carries only a service id, and this object's
                            ' OnlineServiceId fills the online service part. Example: "s:3" gives
                            ' 3 after Substring(2).
                            If Services.Contains(OnlineServiceId, Integer.Parse(ResultRef.Key.Substring(2)), m_onlineServiceService) = True Then
                                If m_onlineServiceService.Settings.Contains(m_onlineServiceService.OnlineServiceId, m_onlineServiceService.ServiceId, Structures.VoidValue.VoidInteger, m_resultSetting.Name, m_onlineServiceServiceSetting) Then
                                    m_onlineServiceServiceSetting.SettingValue = m_resultSetting.Value
                                    m_result = m_onlineServiceServiceSetting.Save
                                Else
                                    m_result = OnlineServiceServiceSettingEngine.Create(m_onlineServiceService.OnlineServiceId, m_onlineServiceService.ServiceId, Structures.VoidValue.VoidInteger, m_resultSetting.Name, m_resultSetting.Value, m_onlineServiceServiceSetting)
                                    If m_result.Status = ResponseStatus.Success Then
                                        m_onlineServiceService.Settings.Add(m_onlineServiceServiceSetting)
                                    End If
                                End If
                                If m_result.Status = ResponseStatus.Success Then
                                    m_return = True
                                End If
                            End If
                        ElseIf ResultRef.Key.StartsWith("oss-ext:") = True Then
                            Dim m_onlineServiceServiceExtension As OnlineServiceServiceExtension = Nothing
                            ' "oss-ext:12|3|7" becomes "12|3|7" after Substring(8), and the three
                            ' ids are passed in that order to Extensions.Contains.
                            m_subParts = ResultRef.Key.Substring(8).Split(CChar("|"))
                            If Extensions.Contains(Integer.Parse(m_subParts(0)), Integer.Parse(m_subParts(1)), Integer.Parse(m_subParts(2)), m_onlineServiceServiceExtension) = True Then
                                ' Extension settings are keyed by online service id, the parent
                                ' service's id and the extension's own service id, matching the
                                ' arguments given to Create below.
                                If m_onlineServiceServiceExtension.Settings.Contains(m_onlineServiceServiceExtension.OnlineServiceId, m_onlineServiceServiceExtension.Parent.ServiceId, m_onlineServiceServiceExtension.ServiceId, m_resultSetting.Name, m_onlineServiceServiceSetting) Then
                                    m_onlineServiceServiceSetting.SettingValue = m_resultSetting.Value
                                    m_result = m_onlineServiceServiceSetting.Save
                                Else
                                    m_result = OnlineServiceServiceSettingEngine.Create(m_onlineServiceServiceExtension.OnlineServiceId, m_onlineServiceServiceExtension.Parent.ServiceId, m_onlineServiceServiceExtension.ServiceId, m_resultSetting.Name, m_resultSetting.Value, m_onlineServiceServiceSetting)
                                    If m_result.Status = ResponseStatus.Success Then
                                        m_onlineServiceServiceExtension.Settings.Add(m_onlineServiceServiceSetting)
                                    End If
                                End If
                                If m_result.Status = ResponseStatus.Success Then
                                    m_return = True
                                End If
                            End If
                        ElseIf ResultRef.Key.StartsWith("s-ext:") = True Then
                            Dim m_onlineServiceServiceExtension As OnlineServiceServiceExtension = Nothing
                            ' "s-ext:3|7" becomes "3|7" after Substring(6); this object's
                            ' OnlineServiceId is placed in front, so the lookup matches the
                            ' "oss-ext:" form with the first part taken from this object.
                            m_subParts = ResultRef.Key.Substring(6).Split(CChar("|"))
                            If Extensions.Contains(Me.OnlineServiceId, Integer.Parse(m_subParts(0)), Integer.Parse(m_subParts(1)), m_onlineServiceServiceExtension) = True Then
                                If m_onlineServiceServiceExtension.Settings.Contains(m_onlineServiceServiceExtension.OnlineServiceId, m_onlineServiceServiceExtension.Parent.ServiceId, m_onlineServiceServiceExtension.ServiceId, m_resultSetting.Name, m_onlineServiceServiceSetting) Then
                                    m_onlineServiceServiceSetting.SettingValue = m_resultSetting.Value
                                    m_result = m_onlineServiceServiceSetting.Save
                                Else
                                    m_result = OnlineServiceServiceSettingEngine.Create(m_onlineServiceServiceExtension.OnlineServiceId, m_onlineServiceServiceExtension.Parent.ServiceId, m_onlineServiceServiceExtension.ServiceId, m_resultSetting.Name, m_resultSetting.Value, m_onlineServiceServiceSetting)
                                    If m_result.Status = ResponseStatus.Success Then
                                        m_onlineServiceServiceExtension.Settings.Add(m_onlineServiceServiceSetting)
                                    End If
                                End If
                                If m_result.Status = ResponseStatus.Success Then
                                    m_return = True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' ResetPointer rewinds the child iteration before NextChild is called. The recursive
            ' call sits on the left of AndAlso, so every child is still processed after a failure;
            ' with the operands swapped, the remaining children would be skipped once m_return
            ' became False.
            ResultRef.ResetPointer()
            Do
                m_subResult = ResultRef.NextChild
                If m_subResult IsNot Nothing Then
                    m_return = SetServiceSettings(m_subResult) AndAlso m_return
                End If
            Loop Until m_subResult Is Nothing
        Catch _exception As Exception
            ' An exception ends the walk, so children after the failing point are not processed,
            ' and False is returned.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetServiceSettings", String.Format("The exception {0} occurred while attempting to apply the Online Service Service Settings.", _exception.Message))
            m_return = False
        End Try

        Return m_return
    End Function

    Public Function GetDiskspace() As Result
        ' Asks the providers for current diskspace figures: one "DiskSpaceUsage" task for each
        ' service that collects diskspace. The tasks and this object are handed to
        ' OnlineServiceEngine.GetDiskspace, which produces the result.
        Dim m_parameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing
        Dim m_task As Task = Nothing
        Dim m_taskCollection As New TaskCollection

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Attempting to retrieve the Diskspace in real-time for Online Service Id {0}.", OnlineServiceId))
        For Each m_service As OnlineServiceService In Services
            If m_service.IsDiskspaceCollected = True Then
                m_parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                ' Public properties are built from m_service.Parent.Services here, whereas Disable
                ' and RefreshUsage pass this object's Services.
                m_task = New Task(CStr(m_taskCollection.Count + 1), "DiskSpaceUsage", m_service, m_parameters, OnlineServiceServiceEngine.GetPublicProperties(m_service, m_service.Parent.Services))
                m_task.SetOnlineService(Me)
                m_taskCollection.Add(m_task)
            End If
        Next
        ' The collection is passed even when it is empty, that is, when no service collects
        ' diskspace.
        Return OnlineServiceEngine.GetDiskspace(Me, m_taskCollection)
    End Function

    Public Function GetDiskspace(ByVal StartDate As Date, ByVal EndDate As Date, ByRef DiskspaceDocument As Xml.XmlDocument) As Result
        ' Forwards Nothing as the type, so the date-range overload passes the void value in place
        ' of a type code.
        Return GetDiskspace(StartDate, EndDate, Nothing, DiskspaceDocument)
    End Function

    Public Function GetDiskspace(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Type As ProviderType, ByRef DiskspaceDocument As Xml.XmlDocument) As Result
        Dim m_diskspace As Result = Nothing
        Dim m_type As Int32 = Structures.VoidValue.VoidInteger

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Attempting to retrieve the Diskspace for Online Service Id {0}.", OnlineServiceId))
        Try
            ' Equal start and end dates are accepted; only a start later than the end is rejected,
            ' with error 27 carrying a "domainname=" token built from Name.
            If StartDate.Ticks > EndDate.Ticks Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Unable to retrieve the Diskspace for Online Service Id {0} as the specified Start Date is later than the End Date.", OnlineServiceId))
                m_diskspace = New Result
                m_diskspace.SetResponse(ResponseStatus.Error, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", "domainname=" & Name)
            Else
                ' With no Type, m_type keeps Structures.VoidValue.VoidInteger and that value is
                ' passed to the engine as the type code.
                If Type IsNot Nothing Then
                    m_type = Type.Code
                End If
                ' The engine fills DiskspaceDocument through the ByRef argument; this method only
                ' logs the outcome and returns the engine's result unchanged.
                m_diskspace = OnlineServiceEngine.GetDiskspace(StartDate, EndDate, OnlineServiceId, m_type, Me.OnlineServiceType.Code, DiskspaceDocument)
                If m_diskspace.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Successfully retrieved the Diskspace for Online Service Id {0} (Start Date: {1}, End Date : {2}).", OnlineServiceId, StartDate.Ticks, EndDate.Ticks))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Failed to retrieve the Diskspace for Online Service Id {0} (Start Date: {1}, End Date : {2}).", OnlineServiceId, StartDate.Ticks, EndDate.Ticks))
                End If
            End If
        Catch _exception As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("The exception {0} occurred while attempting to retrieve the Online Service Diskspace usage.", _exception.Message))
            m_diskspace = New Result
            m_diskspace.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            m_diskspace.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Online Service Diskspace usage: {0}", _exception.StackTrace)
        End Try

        Return m_diskspace
    End Function

    Public Function GetBandwidth() As Result
        Dim m_parameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing
        Dim m_result As Result = Nothing
        Dim m_task As Task = Nothing
        Dim m_taskCollection As New TaskCollection

        ' For each service that collects bandwidth, the date of its latest bandwidth retrieval is
        ' fetched first and passed to the task as LastBandwidthRetrievalDate. A service whose date
        ' lookup fails is logged and left out instead of failing the whole call.
        For Each m_service As OnlineServiceService In Services
            If m_service.IsBandwidthCollected = True Then
                m_parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                m_result = ServiceEngine.GetLatestBandwidthRetrievalDate(OnlineServiceId, m_service.ServiceId)
                If m_result.Status = ResponseStatus.Success Then
                    m_parameters.Add("LastBandwidthRetrievalDate", m_result.GetString)
                    m_task = New Task(CStr(m_taskCollection.Count + 1), "BandwidthUsage", m_service, m_parameters, OnlineServiceServiceEngine.GetPublicProperties(m_service, m_service.Parent.Services))
                    m_task.SetOnlineService(Me)
                    m_taskCollection.Add(m_task)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", String.Format("Failed to retrieve latest Bandwidth retrieval for Service Id {0}.", m_service.ServiceId))
                End If
            End If
        Next
        ' As with diskspace, an empty collection is still handed to the engine when no service
        ' qualifies.
        Return OnlineServiceEngine.GetBandWidth(Me, m_taskCollection)
    End Function

    Public Function GetBandwidth(ByVal StartDate As Date, ByVal EndDate As Date, ByRef BandwidthDocumentRef As Xml.XmlDocument) As Result
        ' Forwards Nothing as the type, which the next overload turns into the void type code.
        Return GetBandwidth(StartDate, EndDate, Nothing, BandwidthDocumentRef)
    End Function

    Public Function GetBandwidth(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Type As ProviderType, ByRef BandwidthDocument As Xml.XmlDocument) As Result
        Dim m_bandwidth As Result = Nothing
        Dim m_type As Int32 = Structures.VoidValue.VoidInteger

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Attempting to retrieve the Bandwidth for Online Service Id {0}.", OnlineServiceId))
        Try
            ' Uses the same date rule as the diskspace overload: equal dates pass, and a reversed
            ' range yields error 28 with a "domainname=" token.
            If StartDate.Ticks > EndDate.Ticks Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Unable to retrieve the Bandwidth for Online Service Id {0} as the specified Start Date is later than the End Date.", OnlineServiceId))
                m_bandwidth = New Result
                m_bandwidth.SetResponse(ResponseStatus.Error, 28, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", "domainname=" & Name)
            Else
                If Type IsNot Nothing Then
                    m_type = Type.Code
                End If
                m_bandwidth = OnlineServiceEngine.GetBandWidth(StartDate, EndDate, OnlineServiceId, m_type, Me.OnlineServiceType.Code, BandwidthDocument)
                If m_bandwidth.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Successfully retrieved the Bandwidth for Online Service Id {0} (Start Date: {1}, End Date : {2}).", OnlineServiceId, StartDate.Ticks, EndDate.Ticks))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Failed to retrieve the Bandwidth for Online Service Id {0} (Start Date: {1}, End Date : {2}).", OnlineServiceId, StartDate.Ticks, EndDate.Ticks))
                End If
            End If
        Catch _exception As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("The exception {0} occurred while attempting to retrieve the Online Service Bandwidth.", _exception.Message))
            m_bandwidth = New Result
            m_bandwidth.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            m_bandwidth.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Online Service Bandwidth: {0}", _exception.StackTrace)
        End Try

        Return m_bandwidth
    End Function

    Public Overridable Function Execute(ByVal ProviderGuid As Guid, ByVal MethodName As String) As Result
        ' Supplies an empty parameter collection, so the full overload never receives Nothing from
        ' this path.
        Return Execute(ProviderGuid, MethodName, New SOLTAVIK.Base.ParameterPropertyCollection)
    End Function

    Public Overridable Function Execute(ByVal ProviderGuid As Guid, ByVal MethodName As String, ByVal Parameters As SOLTAVIK.Base.ParameterPropertyCollection) As Result
        ' Runs a named method on the first service or extension whose provider guid matches. The
        ' licence check comes first, and when it does not succeed, its result is returned as is
        ' and nothing runs. After a successful run, returned settings are stored, but the outcome
        ' of that step is only logged. Exceptions become a Generic error.
        Dim m_executed As Boolean = False
        Dim m_result As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Attempting to execute method {0} against Online Service Id {1}.", MethodName, OnlineServiceId))
        m_result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
        If m_result.Status = ResponseStatus.Success Then
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Searching for Service using Guid {0}.", ProviderGuid.ToString.ToUpper))
                ' Each service's own guid is checked before its extensions, and a service's
                ' extensions are searched before the next service. Example: if service A comes
                ' first and one of its extensions has guid G while service B also has G, the
                ' extension under A runs.
                For Each m_service As OnlineServiceService In Services
                    If m_service.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "Found Service matching Service.")
                        m_result = m_service.Execute(MethodName, Parameters)
                        m_executed = True
                        Exit For
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Searching for Service Extensions of Service Id {0} using Guid {1}.", m_service.ServiceId, ProviderGuid.ToString.ToUpper))
                        For Each m_serviceExtension As OnlineServiceServiceExtension In m_service.Extensions
                            If m_serviceExtension.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "Found Service matching Service Extension.")
                                m_result = m_serviceExtension.Execute(MethodName, Parameters)
                                m_executed = True
                                Exit For
                            End If
                        Next
                        ' m_executed carries the inner match out, because the inner Exit For
                        ' leaves only the extension loop.
                        If m_executed = True Then
                            Exit For
                        End If
                    End If
                Next
                If m_executed = True Then
                    If m_result.Status = ResponseStatus.Success Then
                        If SetServiceSettings(m_result) = True Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Successfully Updated Online Service Service Settings for the Execution of command {0} against Online Service Id: {1}.", MethodName, OnlineServiceId))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Failed to Update Online Service Service Settings for the Execution of command {0} against Online Service Id: {1}.", MethodName, OnlineServiceId))
                        End If
                    End If
                Else
                    ' No match gives error 20 with tokens in the "name=value" form joined by "|":
                    ' methodname and domainname.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("No match could be found for Guid {0} to execute method {1}.", ProviderGuid.ToString.ToUpper, MethodName))
                    m_result = New Result
                    m_result.SetResponse(ResponseStatus.Error, 20, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", "methodname=" & MethodName & "|domainname=" & Name)
                End If
            Catch _exception As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The exception {0} occurred while attempting to execute a Method.", _exception.Message))
                m_result = New Result
                m_result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                m_result.AdvancedErrors = String.Format("The following exception occurred while attempting to execute a Method: {0}", _exception.StackTrace)
            End Try
        End If

        Return m_result
    End Function

    Public Overridable Function IsLimitReached(ByVal ProviderGuid As Guid, ByVal LimitName As String) As Boolean
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsLimitReached", String.Format("Searching for Service using Guid {0}.", ProviderGuid.ToString.ToUpper))
        ' Uses the same search order as Execute and delegates to the first match. When no service
        ' or extension has the guid, it returns True, so callers treat an unknown provider guid as
        ' a limit already reached.
        For Each m_service As OnlineServiceService In Services
            If m_service.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsLimitReached", "Found Service matching Service.")
                Return m_service.IsLimitReached(LimitName)
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsLimitReached", String.Format("Searching for Service Extensions of Service Id {0} using Guid {1}.", m_service.ServiceId, ProviderGuid.ToString.ToUpper))
                For Each m_serviceExtension As OnlineServiceServiceExtension In m_service.Extensions
                    If m_serviceExtension.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsLimitReached", "Found Service matching Service Extension.")
                        Return m_serviceExtension.IsLimitReached(LimitName)
                    End If
                Next
            End If
        Next
        Return True
    End Function

    Public Overridable Function RefreshUsage() As Result
        ' The parameterless form always asks the providers for current figures.
        Return RefreshUsage(True)
    End Function

    Public Overridable Function RefreshUsage(ByVal IsRealTime As Boolean) As Result
        ' Refreshes limit usage in stages. With IsRealTime, providers on reachable servers are
        ' asked for their limits through "GetLimits" tasks, and the results are stored. In every
        ' permitted call, bandwidth usage is then recalculated over the configured window, and
        ' diskspace usage is recalculated too. Failures from each stage are collected as children,
        ' and AllStatus decides the final response. A demo login is refused before the permission
        ' check.
        Dim _return As Result = New Result
        Dim m_result As Result = Nothing
        Dim m_subResult As Result = Nothing
        Dim m_task As Task = Nothing
        Dim m_taskCollection As New TaskCollection
        Dim m_parameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing
        Dim m_calculatedServers As New List(Of Int32)
        ' Read from configuration with Rolling as the default. Only the Rolling and Monthly cases
        ' are handled below; any other value leaves m_result as it was when the bandwidth step
        ' ends.
        Dim m_bandwidthCalculation As BandwidthCalculationEnum = CByte(SystemSetting.GetConfigurationSetting("system", "BandwidthCalculation", CByte(BandwidthCalculationEnum.Rolling)))
        ' The fixed end of both bandwidth windows, built from Date.Today.
        Dim m_enddate As Date = Date.Today.Add(New TimeSpan(863990000000))
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("Attempting to refresh the Domain Limit {0}.", Key))

        If CoreEngine.GetInstance.IsCurrentLoginDemo() Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", "The current Login is for Demonstration only. Online Service Limits cannot be refreshed.")
            _return.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") = True Then
                Try
                    If IsRealTime = True Then
                        For Each m_service As OnlineServiceService In Services
                            ' A server already in m_calculatedServers is not checked again;
                            ' otherwise Server.CheckAvailability is given the list. When a server
                            ' is unavailable, an error 81 child naming the server's friendly name
                            ' and communication IP is added, that service and its extensions get
                            ' no tasks, and the loop moves on.
                            If m_calculatedServers.Contains(m_service.ServerId) OrElse Server.CheckAvailability(m_service.ServerId, m_calculatedServers) = True Then
                                ' m_parameters is never assigned in this method, so every
                                ' GetLimits task gets Nothing. Each service adds one task plus one
                                ' per extension; two services with one extension each yield ids
                                ' "1" to "4".
                                m_task = New Task(CStr(m_taskCollection.Count + 1), "GetLimits", m_service, m_parameters, OnlineServiceServiceEngine.GetPublicProperties(m_service, Services))
                                m_task.SetOnlineService(Me)
                                m_taskCollection.Add(m_task)
                                For Each m_extension As OnlineServiceServiceExtension In m_service.Extensions
                                    m_task = New Task(CStr(m_taskCollection.Count + 1), "GetLimits", m_extension, m_parameters, OnlineServiceServiceEngine.GetPublicProperties(m_extension, Services))
                                    m_task.SetOnlineService(Me)
                                    m_taskCollection.Add(m_task)
                                Next
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("The Server Id {0} is not available so the usage against Online Service Service {1} cannot be refreshed.", m_service.ServerId, m_service.Key))
                                m_result = New Result
                                m_result.SetResponse(ResponseStatus.Error, 81, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", "friendlyname=" & m_service.ParentServer.FriendlyName & "|ipaddress=" & m_service.ParentServer.CommunicationIp)
                                _return.AppendChild(m_result)
                            End If
                        Next
                        ' The success response set here is later overwritten by the final status
                        ' check, because the bandwidth and diskspace recalculations still run.
                        If m_taskCollection.Count = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("There are no Limits to refresh for an Online Service {0}.", Key))
                            _return.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                        Else
                            m_result = CoreEngine.GetInstance.ExecuteBrokerTasks(m_taskCollection)
                            If m_result.Status = ResponseStatus.Success Then
                                If SetServiceSettings(m_result) = True Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("Successfully Updated Online Service Service Settings for the Execution of command {0} against Online Service {1}.", "RefreshUsage", Key))
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("Failed to Update Online Service Service Settings for the Execution of command {0} against Online Service {1}.", "RefreshUsage", Key))
                                End If
                                ' The limits are updated from the broker result, the task list and
                                ' the current cached limits, and that update's result is kept as a
                                ' child, so its errors reach AllStatus.
                                _return.AppendChild(OnlineServiceEngine.SetLimits(Me, Services, m_result, m_taskCollection, GetLimits, False))
                            Else
                                _return.AppendChild(m_result)
                            End If
                        End If
                    End If
                    ' Now Calculate Bandwidth Usage from imported Details for the Online Service
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("Recalculating the Bandwidth Limit Usage for Online Service {0}.", Key))
                    ' Rolling covers the 30 days ending at m_enddate. Monthly starts at midnight
                    ' on the first day of m_enddate's month; if today is the 17th, that is 16 days
                    ' before today.
                    Select Case m_bandwidthCalculation
                        Case BandwidthCalculationEnum.Rolling
                            m_result = OnlineServiceEngine.UpdateBandwidthUsage(Me, m_enddate.AddDays(-30), m_enddate, False)
                        Case BandwidthCalculationEnum.Monthly
                            m_result = OnlineServiceEngine.UpdateBandwidthUsage(Me, New Date(m_enddate.Year, m_enddate.Month, 1, 0, 0, 0), m_enddate, False)
                    End Select

                    ' Only Error results are attached, so other non-success statuses from the
                    ' recalculations do not affect the final status.
                    If m_result.Status = ResponseStatus.Error Then
                        _return.AppendChild(m_result)
                    End If
                    ' Now Calculate Diskspace Usage from imported Details for the Online Service
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("Recalculating the Diskspace Limit Usage for Online Service {0}.", Key))
                    m_result = OnlineServiceEngine.UpdateDiskspaceUsage(Me, False)
                    If m_result.Status = ResponseStatus.Error Then
                        _return.AppendChild(m_result)
                    End If
                    ' AllStatus on _return decides the outcome after all stages; success resets
                    ' the response to code 12, otherwise code 70 is set.
                    If _return.AllStatus = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("Successfully refreshed via the Broker for Online Service {0}.", Key))
                        _return.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("Failed to refreshed via the Broker for Online Service {0}.", Key))
                        _return.SetResponse(ResponseStatus.Error, 70, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                    End If
                Catch _exception As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("The exception {0} occurred while attempting to refresh Limit Usage figures for Online Service {1}.", _exception.Message, Key))
                    _return.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _return.AdvancedErrors = String.Format("The following exception occurred while attempting to refresh Limit Usage figures for Online Service {0}: {1}.", Key, _exception.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", String.Format("The Account Id: {0} has insufficient permissions to refresh the Online Service's Limits.", SystemSetting.CurrentLogin.AccountId))
                _return.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return _return
    End Function
    ''' <summary>
    ''' Gets the OSS Extension which matches the Provider Guid requested.
    ''' </summary>
    ''' <param name="ExtensionGuid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExtension(ByVal ExtensionGuid As String) As OnlineServiceServiceExtension
        ' The ProviderGuid filter is applied to a freshly built Extensions list. Only a single
        ' match is returned; zero or several matches give Nothing.
        Dim m_serviceExtension As OnlineServiceServiceExtension = Nothing
        Dim m_filter As New HelmCollectionFilter
        Dim m_serviceExtensions As New HelmObjectList(Of OnlineServiceServiceExtension)
        m_filter.Criteria.Add(New HelmCollectionFilterCriteria("ProviderGuid", FilterOperators.Equal, ExtensionGuid))
        Extensions.Filter(m_filter, m_serviceExtensions)
        If m_serviceExtensions.Count = 1 Then
            m_serviceExtension = m_serviceExtensions(0)
        End If
        Return m_serviceExtension
    End Function

    Friend Function GetLimit(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Int32) As OnlineServiceLimit
        ' Searches the unfiltered GetLimits list, unlike the Limit property, and supplies this
        ' object's online service type code.
        Return GetLimits.Entry(Me, LimitName, ProviderGuid, ProviderTypeCode, _onlineServiceTypeCode)
    End Function

    Friend Function GetLimit(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Int32, ByVal OnlineServiceTypeCode As Int32) As OnlineServiceLimit
        ' Lets the caller look up a limit under a different online service type code than this
        ' object's.
        Return GetLimits.Entry(Me, LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode)
    End Function

    Friend Function GetLimits() As OnlineServiceLimitList
        ' The list is created before the engine fills it and is cached after that; later calls
        ' return the same instance after Clean. Limits, TotalBandwidth, TotalDiskspace,
        ' RefreshUsage and Delete all read through this method.
        If _limits Is Nothing Then
            _limits = New OnlineServiceLimitList
            OnlineServiceLimitEngine.GetLimits(Me, _limits)
        Else
            _limits.Clean()
        End If
        Return _limits
    End Function

    Public Function GetService(ByVal ServiceGuid As String) As OnlineServiceService
        Dim m_service As OnlineServiceService = Nothing
        ' Uses the same exactly-one rule as GetExtension, filtering Services on ProviderGuid: no
        ' match or several matches return Nothing.
        Dim m_filter As New HelmCollectionFilter
        Dim m_services As New OnlineServiceServiceList
        m_filter.Criteria.Add(New HelmCollectionFilterCriteria("ProviderGuid", FilterOperators.Equal, ServiceGuid))
        Services.Filter(m_filter, m_services)
        If m_services.Count = 1 Then
            m_service = m_services(0)
        End If
        Return m_service
    End Function

    Public Function GetProperty(ByVal PropertyName As String) As OnlineServiceProperty
        ' Looks the name up in the cached Properties list for this id; SetProperty treats a
        ' Nothing result as an absent property.
        Return Properties.Entry(PropertyName, _onlineServiceId)
    End Function

    Public Function SetProperty(ByVal PropertyName As String, ByVal PropertyType As SOLTAVIK.Base.Enumerators.DataTypeEnum, ByVal PropertyValue As String) As Result
        ' Chooses an action from whether the property exists and whether the value is empty:
        ' create when it is absent and the value is non-empty, save when it exists and the value
        ' is non-empty, delete when it exists and the value is empty. When it is absent and the
        ' value is empty, nothing is stored. The cached Properties list is updated only after a
        ' successful create or delete.
        Dim _return As Result = New Result
        Dim m_result As Result = Nothing
        Dim m_onlineServiceProperty As OnlineServiceProperty = Nothing
        Dim m_update As Boolean = True

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Attempting to set Online Service Property {0} for Online Service Id {1}.", PropertyName, _onlineServiceId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", "The current Login is for Demonstration only. A Online Service Property cannot be set.")
            _return.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") = True Then
                Try
                    m_onlineServiceProperty = GetProperty(PropertyName)
                    If m_onlineServiceProperty Is Nothing Then
                        ' PropertyValue must not be Nothing, because Length is read directly; a
                        ' Nothing value ends in the Catch below as a Generic error.
                        If PropertyValue.Length > 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Attempting to create Online Service Property {0} for Online Service Id {1}.", PropertyName, _onlineServiceId))
                            m_result = OnlineServicePropertyEngine.Create(PropertyName, PropertyType, PropertyValue, _onlineServiceId, m_onlineServiceProperty)
                            If m_result.Status = ResponseStatus.Success Then
                                Properties.Add(m_onlineServiceProperty)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Attempting to create Online Service Property {0} with no value, no data will be saved.", PropertyName))
                            ' With m_update False, the check below reports error 15 even though
                            ' nothing failed, and there is no child because m_result is still
                            ' Nothing.
                            m_update = False
                        End If
                    Else
                        If PropertyValue.Length > 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Attempting to update existing Online Service Property {0} for Online Service Id {1}.", PropertyName, _onlineServiceId))
                            m_onlineServiceProperty.Value = PropertyValue
                            m_result = m_onlineServiceProperty.Save
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Attempting to delete existing Online Service Property {0} for Online Service Id {1}.", PropertyName, _onlineServiceId))
                            ' The entry leaves the cached list only when the delete succeeded, so
                            ' a failed delete keeps the in-memory property in place.
                            m_result = m_onlineServiceProperty.Delete
                            If m_result.Status = ResponseStatus.Success Then
                                Properties.Remove(m_onlineServiceProperty)
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Successfully removed Online Service Property {0} from the collection.", PropertyName))
                            End If
                        End If
                    End If
                    ' Success needs both a stored change and a Success result; the response tokens
                    ' carry the property name and Name.
                    If m_update = True AndAlso m_result.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Successfully set the Online Service Property {0} for Online Service Id {1}.", PropertyName, _onlineServiceId))
                        _return.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", "domainpropertyname=" & PropertyName & "|domainname=" & Name)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Failed to set the Online Service Property {0} for Online Service Id {1}.", PropertyName, _onlineServiceId))
                        _return.SetResponse(ResponseStatus.Error, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", "domainpropertyname=" & PropertyName & "|domainname=" & Name)
                        If m_result Is Nothing = False Then
                            _return.AppendChild(m_result)
                        End If
                    End If
                Catch _exception As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("The exception {0} occurred while attempting to set an Online Service Property.", _exception.Message))
                    _return.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _return.AdvancedErrors = String.Format("The following exception occurred while attempting to set an Online Service Property: {0}", _exception.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("The Account Id: {0} has insufficient permissions to set an Online Service Property.", SystemSetting.CurrentLogin.AccountId))
                _return.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return _return
    End Function
#End Region

#Region "Public Overridden Interfaces"

    Public Overrides Function Save() As Result
        ' Runs checks in order: the base Save, then the licence check, then the
        ' UpdateOnlineService permission. The first non-success result among the base Save and the
        ' licence check is returned as is. Only a dirty or new object is written. An object with
        ' no changes gets success 39 without a write.
        Dim _result As Result = Nothing
        Dim _return As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Online Service Id {0}.", _onlineServiceId))
        _result = MyBase.Save()
        If _result.Status = ResponseStatus.Success Then
            _result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            If _result.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance().CheckPermission("UpdateOnlineService") Then
                    If IsDirty OrElse IsNew Then
                        ' The modification time is stamped before the write, so the engine stores
                        ' the new value with the record.
                        LastModifiedDateUTC = Date.UtcNow
                        _return = OnlineServiceEngine.Save(Me)
                        If _return.Status = ResponseStatus.Success Then
                            ' The engine's integer result becomes the id, so after the first save
                            ' of a new object OnlineServiceId and Key hold the stored id instead
                            ' of -1.
                            Me._onlineServiceId = _return.GetInteger
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Online Service Id {0}.", _onlineServiceId))
                            _result.SetResponse(ResponseStatus.Success, 39, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Online Service Id {0}.", _onlineServiceId))
                            _result.SetResponse(ResponseStatus.Error, 41, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                            _result.AppendChild(_return)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Online Service Id {0}. A save is not required.", _onlineServiceId))
                        _result.SetResponse(ResponseStatus.Success, 39, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Online Service.", SystemSetting.CurrentLogin.AccountId))
                    _result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If

        Return _result
    End Function

    Public Overrides Function Delete() As Result
        ' The parameterless delete uses DeleteOptionsEnum.Service for each contained service.
        Return Delete(Enumerators.DeleteOptionsEnum.Service)
    End Function

    Public Overridable Overloads Function Delete(ByVal DeleteOptions As Enumerators.DeleteOptionsEnum) As Result
        ' Tears the record down in a fixed order: services, scheduled tasks, properties, limit
        ' usage, then the record itself. Each stage runs only after the previous one has fully
        ' emptied, and a stage that stops on an error leaves everything later undone. The response
        ' depends only on IsDeleted.
        Dim _return As Result = Nothing
        Dim m_result As Result = Nothing
        Dim m_limits As OnlineServiceLimitList = Nothing
        Dim m_property As OnlineServiceProperty = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Online Service Id {0}.", OnlineServiceId))
        _return = MyBase.Delete()
        If _return.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") = True Then
                ' The in-use, system-type limits are captured before the services are deleted, and
                ' their usage is reset to zero later, after services and properties are gone.
                m_limits = GetLimits.InUse.SystemType
                ' Services are deleted from the head until the list is empty or a delete returns
                ' Error. A failure leaves Services non-empty, which skips every later stage and
                ' yields error 42.
                Do While Services.Count <> 0
                    m_result = Services()(0).Delete(DeleteOptions, False)
                    If m_result.Status = ResponseStatus.Error Then
                        Exit Do
                    End If
                Loop
                If Services.Count = 0 Then
                    If Properties.Count <> 0 Then
                        m_property = GetProperty("scheduledtasks")
                        If m_property IsNot Nothing Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Scheduled Tasks from Online Service Id {0}.", OnlineServiceId))
                            ' The property value is split on "¬" with empty entries dropped, so
                            ' "a¬¬b¬" gives "a" and "b". A failed task deletion is attached as a
                            ' child but does not stop the loop or the delete.
                            Dim m_tasks() As String = m_property.Value.Split("¬".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                            For Each m_task As String In m_tasks
                                m_result = CoreEngine.GetInstance.DeleteScheduledTask(m_task)
                                If m_result.Status = ResponseStatus.Error Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete the Scheduled Task {0} from Online Service Id {1}.", m_task, Me.OnlineServiceId))
                                    _return.AppendChild(m_result)
                                End If
                            Next
                        End If
                        ' Properties are deleted from the head under the same stop-on-error rule
                        ' as services, and any property left blocks the limit reset below.
                        Do While Properties.Count <> 0
                            m_result = Properties(0).Delete
                            If m_result.Status = ResponseStatus.Error Then
                                Exit Do
                            End If
                        Loop
                    End If
                    ' Reset the limit usage before deleting the Online Service
                    If Properties.Count = 0 Then
                        Do While m_limits.Count <> 0
                            ' Each captured limit is set to usage 0 as a self-set change and
                            ' removed from the local snapshot on success. The first failure stops
                            ' the loop, which leaves the snapshot non-empty, so the record is not
                            ' deleted.
                            m_result = m_limits.Item(0).SetUsage(0, SOLTAVIK.Base.Enumerators.LimitActionType.SelfSet, True)
                            If m_result.Status = ResponseStatus.Success Then
                                m_limits.Remove(m_limits.Item(0))
                            Else
                                Exit Do
                            End If
                        Loop
                        ' If all limits have been reset then the Online Service can be removed
                        If m_limits.Count = 0 Then
                            ' The record is deleted only when services, properties and every limit
                            ' reset have completed, and IsDeleted is set only when that delete
                            ' succeeds.
                            m_result = OnlineServiceEngine.Delete(Me)
                            If m_result.Status = ResponseStatus.Success Then
                                IsDeleted = True
                            End If
                        End If
                    End If
                End If
                ' On failure, the last m_result from whichever stage stopped is attached beneath
                ' error 42.
                If IsDeleted = True Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Online Service Id {0}.", OnlineServiceId))
                    _return.SetResponse(ResponseStatus.Success, 40, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Online Service Id {0}.", OnlineServiceId))
                    _return.SetResponse(ResponseStatus.Error, 42, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                    _return.AppendChild(m_result)
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete an Online Service.", SystemSetting.CurrentLogin.AccountId))
                _return.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return _return
    End Function

    Public Overrides Function ToString() As String
        ' Returns Name, so display lists show the service name and not the id.
        Return Name
    End Function
#End Region

End Class
