' Represents one plan template of an account: its identity, its package link, three inheritance
' flags, and collections loaded on demand from engine classes and cached in private fields. Reads
' go through lazy properties that fetch once and then reuse the cached object. When a flag says
' resources, provisioning methods or DNS templates are inherited, the matching property returns
' the collection of ParentPackage.ParentPlan.ParentTemplate instead of its own. Mutating functions
' check in a fixed order: demo login first, then permission, then engine calls, with outcomes
' gathered in a Result through SetResponse and AppendChild. Many of them set IsDirty and call
' Save, which refuses a name already used by another template of the same account.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.GatewayBase.Interfaces
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Sealed data object. Its base class supplies IsNew, IsDirty, IsDeleted, LastModifiedDateUTC and
''' the base Save and Delete, which the overrides below run before their own work.
''' </summary>
Public NotInheritable Class PlanTemplate
       Inherits HelmDataObject

#Region "Private Instance Members."

       ''' <summary>
       ''' Sent as the class name in each Log.Debug and Log.Error call below.
       ''' </summary>
       Dim ClassName As String = "PlanTemplate"

       'Attributes
       Private _planTemplateId As Integer
       ''' <summary>
       ''' Owning account. ParentAccount loads from it, and CreatePlan, Copy and CreateDomain pass
       ''' it on to the engines.
       ''' </summary>
       Private _accountId As Integer
       ''' <summary>
       ''' Package this template belongs under. ParentPackage loads once from this id and keeps the
       ''' result, so changing PackageId later does not reload a package that is already cached.
       ''' </summary>
       Private _packageId As Integer
       Private _name As String
       ''' <summary>
       ''' When True, the resource set comes from the parent chain: AllResources returns the parent
       ''' package's list and MasterTemplate walks upward. AssignResource clears it, and
       ''' InheritResources switches it and adds or removes rows to match.
       ''' </summary>
       Private _isResourcesInherited As Boolean
       ''' <summary>
       ''' When True, Methods returns the parent template's provisioning methods. AssignMethod
       ''' clears it and InheritProvisioning toggles it.
       ''' </summary>
       Private _isProvisioningInherited As Boolean
       ''' <summary>
       ''' When True, DnsTemplates returns the parent template's list and AddDnsTemplate refuses new
       ''' entries. InheritTemplates toggles it.
       ''' </summary>
       Private _isDnsTemplatesInherited As Boolean

       'Other Objects
       Private _parentPackage As Package = Nothing
       ''' <summary>
       ''' Each collection field stays Nothing until its property first reads it. After that the
       ''' same object is reused and Clean is called on it instead of reloading from the engine.
       ''' </summary>
       Private _plans As PlanCollection = Nothing
       ''' <summary>
       ''' Holds the unfiltered candidate list only. The filter in AvailableResources runs against
       ''' it on every read, so the filtered result itself is never cached.
       ''' </summary>
       Private _availableResources As ResourceCollection = Nothing
       Private _resources As PlanTemplateResourceCollection = Nothing
       ''' <summary>
       ''' With resources inherited, this holds the parent package's own AllResources object, not a
       ''' copy. Otherwise it is filled by a separate engine fetch, not from _resources.
       ''' </summary>
       Private _allResources As ResourceCollection = Nothing
       ''' <summary>
       ''' May hold the parent template's collection object when DNS templates are inherited.
       ''' AddDnsTemplate appends to it only when it is already loaded.
       ''' </summary>
       Private _dnsTemplates As DnsTemplateCollection = Nothing
       ''' <summary>
       ''' May hold the parent template's own provisioning collection when provisioning is
       ''' inherited. AssignMethod appends new provisions to this field only when it is already
       ''' loaded.
       ''' </summary>
       Private _templateMethods As PlanTemplateProvisionCollection = Nothing
       Private _extraFeatures As ExtraFeatureCollection = Nothing
       Private _domains As DomainCollection = Nothing
       ''' <summary>
       ''' Set when a primary resource is found or assigned. When no resource is flagged, it stays
       ''' Nothing and PrimaryResource scans Resources again on the next read.
       ''' </summary>
       Private _primaryResource As PlanTemplateResource = Nothing
       ''' <summary>
       ''' Raw limits from PlanTemplateLimitEngine. Limits filters them on each read and leaves this
       ''' list unchanged.
       ''' </summary>
       Private _limits As PlanTemplateLimitCollection = Nothing
       ''' <summary>
       ''' Loaded by ParentAccount. Used for the role and billing checks in AvailableExtraFeatures
       ''' and for the name check in Save.
       ''' </summary>
       Private _account As Account = Nothing

#End Region

#Region "Constructors"

       ''' <summary>
       ''' Friend, so only code in this assembly can build instances. The dates go to the base
       ''' class; the other values are copied into the fields without checks.
       ''' </summary>
       Friend Sub New(ByVal [PlanTemplateId] As Integer, ByVal [AccountId] As Integer, ByVal [PackageId] As Integer, ByVal [Name] As String, ByVal [ResourcesInherited] As Boolean, ByVal [ProvisioningInherited] As Boolean, ByVal [TemplatesInherited] As Boolean, ByVal [CreationDate] As DateTime, ByVal [LastModifiedDate] As DateTime)
           MyBase.New(CreationDate, LastModifiedDate)

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

           Me._planTemplateId = [PlanTemplateId]
           Me._accountId = [AccountId]
           Me._packageId = [PackageId]
           Me._name = [Name]
           Me._isResourcesInherited = [ResourcesInherited]
           Me._isProvisioningInherited = [ProvisioningInherited]
           Me._isDnsTemplatesInherited = [TemplatesInherited]

           ' An id of -1 marks a template not yet stored. IsNew then makes Save persist it even
           ' when nothing is dirty, and Save replaces the id with the integer the engine returns.
           Me.IsNew = If(Me._planTemplateId = -1, True, False)
       End Sub

#End Region

#Region "Public Properties"

       Public ReadOnly Property PlanTemplateId() As Integer
           Get
               Return _planTemplateId
           End Get
       End Property

       Public ReadOnly Property AccountId() As Integer
           Get
               Return _accountId
           End Get
       End Property

       Public Property PackageId() As Integer
           Get
               Return _packageId
           End Get
           Set(ByVal value As Integer)
               ' The value changes only when it differs and the login holds UpdatePlanTemplate.
               ' Without the permission the assignment is dropped silently, so a caller cannot
               ' tell from the property that nothing changed.
               If value <> _packageId AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
                   _packageId = value
                   IsDirty = True
               End If
           End Set
       End Property

       Public Property Name() As String
           Get
               Return _name
           End Get
           Set(ByVal value As String)
               ' String.Compare here is case-sensitive, so renaming "Web" to "web" counts as a
               ' change and marks the object dirty. As with PackageId, a missing
               ' UpdatePlanTemplate permission makes the assignment a silent no-op. Duplicate
               ' names are caught later, in Save.
               If String.Compare(value, _name) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
                   _name = value
                   IsDirty = True
               End If
           End Set
       End Property

       Public ReadOnly Property ResourcesInherited() As Boolean
           Get
               Return _isResourcesInherited
           End Get
       End Property

       Public ReadOnly Property ProvisioningInherited() As Boolean
           Get
               Return _isProvisioningInherited
           End Get
       End Property

       Public ReadOnly Property IsDnsTemplatesInherited() As Boolean
           Get
               Return _isDnsTemplatesInherited
           End Get
       End Property

       ''' <summary>
       ''' Plans created from this template, loaded once through PlanEngine.GetPlansByTemplateId.
       ''' Delete refuses to run while this collection is non-empty, and CreatePlan checks new names
       ''' against it.
       ''' </summary>
       Public ReadOnly Property Plans() As PlanCollection
           Get
               If Me._plans Is Nothing Then
                   _plans = New PlanCollection
                   PlanEngine.GetPlansByTemplateId(_planTemplateId, _plans)
               Else
                   _plans.Clean()
               End If
               Return _plans
           End Get
       End Property

       ''' <summary>
       ''' Domains attached to this template, loaded once from PlanTemplateEngine.GetDomains. Delete
       ''' refuses while any exist, and RefreshUsage refreshes each one.
       ''' </summary>
       Public ReadOnly Property Domains() As DomainCollection
           Get
               If Me._domains Is Nothing Then
                   _domains = New DomainCollection
                   PlanTemplateEngine.GetDomains(_planTemplateId, _domains)
               Else
                   _domains.Clean()
               End If
               Return _domains
           End Get
       End Property

       ''' <summary>
       ''' Builds a new collection on every read from Domains, keeping only the domains whose
       ''' PackageId is VoidInteger.
       ''' </summary>
       Public ReadOnly Property DirectDomains() As DomainCollection
           Get
               Dim results As New DomainCollection
               For Each d As Domain In Domains
                   If d.PackageId = Structures.VoidValue.VoidInteger Then results.Add(d)
               Next
               Return results
           End Get
       End Property

       ''' <summary>
       ''' Resources that could still be assigned. The candidate list is built once: without a
       ''' parent package it is SystemSetting.Resources itself; otherwise it is the parent package's
       ''' AllResources minus the ids already in Resources. Each read then filters that list again,
       ''' so later assignments show up without clearing the cache.
       ''' </summary>
       Public ReadOnly Property AvailableResources() As ResourceCollection
           Get
               Dim r As New ResourceCollection
               Dim Match As Boolean = False

               If _availableResources Is Nothing Then
                   _availableResources = New ResourceCollection

                   If ParentPackage Is Nothing Then
                       ' Assigns the shared SystemSetting collection, replacing the empty
                       ' collection created just before. The cache then refers to that shared
                       ' object.
                       _availableResources = SystemSetting.Resources
                   Else
                       For Each resource As Resource In Me.ParentPackage.AllResources
                           If Not Me.Resources.Contains(resource.ResourceId) Then
                               _availableResources.Add(resource)
                           End If
                       Next
                   End If

               Else
                   _availableResources.Clean()
               End If

               ' Skips any candidate whose key "templateId|resourceId" is already in Resources. It
               ' then drops any candidate that shares a type code with an assigned resource whose
               ' type forbids multiples. Example: template 12 holds resource 7 of a single-only
               ' type; candidate 7 is dropped by the key "12|7", and candidate 9 of the same type
               ' is dropped by the type rule.
               For Each RC As Resource In _availableResources
                   If Not Me.Resources.Contains(_planTemplateId & "|" & RC.ResourceId) Then
                       ' Reset for every candidate, because the inner scan can only set it to
                       ' True.
                       Match = False
                       For Each PTR As PlanTemplateResource In Me.Resources
                           If PTR.Type.Code = RC.Type.Code AndAlso Not PTR.Type.IsMultiplePermitted Then
                               Match = True
                               Exit For
                           End If
                       Next
                       If Not Match Then r.Add(RC)
                   End If
               Next

               Return r

           End Get
       End Property

       ''' <summary>
       ''' Resources assigned directly to this template, loaded once by
       ''' PlanTemplateResourceEngine.GetResources. AvailableResources, AvailableMethods,
       ''' AssignResource, AssignMethod, DeleteService, Copy and OnlineServiceTypes all read this
       ''' collection.
       ''' </summary>
       Public ReadOnly Property Resources() As PlanTemplateResourceCollection
           Get
               If _resources Is Nothing Then
                   _resources = New PlanTemplateResourceCollection
                   PlanTemplateResourceEngine.GetResources(Me, _resources)
               Else
                   _resources.Clean()
               End If
               Return _resources
           End Get
       End Property
       
       ''' <summary>
       ''' Resources in effect for the template. With inheritance on, it reuses the parent package's
       ''' AllResources object, so ParentPackage must not be Nothing then. With inheritance off, it
       ''' makes its own engine fetch into a second collection, so it and Resources are separate
       ''' objects that can differ after AssignResource updates only _resources.
       ''' </summary>
       Public ReadOnly Property AllResources() As ResourceCollection
           Get

               If _allResources Is Nothing Then
                   _allResources = New ResourceCollection
                   ' Instead of reproducing the logic we need here to work out which
                   ' Resources to display, we'll go back to the Package and
                   ' ask it what resources it has installed.
                   If Me.ResourcesInherited Then
                       _allResources = Me.ParentPackage.AllResources
                   Else
                       Dim PTRC As New PlanTemplateResourceCollection
                       PlanTemplateResourceEngine.GetResources(Me, PTRC)
                       For Each ptr As PlanTemplateResource In PTRC
                           ' Each PlanTemplateResource is added as a Resource. Limits later walks
                           ' these entries as AssignedResource.
                           _allResources.Add(ptr)
                       Next
                   End If
               Else
                   _allResources.Clean()
               End If

               Return _allResources

           End Get
       End Property

       ''' <summary>
       ''' Reloads whenever IsDirty is True, not only on the first read. After AssignResource,
       ''' SetPrimaryResource or similar calls mark the object dirty, every read fetches again. With
       ''' inheritance on, it asks the parent template, which may itself inherit, so the chain is
       ''' followed up to a template that holds its own list.
       ''' </summary>
       Public ReadOnly Property DnsTemplates() As DnsTemplateCollection
           Get
               If Me.IsDirty Or _dnsTemplates Is Nothing Then
                   If _isDnsTemplatesInherited Then
                       _dnsTemplates = Me.ParentPackage.ParentPlan.ParentTemplate.DnsTemplates
                   Else
                       _dnsTemplates = New DnsTemplateCollection
                       DnsTemplateEngine.GetInstance().GetDnsTemplates(_planTemplateId, _dnsTemplates)
                   End If
               Else
                   _dnsTemplates.Clean()
               End If

               Return _dnsTemplates
           End Get
       End Property

       ''' <summary>
       ''' Loaded on first read through PackageEngine.GetPackage. If no package comes back, the
       ''' field stays Nothing and the lookup runs again on each read. AvailableResources,
       ''' AvailableMethods, InheritResources and Delete branch on that Nothing.
       ''' </summary>
       Public ReadOnly Property ParentPackage() As Package
           Get
               If _parentPackage Is Nothing Then
                   PackageEngine.GetPackage(_packageId, _parentPackage)
               End If
               Return _parentPackage
           End Get
       End Property

       ''' <summary>
       ''' Merges the methods that ExcludeReadOnly leaves on every service and service extension of
       ''' the assigned resources. Methods are matched by name and module Guid. When a match is
       ''' already present, the newcomer replaces it only if CompareDottedNumber ranks its parent
       ''' service version higher, so the highest version wins and a tie keeps the first one seen. A
       ''' new collection is built on each read.
       ''' </summary>
       Public ReadOnly Property AvailableMethods() As ServiceMethodCollection
           Get
               Dim tmpServiceMethod As ServiceMethod = Nothing
               Dim tmpResource As Resource = Nothing
               Dim ServiceMethods As New ServiceMethodCollection
               For Each RC As PlanTemplateResource In Resources
                   If ParentPackage Is Nothing Then
                       tmpResource = RC
                   Else
                       ' Prefers the parent package's resource with the same provider Guid, so
                       ' that resource's services and versions are used. Falls back to the
                       ' template's own entry when the package has none.
                       tmpResource = ParentPackage.Resources.GetByGuid(RC.ProviderGuid)
                       If tmpResource Is Nothing Then tmpResource = RC
                   End If
                   For Each Service As Service In tmpResource.Services
                       For Each SM As ServiceMethod In Service.Methods.ExcludeReadOnly
                           If ServiceMethods.Find(SM.Name, SM.ModuleGuid, tmpServiceMethod) Then
                               If SOLTAVIK.Base.Utility.CompareDottedNumber(SM.ParentService.Version, tmpServiceMethod.ParentService.Version) > 0 Then
                                   ServiceMethods.Remove(tmpServiceMethod)
                                   ServiceMethods.Add(SM)
                               End If
                           Else
                               ServiceMethods.Add(SM)
                           End If
                       Next
                       ' Extension methods use the same name-and-module match and version rule as
                       ' service methods, in the same collection, so an extension method can
                       ' displace a plain service method.
                       For Each SE As ServiceExtension In Service.Extensions
                           For Each sm As ServiceMethod In SE.Methods.ExcludeReadOnly
                               If ServiceMethods.Find(sm.Name, sm.ModuleGuid, tmpServiceMethod) Then
                                   If SOLTAVIK.Base.Utility.CompareDottedNumber(sm.ParentService.Version, tmpServiceMethod.ParentService.Version) > 0 Then
                                       ServiceMethods.Remove(tmpServiceMethod)
                                       ServiceMethods.Add(sm)
                                   End If
                               Else
                                   ServiceMethods.Add(sm)
                               End If
                           Next
                       Next
                   Next
               Next
               Return ServiceMethods
           End Get
       End Property

       ''' <summary>
       ''' Provisioning methods that CreateDomain runs against each new domain. When inherited, this
       ''' is the parent template's collection object; otherwise it is loaded by
       ''' PlanTemplateEngine.GetMethods. AssignMethod appends at Count + 1, so the list size sets
       ''' the next run order.
       ''' </summary>
       Public ReadOnly Property Methods() As PlanTemplateProvisionCollection
           Get
               If _templateMethods Is Nothing Then
                   If _isProvisioningInherited = True Then
                       _templateMethods = Me.ParentPackage.ParentPlan.ParentTemplate.Methods
                   Else
                       _templateMethods = New PlanTemplateProvisionCollection
                       PlanTemplateEngine.GetMethods(Me._planTemplateId, _templateMethods)
                   End If
               Else
                   _templateMethods.Clean()
               End If
               Return _templateMethods
           End Get
       End Property

       ''' <summary>
       ''' Extra features defined on this template, fetched by template id with VoidInteger as the
       ''' first engine argument. CreateExtraFeature checks names against this collection and adds
       ''' to it, and Delete empties it one by one.
       ''' </summary>
       Public ReadOnly Property ExtraFeatures() As ExtraFeatureCollection 'Has Repository
           Get
               If _extraFeatures Is Nothing Then
                   _extraFeatures = New ExtraFeatureCollection
                   ExtraFeatureEngine.GetExtraFeatures(Structures.VoidValue.VoidInteger, _planTemplateId, _extraFeatures)
               Else
                   _extraFeatures.Clean()
               End If
               Return _extraFeatures
           End Get
       End Property

       ''' <summary>
       ''' Rebuilt on each read against the current UTC time, so a feature appears and disappears as
       ''' its start and end pass. A feature must be available, must have started, and must not have
       ''' ended or must carry the no-end marker. The role group applies only when the account has a
       ''' parent, and the cost check only when billing is enabled. Tick values are handed to the
       ''' criteria as strings.
       ''' </summary>
       Public ReadOnly Property AvailableExtraFeatures() As ExtraFeatureCollection 'Has Repository
           Get
               Dim Filter As New HelmCollectionFilter
               Dim ExtraFeatureList As New ExtraFeatureCollection
               Dim CriteriaGroup As HelmCollectionFilterCriteria = Nothing

               ' Filter Out Extra Features Which IsAvailable is not set to True
               Filter.Criteria.Add(New HelmCollectionFilterCriteria("IsAvailable", FilterOperators.Equal, Boolean.TrueString))
               ' Filter Out Extra Features Which Start Date has not Passed.
               Filter.Criteria.Add(New HelmCollectionFilterCriteria("StartDateUTC.Ticks", FilterOperators.LessThanOrEqual, DateTime.UtcNow.Ticks.ToString))
               ' Filter Out Extra Features Which End Date has Passed
               Dim EndCriteria As New HelmCollectionFilterCriteria("EndDateTicks", FilterOperators.GreaterThanOrEqual, DateTime.UtcNow.Ticks.ToString)
               ' An extra feature without an end date (-777745684) has not ended.
               EndCriteria.AddCriteria(New HelmCollectionFilterCriteria("EndDateTicks", FilterOperators.Equal, "-777745684"), FilterAssociationEnum.Or)
               Filter.Criteria.Add(EndCriteria)

               ' Role filtering applies only to accounts that have a parent. A feature passes when
               ' it is open to all roles, or when its Roles contain the account's role id written
               ' into the property path; for role 4 the path reads "Roles.Contains(4|String)".
               If ParentAccount.HasParent Then
                   ' Filter Out Extra Features Which is not Available to the Account's Role.
                   CriteriaGroup = New HelmCollectionFilterCriteria("IsAvailableToAllRoles", FilterOperators.Equal, Boolean.TrueString)
                   CriteriaGroup.AddCriteria(New HelmCollectionFilterCriteria(String.Format("Roles.Contains({0}|String)", ParentAccount.Role.AccountRoleId), FilterOperators.Equal, Boolean.TrueString), FilterAssociationEnum.OrElse)
                   Filter.Criteria.Add(CriteriaGroup)
               End If

               ' With billing enabled, a feature must have at least one entry in
               ' Billing.ExtraFeatureCosts.
               If ParentAccount.Billing.IsBillingEnabled Then
                   Filter.Criteria.Add(New HelmCollectionFilterCriteria("Billing.ExtraFeatureCosts.Count", FilterOperators.GreaterThan, "0"))
               End If

               'Carry out the filter
               ExtraFeatures.Filter(Filter, ExtraFeatureList)

               Return ExtraFeatureList
           End Get
       End Property

       ''' <summary>
       ''' First assigned resource with IsPrimary set, in Resources order. SetPrimaryResource
       ''' replaces or clears this cache directly.
       ''' </summary>
       Public ReadOnly Property PrimaryResource() As PlanTemplateResource
           Get
               If _primaryResource Is Nothing Then
                   For Each PTR As PlanTemplateResource In Resources
                       If PTR.IsPrimary Then
                           _primaryResource = PTR
                           Exit For
                       End If
                   Next
               End If
               Return _primaryResource
           End Get
       End Property

       ''' <summary>
       ''' Installed limits the template can enforce, rebuilt on each read from GetLimits. Any
       ''' installed limit other than MaxBandwidth or MaxDiskspace passes. Those two pass only if
       ''' the first resource in AllResources with the same provider Guid, type code and online
       ''' service type code collects that measure. If no resource matches, they pass as well.
       ''' </summary>
       Public ReadOnly Property Limits() As PlanTemplateLimitCollection
           Get
               Dim results As New PlanTemplateLimitCollection()
               Dim BandwidthCollected As Boolean = False
               Dim DiskspaceCollected As Boolean = False
               ' Reset to True for each installed limit. Only a matched resource that does not
               ' collect the measure sets it to False.
               Dim IsValid As Boolean = False
               Dim Limit As PlanTemplateLimit = Nothing

               For Each PTL As PlanTemplateLimit In GetLimits()
                   If PTL.IsInstalled Then
                       'Check Resource Types First
                       IsValid = True
                       If (String.Compare(PTL.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0) OrElse (String.Compare(PTL.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                           For Each resource As AssignedResource In AllResources
                               If resource.ProviderGuid.CompareTo(PTL.ProviderGuid) = 0 AndAlso resource.Type.Code = PTL.ProviderType.Code AndAlso resource.OnlineServiceType.Code = PTL.OnlineServiceType.Code Then
                                   If String.Compare(PTL.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                       ' Records that at least one matched resource collects
                                       ' bandwidth. Below, this decides whether the template-wide
                                       ' total limit survives.
                                       If resource.IsBandwidthCollected AndAlso (Not BandwidthCollected) Then BandwidthCollected = True
                                       If Not resource.IsBandwidthCollected Then IsValid = False
                                   ElseIf String.Compare(PTL.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                       If resource.IsDiskspaceCollected AndAlso (Not DiskspaceCollected) Then DiskspaceCollected = True
                                       If Not resource.IsDiskspaceCollected Then IsValid = False
                                   End If

                                   ' Only the first matching resource decides, even if later
                                   ' resources share the same Guid and codes.
                                   Exit For
                               End If
                           Next
                       End If
                       If IsValid Then results.Add(PTL)
                   End If
               Next

               'Remove MaxBandwidth if no Resource Returns Bandwidth
               If Not BandwidthCollected Then
                   ' With no collecting resource found for any MaxBandwidth limit, the
                   ' template-wide MaxTotalBandwidth entry is dropped. Its key joins the limit
                   ' name, the template id, an empty Guid and 0; for template 12 it begins
                   ' "MaxTotalBandwidth|12|". A template with no installed MaxBandwidth limit
                   ' loses it too, because the flag is never set.
                   Limit = results.Entry("MaxTotalBandwidth|" & _planTemplateId & "|00000000-0000-0000-0000-000000000000|0")
                   If Limit IsNot Nothing Then results.Remove(Limit)
               End If
               'Remove MaxDiskspace if no Resource Returns Diskspace
               If Not DiskspaceCollected Then
                   ' Same rule for disk space: without a collecting match for MaxDiskspace, the
                   ' MaxTotalDiskspace entry is removed if present.
                   Limit = results.Entry("MaxTotalDiskspace|" & _planTemplateId & "|00000000-0000-0000-0000-000000000000|0")
                   If Limit IsNot Nothing Then results.Remove(Limit)
               End If

               Return results

           End Get
       End Property

       ''' <summary>
       ''' Owning account, loaded once through AccountEngine from _accountId. AvailableExtraFeatures
       ''' and Save both read it.
       ''' </summary>
       Public ReadOnly Property ParentAccount() As Account
           Get
               If _account Is Nothing Then
                   AccountEngine.GetInstance.GetAccount(_accountId, _account)
               End If
               Return _account
           End Get
       End Property

       ''' <summary>
       ''' Flattens the packages of all plans into a new collection on every read, keeping plan
       ''' order and each plan's package order.
       ''' </summary>
       Friend ReadOnly Property Packages() As PackageCollection
           Get
               Dim _packages As New PackageCollection
               For Each p As Plan In Plans
                   For Each package As Package In p.Packages
                       _packages.Add(package)
                   Next
               Next
               Return _packages
           End Get
       End Property

       ''' <summary>
       ''' Climbs ParentPackage.ParentPlan.ParentTemplate while ResourcesInherited is True and
       ''' returns the first template that owns its resources. Example: A inherits from B and B does
       ''' not, so the result is B. Every inheriting template on the way needs a parent package, and
       ''' the chain must end at a template that does not inherit.
       ''' </summary>
       Public ReadOnly Property MasterTemplate() As PlanTemplate
           Get
               Dim pt As PlanTemplate = Me
               While pt.ResourcesInherited
                   pt = pt.ParentPackage.ParentPlan.ParentTemplate
               End While
               Return pt
           End Get
       End Property

       ''' <summary>
       ''' Id as text, for example "12". Log messages use it to name the template.
       ''' </summary>
       Public Overrides ReadOnly Property Key() As String
           Get
               Return _planTemplateId.ToString
           End Get
       End Property

       ''' <summary>
       ''' Distinct online service types of the assigned resources, compared by Code and kept in
       ''' first-seen order.
       ''' </summary>
       Public ReadOnly Property OnlineServiceTypes() As List(Of OnlineServiceType)
           Get
               Dim results As New List(Of OnlineServiceType)
               For Each ptr As PlanTemplateResource In Me.Resources
                   Dim Match As Boolean = False
                   For Each OST As OnlineServiceType In results
                       If OST.Code = ptr.OnlineServiceType.Code Then
                           Match = True
                           Exit For
                       End If
                   Next
                   If Not Match Then results.Add(ptr.OnlineServiceType)
               Next
               Return results
           End Get
       End Property

       ''' <summary>
       ''' Removes a service from this template and from everything built on it. First,
       ''' DeleteService runs on each plan, stopping at the first failure. Then, if
       ''' Resources.Contains accepts ResourcesRef, provisions aimed at ProviderGuid either lose the
       ''' parameters their method no longer defines or are deleted whole when no matching service
       ''' remains. Last, uninstalled extra feature limits for that provider Guid and type are
       ''' deleted. Returns code 23 on success and 37 on failure.
       ''' </summary>
       Friend Function DeleteService(ByRef ResourcesRef As ResourceCollection, ByVal ServiceId As Integer, ByVal ProviderGuid As Guid, ByVal Type As ProviderType) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing

           Dim count As Integer = 0
           Dim ptpp As PlanTemplateProvision = Nothing
           Dim sm As ServiceMethod = Nothing
           Dim Match As Boolean = False
           Dim ptppp As New HelmObjectList(Of PlanTemplateProvisionParameter)
           Dim tmpPTPP As PlanTemplateProvisionParameter = Nothing
           Dim limit As ExtraFeatureLimit = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", _
              String.Format("Attempting to delete Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) for Plan Template {3}.", ServiceId, ProviderGuid.ToString, Type.Code, Me.Key))

           Try

               For Each Plan As Plan In Plans
                   tmpR = Plan.DeleteService(ResourcesRef, ServiceId, ProviderGuid, Type)
                   If tmpR.Status = ResponseStatus.Failure Then
                       r.AppendChild(tmpR)
                       Exit For
                   End If
               Next

               ' The template's own cleanup starts only when every plan succeeded, so a plan
               ' failure leaves template methods and limits untouched.
               If r.AllStatus = ResponseStatus.Success Then
                   If Resources.Contains(ResourcesRef) Then

                       ' Walks Methods by index instead of For Each, because provisions are
                       ' deleted during the walk. The index advances only when a provision is
                       ' kept, so a deleted provision must leave Methods for the loop to reach the
                       ' next one.
                       While count < Me.Methods.Count

                           ptpp = Me.Methods(count)
                           ptppp.Clear()
                           Match = False
                           ' Provisions aimed at another module are left alone. The Else branch
                           ' sets Match True with an empty parameter list, so nothing is deleted
                           ' and the index moves on.
                           If ptpp.TargetMethod.ModuleGuid.CompareTo(ProviderGuid) = 0 Then
                               ' Starts from every parameter of the provision. Parameters still
                               ' defined by the matched method are taken out below, and whatever
                               ' remains is deleted.
                               For Each tmpPTPP In ptpp.GetParameters(False)
                                   ptppp.Add(tmpPTPP)
                               Next
                               For Each ptr As PlanTemplateResource In Me.Resources
                                   ' Only resources named in ResourcesRef are inspected.
                                   If ResourcesRef.Contains(ptr.ResourceId) Then
                                       For Each s As Service In ptr.Services
                                           ' Type codes above 2000 are matched against service
                                           ' extensions; lower codes are matched against the
                                           ' services themselves.
                                           If Type.Code > 2000 Then
                                               For Each se As ServiceExtension In s.Extensions
                                                   ' An extension matches by service id or by sharing
                                                   ' the provision's module Guid. Match is reassigned
                                                   ' on every check, so after the loops it holds the
                                                   ' outcome for the last service or extension examined
                                                   ' across all listed resources.
                                                   If se.ServiceId = ServiceId OrElse (se.ProviderGuid.CompareTo(ptpp.TargetMethod.ModuleGuid) = 0) Then
                                                       Match = True
                                                   Else
                                                       Match = False
                                                   End If
                                                   If Match Then
                                                       sm = Nothing
                                                       ' Finds the extension method whose MethodId equals
                                                       ' the provision's, with the last such method
                                                       ' winning. If none is found, nothing is trimmed, so
                                                       ' every parameter of the provision is then deleted.
                                                       For Each esm As ServiceMethod In se.Methods
                                                           If esm.MethodId = ptpp.ProviderMethodId Then sm = esm
                                                       Next
                                                       If ptppp.Count <> 0 AndAlso sm IsNot Nothing Then
                                                           For Each pmp As ServiceMethodParameter In sm.Parameters
                                                               If ptppp.Contains(ptpp.ProvisionId & "|" & pmp.ParameterId, tmpPTPP) Then
                                                                   ptppp.Remove(tmpPTPP)
                                                               End If
                                                           Next
                                                       End If
                                                       Exit For
                                                   End If
                                               Next
                                           Else
                                               If s.ServiceId = ServiceId OrElse s.ProviderGuid.CompareTo(ptpp.TargetMethod.ModuleGuid) = 0 Then
                                                   Match = True
                                               Else
                                                   Match = False
                                               End If
                                               If Match Then
                                                   ' Contains fills sm with the service's method of
                                                   ' that id. That method's parameters are then trimmed
                                                   ' from the delete list.
                                                   If s.Methods.Contains(s.ServiceId, ptpp.ProviderMethodId, sm) Then
                                                       Match = True
                                                       If ptppp.Count <> 0 Then
                                                           For Each sAMP As ServiceMethodParameter In sm.Parameters
                                                               If ptppp.Contains(ptpp.ProvisionId & "|" & sAMP.ParameterId, tmpPTPP) Then
                                                                   ptppp.Remove(tmpPTPP)
                                                               End If
                                                           Next
                                                       End If
                                                       Exit For
                                                   End If
                                               End If
                                           End If
                                       Next
                                   End If
                               Next

                           Else
                               Match = True
                           End If
                           ' A matched provision keeps its row and loses only the leftover
                           ' parameters; an unmatched one is deleted whole. Any failed delete is
                           ' recorded and ends the walk.
                           If Match Then
                               For Each pp As PlanTemplateProvisionParameter In ptppp
                                   tmpR = pp.Delete()
                                   If tmpR.Status = ResponseStatus.Failure Then
                                       r.AppendChild(tmpR)
                                       Exit While
                                   End If
                               Next
                               count += 1
                           Else
                               tmpR = ptpp.Delete()
                               If tmpR.Status = ResponseStatus.Failure Then
                                   r.AppendChild(tmpR)
                                   Exit While
                               End If
                           End If
                       End While


                       'Delete Limits

                       If r.AllStatus = ResponseStatus.Success Then
                           For Each ef As ExtraFeature In Me.ExtraFeatures
                               count = 0
                               ' Limits are re-read from ef.GetLimits on every pass and walked by
                               ' index, advancing only past kept entries, so a deleted limit must
                               ' leave that list. Only limits that match this provider Guid and
                               ' type code and are not installed are removed.
                               While count < ef.GetLimits().Count
                                   limit = ef.GetLimits()(count)
                                   Match = False
                                   If limit.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso limit.ProviderType.Code = Type.Code AndAlso (Not limit.IsInstalled) Then
                                       tmpR = limit.Delete
                                       If tmpR.Status = ResponseStatus.Failure Then
                                           r.AppendChild(tmpR)
                                           Exit While
                                       End If
                                   Else
                                       count += 1
                                   End If
                               End While
                           Next

                       End If
                   End If
               End If

               ' When Resources does not contain ResourcesRef, only the plan cascade ran, and its
               ' outcome alone decides this response.
               If r.AllStatus = ResponseStatus.Success Then
                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", _
                      String.Format("Successfully deleted Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) from Plan Template {3}.", ServiceId, ProviderGuid.ToString, Type.Code, Me.Key))
                   r.SetResponse(ResponseStatus.Success, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess", String.Format("providerguid={0}|providertypecode={1}", ProviderGuid.ToString, Type.Code))

               Else 'Could Not Delete the Service
                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", _
                      String.Format("Failed to delete Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) from Plan Template {3}.", ServiceId, ProviderGuid.ToString, Type.Code, Me.Key))
                   r.SetResponse(ResponseStatus.Failure, 37, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError", String.Format("providerguid={0}|providertypecode={1}", ProviderGuid.ToString, Type.Code))

               End If

           Catch ex As Exception
               Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", _
                   String.Format("The exception {0} occurred while attempting to delete the Service (Service Id: {1}, Provider Guid: {2},  Provider Type Code: {3}) for Plan Template {4}.", ex.Message, ServiceId, ProviderGuid.ToString, Type.Code, Me.Key))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
               r.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) for Plan Template {3}: {4}.", ServiceId, ProviderGuid.ToString, Type.Code, Me.Key, ex.StackTrace)
           End Try

           Return r

       End Function

#End Region

       ''' <summary>
       ''' Raw limits of the template, loaded once by PlanTemplateLimitEngine and then reused.
       ''' Limits filters this list per read. This function is Friend, so callers outside the
       ''' assembly see only the filtered view.
       ''' </summary>
       Friend Function GetLimits() As PlanTemplateLimitCollection
           If _limits Is Nothing Then
               _limits = New PlanTemplateLimitCollection
               PlanTemplateLimitEngine.GetLimits(Me, _limits)
           Else
               _limits.Clean()
           End If
           Return _limits
       End Function

       ''' <summary>
       ''' Linear search of AllResources by id; returns Nothing when the id is absent. With
       ''' resources inherited, this searches the parent package's resources.
       ''' </summary>
       Public Function GetResource(ByVal ResourceId As Integer) As Resource
           Dim r As Resource = Nothing
           For Each Resource As Resource In AllResources
               If Resource.ResourceId = ResourceId Then
                   r = Resource
                   Exit For
               End If
           Next
           Return r
       End Function

       Public Function RefreshUsage() As Result
           ' Non-real-time refresh: passes False to the overload below.
           Return RefreshUsage(False)
       End Function

       ''' <summary>
       ''' Refreshes usage down the tree: each plan first, then each domain, passing IsRealTime on.
       ''' Failures are collected and the walk continues. Next, bandwidth and disk space limits on
       ''' extra features are pruned when the matching assigned resource no longer collects that
       ''' measure, and then the MaxTotal limits when nothing collects. Returns code 2 on success
       ''' and 4 on failure.
       ''' </summary>
       Public Function RefreshUsage(ByVal IsRealTime As Boolean) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim fP As Plan = Nothing
           Dim PTL As ExtraFeatureLimit = Nothing
           Dim count As Integer = 0
           Dim remove As Boolean = False

           Dim BandwidthCollected As Boolean = False
           Dim DiskspaceCollected As Boolean = False

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", _
                                String.Format("Attempting to refresh the usage figures for the Plan Template {0}.", Me.Key))

           Try

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", _
                     String.Format("Attempting to refresh the usage figures for the Plan Template {0} Plan(s).", Me.Key))

               For Each fP In Me.Plans
                   tmpR = fP.RefreshUsage(IsRealTime)
                   ' Only failed child results are kept, so successful plan results do not build
                   ' up in r.
                   If tmpR.AllStatus = ResponseStatus.Failure Then
                       r.AppendChild(tmpR)
                   End If
               Next

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", _
                     String.Format("Completed the refresh of the usage figures for the Plan Template {0} Plan(s).", Me.Key))

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", _
                     String.Format("Attempting to refresh the usage figures for the Plan Template {0} Domains(s).", Me.Key))

               For Each domain As Domain In Me.Domains
                   tmpR = domain.RefreshUsage(IsRealTime)
                   If tmpR.AllStatus = ResponseStatus.Failure Then
                       r.AppendChild(tmpR)
                   End If
               Next

               'Extra Features
               For Each ef As ExtraFeature In Me.ExtraFeatures
                   ' Each extra feature's limits are walked by index, re-reading GetLimits on each
                   ' pass. After a delete the index stays put so the next limit shifts into that
                   ' slot, which requires the deleted limit to leave the list.
                   count = 0
                   While count < ef.GetLimits().Count
                       PTL = ef.GetLimits()(count)
                       remove = False
                       ' Only limits named MaxBandwidth or MaxDiskspace, compared
                       ' case-insensitively, are examined; others are stepped over. The first
                       ' assigned resource whose provider Guid equals that of the limit's parent
                       ' resource decides: if it does not collect the measure the limit is
                       ' deleted, otherwise the collected flag is set.
                       If (String.Compare(PTL.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0) OrElse (String.Compare(PTL.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                           For Each resource As PlanTemplateResource In Me.Resources
                               If resource.ProviderGuid.CompareTo(PTL.ParentResource.ProviderGuid) = 0 Then
                                   If String.Compare(PTL.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                       If Not resource.IsBandwidthCollected Then
                                           tmpR = PTL.Delete()
                                           If tmpR.Status = ResponseStatus.Success Then
                                               remove = True
                                           Else
                                               r.AppendChild(tmpR)
                                               ' Exit While leaves the limit walk for this feature.
                                               ' The check after that loop then ends the feature
                                               ' walk as well.
                                               Exit While
                                           End If
                                       Else
                                           BandwidthCollected = True
                                       End If

                                   ElseIf String.Compare(PTL.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                       If Not resource.IsDiskspaceCollected Then
                                           tmpR = PTL.Delete()
                                           If tmpR.Status = ResponseStatus.Success Then
                                               remove = True
                                           Else
                                               r.AppendChild(tmpR)
                                               Exit While
                                           End If
                                       Else
                                           DiskspaceCollected = True
                                       End If
                                   End If
                                   Exit For
                               End If
                           Next
                       End If
                       If Not remove Then
                           count += 1
                       End If

                   End While
                   ' r may already hold failures from the plan or domain refresh, so such a
                   ' failure also ends this loop after the first extra feature.
                   If r.AllStatus = ResponseStatus.Failure Then Exit For
               Next
               'Deleting Max Totals from ExtraFeatures

               For Each ef As ExtraFeature In Me.ExtraFeatures
                   PTL = Nothing
                   If Not BandwidthCollected Then PTL = ef.GetLimits.Entry("MaxTotalBandwidth|" & ef.ExtraFeatureId & "|00000000-0000-0000-0000-000000000000|0")
                   If PTL IsNot Nothing Then
                       tmpR = PTL.Delete
                       If tmpR.Status = ResponseStatus.Failure Then
                           r.AppendChild(tmpR)
                       End If
                   End If
                   PTL = Nothing
                   If Not DiskspaceCollected Then PTL = ef.GetLimits.Entry("MaxTotalDiskspace|" & ef.ExtraFeatureId & "|00000000-0000-0000-0000-000000000000|0")
                   If PTL IsNot Nothing Then
                       tmpR = PTL.Delete
                       If tmpR.Status = ResponseStatus.Failure Then
                           r.AppendChild(tmpR)
                       End If
                   End If
               Next

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", _
                     String.Format("Completed the refresh of the usage figures for the Plan Template {0} Domain(s).", Me.Key))

               If r.AllStatus = ResponseStatus.Success Then
                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", _
                     String.Format("Successfully refreshed the usage figures for the Plan Template {0}.", Me.Key))
                   r.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
               Else
                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", _
                         String.Format("Failed to refresh the usage figures for the Plan Template {0}.", Me.Key))
                   r.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
               End If
           Catch ex As Exception
               Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", _
                     String.Format("The exception {0} occurred while attempting to refresh Limit Usage figures for the Plan Template {1}.", ex.Message, Me.Key))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
               r.AdvancedErrors = String.Format("The following exception occurred while attempting to refresh Limit Usage figures: {0} for the Plan Template {1}.", ex.StackTrace, Me.Key)
           End Try

           Return r

       End Function

       ''' <summary>
       ''' Passing Nothing clears the current primary resource, and succeeds with code 22 when there
       ''' is none. Passing a resource marks it primary and returns code 11. Both branches update
       ''' the cached _primaryResource before checking the outcome, so even a failed call changes
       ''' what PrimaryResource returns. Success sets IsDirty, but nothing here calls Save.
       ''' </summary>
       Public Function SetPrimaryResource(ByRef PlanTemplateResourceRef As PlanTemplateResource) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                               String.Format("Attempting to set the Primary Resource for Plan Template Id {0}.", _planTemplateId))

           ' Demo logins are refused before the permission check, with Generic code 5. Most
           ' mutating functions below open with this same guard.
           If CoreEngine.GetInstance.IsCurrentLoginDemo Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                          "The current Login is for Demonstration only. A Primary Resource cannot be assigned.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
           ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
               Try
                   If PlanTemplateResourceRef Is Nothing Then
                       If PrimaryResource Is Nothing Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                              String.Format("Successfully removed the Primary Resource from Plan Template Id {0}.", _planTemplateId))
                           r.SetResponse(ResponseStatus.Success, 22, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                       Else
                           tmpR = PrimaryResource.SetPrimaryResource(False)
                           _primaryResource = Nothing
                           If tmpR.Status = ResponseStatus.Success Then
                               IsDirty = True
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                                  String.Format("Successfully removed the Primary Resource from Plan Template Id {0}.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Success, 22, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                                  String.Format("Failed to remove the Primary Resource from Plan Template Id {0}.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                               r.AppendChild(tmpR)
                           End If
                       End If
                   Else
                       tmpR = PlanTemplateResourceRef.SetPrimaryResource(True)
                       _primaryResource = PlanTemplateResourceRef
                       If tmpR.Status = ResponseStatus.Success Then
                           IsDirty = True
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                              String.Format("Successfully set Plan Template Resource Id {0} as Primary Resource for Plan Template Id {1}.", PlanTemplateResourceRef.ResourceId, _planTemplateId))
                           r.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                       Else
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                              String.Format("Failed to set a Plan Template Resource as Primary Resource for Plan Template Id {0}.", _planTemplateId))
                           r.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                           r.AppendChild(tmpR)
                       End If
                   End If
               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                      String.Format("The exception {0} occurred while attempting to set the Primary Resource.", ex.Message))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Primary Resource: {0}.", ex.StackTrace)
               End Try

           Else 'SecurityError
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", _
                          String.Format("The Account Id: {0} has insufficient permissions to set the Primary Resource to the Plan Template.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       ''' <summary>
       ''' Creates the plan through the overload below with IsAvailableToAllRoles set to False, then
       ''' allows each role in AccountRolesRef. A role failure sets the status to Failure and
       ''' appends the child, but the loop continues and the plan is kept. The exception handler
       ''' covers only the role step.
       ''' </summary>
       Public Function CreatePlan(ByVal Name As String, ByVal StartDate As DateTime, ByVal EndDate As Nullable(Of Date), ByVal IsShared As Boolean, ByRef AccountRolesRef As AccountRoleCollection, ByRef PlanRef As Plan) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                                          String.Format("Attempting to create Plan {0} for Account Id {1}.", Name, _accountId))
           r = CreatePlan(Name, StartDate, EndDate, IsShared, False, PlanRef)
           If r.Status = ResponseStatus.Success Then
               Try
                   For Each ar As AccountRole In AccountRolesRef
                       tmpR = PlanRef.AllowAccountRole(ar)
                       If tmpR.Status = ResponseStatus.Success Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                                 String.Format("Successfully Assigned Account Role Id {0} to Plan Id {1}.", ar.AccountRoleId, PlanRef.PlanId))
                       Else
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                                String.Format("Failed To Assign Account Role Id {0} to Plan Id {1}.", ar.AccountRoleId, PlanRef.PlanId))
                           r.Status = ResponseStatus.Failure
                           r.AppendChild(tmpR)
                       End If
                   Next
               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                     String.Format("The exception {0} occurred while attempting to permit Account Roles to access the Plan {1}.", ex.Message, PlanRef.PlanId))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to permit Account Roles to access the Plan: {0}.", ex.StackTrace)
               End Try
           End If
           Return r
       End Function

       ''' <summary>
       ''' A name already in Plans is refused with code 23. A missing EndDate is sent as VoidInteger
       ''' ticks, while StartDate ticks are sent as given, without ToUniversalTime, unlike
       ''' CreateExtraFeature. On success the new plan id becomes the result integer; the new plan
       ''' is not added to the cached Plans collection here.
       ''' </summary>
       Public Function CreatePlan(ByVal Name As String, ByVal StartDate As DateTime, ByVal EndDate As Nullable(Of Date), ByVal IsShared As Boolean, ByVal IsAvailableToAllRoles As Boolean, ByRef PlanRef As Plan) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim DateTicksEndDate As Long = Structures.VoidValue.VoidInteger

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                                          String.Format("Attempting to create Plan {0} for Account Id {1}.", Name, _accountId))

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                      "The current Login is for Demonstration only. A Plan cannot be created.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

           ElseIf PermissionEngine.GetInstance.CheckPermission("CreatePlan") Then
               Try
                   If Plans.ContainsName(Name, PlanRef) Then
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                          String.Format("Unable to create the Plan {0} as a Plan of this name already exists.", Name))
                       r.SetResponse(ResponseStatus.Failure, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError")
                   Else
                       If EndDate.HasValue Then DateTicksEndDate = EndDate.Value.Ticks
                       tmpR = PlanEngine.Create(_accountId, PlanTemplateId, Name, True, -1, StartDate.Ticks, DateTicksEndDate, IsShared, IsAvailableToAllRoles, PlanRef)
                       If tmpR.Status = ResponseStatus.Success Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                              String.Format("Successfully created Plan Id {0} for Plan Template Id {1}.", PlanRef.PlanId, _planTemplateId))
                           r.SetResponse(ResponseStatus.Success, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                           r.SetInteger(PlanRef.PlanId)
                       Else
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                              String.Format("Failed to create Plan for Plan Template Id {0}.", _planTemplateId))
                           r.SetResponse(ResponseStatus.Failure, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                           r.AppendChild(tmpR)
                       End If
                   End If
               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                       String.Format("The exception {0} occurred while attempting to create a Plan.", ex.Message))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan: {0}.", ex.StackTrace)
               End Try

           Else ' SecurityError
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlan", _
                       String.Format("The Account Id: {0} has insufficient permissions to create a Plan.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       Public Function AssignResource(ByRef ResourceRef As Resource, ByVal AllowStaticIps As Boolean) As Result
           Return AssignResource(ResourceRef, AllowStaticIps, True, True)
       End Function

       ''' <summary>
       ''' Scans Resources and stops at the first entry that either has the same ResourceId (update
       ''' path) or shares the type code of a type that forbids multiples (reject, code 11). The
       ''' first hit wins, so the order of Resources decides the outcome when both could apply. If
       ''' neither is found, a new PlanTemplateResource is created, added to _resources if loaded,
       ''' resource inheritance is switched off, and the template is saved.
       ''' </summary>
       Public Function AssignResource(ByRef ResourceRef As Resource, ByVal AllowStaticIps As Boolean, ByVal CollectBandwidth As Boolean, ByVal CollectDiskspace As Boolean) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim UpdatedPTR As PlanTemplateResource = Nothing
           Dim Match, TypeMatch As Boolean

           TypeMatch = False
           Match = False

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                                          String.Format("Attempting to assign a Resource to Plan Template Id {0}.", _planTemplateId))

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                      "The current Login is for Demonstration only. A Resource cannot be assigned.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

           ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
               Try

                   For Each UpdatedPTR In Resources
                       If UpdatedPTR.ResourceId = ResourceRef.ResourceId Then
                           Match = True
                           Exit For
                       ElseIf UpdatedPTR.Type.Code = ResourceRef.Type.Code AndAlso (Not UpdatedPTR.Type.IsMultiplePermitted) Then
                           TypeMatch = True
                           Exit For
                       End If
                   Next

                   If TypeMatch Then

                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                          String.Format("Unable to assign Resource (Resource Id: {0}, Type: {1}) to Plan Template {2} as a Resource of this type has already been assigned", ResourceRef.ResourceId, ResourceRef.Type.Code, ResourceRef.Type, PlanTemplateId))
                       r.SetResponse(ResponseStatus.Failure, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")

                   ElseIf Match Then
                       ' Re-assigning a resource that is already present only updates its three
                       ' settings and saves that row. The response uses the same success code 13
                       ' as a new assignment.
                       UpdatedPTR.AllowStaticIPs = AllowStaticIps
                       UpdatedPTR.IsBandwidthCollected = CollectBandwidth
                       UpdatedPTR.IsDiskspaceCollected = CollectDiskspace
                       tmpR = UpdatedPTR.Save

                       If tmpR.Status = ResponseStatus.Success Then
                           IsDirty = True
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                              String.Format("The specified Resource Id {0} has already been assigned to the Plan Template Id {1}", ResourceRef.ResourceId, _planTemplateId))
                           r.SetResponse(ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                       Else
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                              String.Format("Failed to assign Resource Id {0} to Plan Template Id {1}", ResourceRef.ResourceId, _planTemplateId))
                           r.SetResponse(ResponseStatus.Failure, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                           r.AppendChild(tmpR)
                       End If

                   Else
                       ' Created as non-primary, with the resource's own online service type code.
                       tmpR = PlanTemplateResourceEngine.Create(Me, ResourceRef, ResourceRef.OnlineServiceType.Code, AllowStaticIps, False, CollectBandwidth, CollectDiskspace, UpdatedPTR)
                       If tmpR.Status = ResponseStatus.Success Then
                           If Not _resources Is Nothing Then _resources.Add(UpdatedPTR)
                           ' A direct assignment makes the resource set the template's own, so
                           ' inheritance is cleared and saved. _allResources and
                           ' _availableResources are not reset here.
                           _isResourcesInherited = False
                           IsDirty = True
                           tmpR = Save()
                           If tmpR.Status = ResponseStatus.Success Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                                  String.Format("Successfully assigned Resource Id {0} to Plan Template Id {1}", ResourceRef.ResourceId, _planTemplateId))
                               r.SetResponse(ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                               ' Returns the new entry's key; template 12 and resource 7 give
                               ' "12|7", the same form AvailableResources looks up.
                               r.SetString(_planTemplateId & "|" & ResourceRef.ResourceId)
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                                  String.Format("Failed to assign Resource Id {0} to Plan Template Id {1}", ResourceRef.ResourceId, _planTemplateId))
                               r.SetResponse(ResponseStatus.Failure, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                               r.AppendChild(tmpR)
                           End If
                       Else
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                              String.Format("Failed to create a Plan Template Resource to assign Resource Id {0} to Plan Template Id {1}", ResourceRef.ResourceId, _planTemplateId))
                           r.SetResponse(ResponseStatus.Failure, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                           r.AppendChild(tmpR)
                       End If
                   End If
               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                      String.Format("The exception {0} occurred while attempting to assign a Resource to a Plan Template.", ex.Message))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Resource to a Plan Template: {0}.", ex.StackTrace)
               End Try
           Else 'SecurityError
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", _
                      String.Format("The Account Id: {0} has insufficient permissions to create a Plan Template.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       Public Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As Enumerators.DnsTemplateTypeEnum) As Result
           ' Preference given but no resource. Forwards to the full overload with Nothing, so the
           ' entry is created with VoidInteger as its resource id.
           Return AddDnsTemplate(DnsRecordName, DnsRecordData, DnsRecordPreference, TemplateType, Nothing)
       End Function

       Public Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal TemplateType As Enumerators.DnsTemplateTypeEnum) As Result
           ' Without a preference, this call goes through the overload that refuses MX records.
           Return AddDnsTemplate(DnsRecordName, DnsRecordData, TemplateType, Nothing)
       End Function

       ''' <summary>
       ''' Main DNS template creator. It is refused while DNS templates are inherited (code 33). A
       ''' supplied resource must appear in Resources by ResourceId; with no resource, VoidInteger
       ''' is passed as the resource id. On success the new id becomes the result integer, and the
       ''' entry is appended to _dnsTemplates if loaded.
       ''' </summary>
       Public Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As Enumerators.DnsTemplateTypeEnum, ByRef PlanTemplateResourceRef As PlanTemplateResource) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim DnsTemplateRef As DnsTemplate = Nothing
           Dim PlanTemplateRId As Integer = Structures.VoidValue.VoidInteger

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                                          String.Format("Attempting to add a DNS Template to Plan Template Id {0}.", _planTemplateId))

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                      "The current Login is for Demonstration only. A DNS Template cannot be added to a Plan Template.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

           ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
               If _isDnsTemplatesInherited Then
                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                      String.Format("Unable to add a DNS Template to Plan Template Id {0} as the DNS Template are inherited.", _planTemplateId))
                   r.SetResponse(ResponseStatus.Failure, 33, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
               Else
                   If Not PlanTemplateResourceRef Is Nothing Then PlanTemplateRId = PlanTemplateResourceRef.ResourceId

                   Try

                       ' Applies only when a resource was supplied: its ResourceId must be in
                       ' Resources, otherwise code 13 is returned and nothing is created.
                       If PlanTemplateRId <> Structures.VoidValue.VoidInteger AndAlso (PlanTemplateRId = Structures.VoidValue.VoidInteger OrElse Not Me.Resources.Contains(PlanTemplateResourceRef.ResourceId)) Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                              String.Format("The Plan Template Resource (Plan Template Id: {0}, Resource Id: {1}) is not assigned to Plan Template Id {2}.", PlanTemplateResourceRef.PlanTemplateId, PlanTemplateResourceRef.ResourceId, _planTemplateId))
                           r.SetResponse(ResponseStatus.Failure, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")

                       Else
                           tmpR = DnsTemplateEngine.GetInstance.Create(_planTemplateId, PlanTemplateRId, DnsRecordName, DnsRecordData, DnsRecordPreference, TemplateType, DnsTemplateRef)
                           If tmpR.Status = ResponseStatus.Success Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                               String.Format("Successfully added DNS Template Id {0} to Plan Template Id {1}.", DnsTemplateRef.DnsTemplateId, DnsTemplateRef.PlanTemplateId))
                               r.SetResponse(ResponseStatus.Success, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                               r.SetInteger(DnsTemplateRef.DnsTemplateId)

                               If Not _dnsTemplates Is Nothing Then _dnsTemplates.Add(DnsTemplateRef)

                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                                  String.Format("Failed to add DNS Template to Plan Template Id {0}.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Failure, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                               r.AppendChild(tmpR)
                           End If
                       End If

                   Catch ex As Exception
                       Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                         String.Format("The exception {0} occurred while attempting to add a DNS Template to a Plan Template.", ex.Message))
                       r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                       r.AdvancedErrors = String.Format("The following exception occurred while attempting to add a DNS Template to a Plan Template: {0}.", ex.StackTrace)
                   End Try

               End If

           Else 'Permission Error
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                     String.Format("The Account Id: {0} has insufficient permissions to add a DNS Template to a Plan Template.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       ''' <summary>
       ''' MX entries need a preference, so they are refused here with code 14. Other types forward
       ''' with VoidInteger as the preference.
       ''' </summary>
       Public Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal TemplateType As Enumerators.DnsTemplateTypeEnum, ByRef PlanTemplateResourceRef As PlanTemplateResource) As Result
           Dim r As Result = Nothing
           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                                          String.Format("Attempting to add a DNS Template to Plan Template Id {0} with no DNS Record Preference.", _planTemplateId))

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                         "The current Login is for Demonstration only. A DNS Template cannot be added to a Plan Template.")
               r = New Result()
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
           ElseIf TemplateType = Enumerators.DnsTemplateTypeEnum.MX Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", _
                         "An Attempt Was Made To Set A Dns Template Entry Of Type MX With No DNS Record Preference.")
               r = New Result()
               r.SetResponse(ResponseStatus.Failure, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")

           Else
               r = AddDnsTemplate(DnsRecordName, DnsRecordData, Structures.VoidValue.VoidInteger, TemplateType, PlanTemplateResourceRef)
           End If

           Return r

       End Function

       Public Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal TemplateType As Enumerators.DnsTemplateTypeEnum, ByRef PlanTemplateResourceRef As PlanTemplateResource) As Result
           ' Record data defaults to String.Empty, and the call goes through the preference-free
           ' overload above.
           Return AddDnsTemplate(DnsRecordName, String.Empty, TemplateType, PlanTemplateResourceRef)
       End Function

       Public Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As Enumerators.DnsTemplateTypeEnum, ByRef PlanTemplateResourceRef As PlanTemplateResource) As Result
           ' Record data defaults to String.Empty, with the given preference passed straight to
           ' the full overload.
           Return AddDnsTemplate(DnsRecordName, String.Empty, DnsRecordPreference, TemplateType, PlanTemplateResourceRef)
       End Function

       ''' <summary>
       ''' Needs CreateProvisioningMethod rather than UpdatePlanTemplate. The method must belong, by
       ''' its Key, to a service or service extension of an assigned resource. A provision is then
       ''' created with run order Methods.Count + 1, so three existing methods give run order 4.
       ''' Provisioning inheritance is switched off and the template saved. Returns the provision id
       ''' on success, or code 16 when no owning service is found.
       ''' </summary>
       Public Function AssignMethod(ByVal FriendlyName As String, ByRef ServiceMethodRef As ServiceMethod) As Result
           Dim r As New Result
           Dim tmpPTP As PlanTemplateProvision = Nothing
           Dim Match As Boolean = False
           Dim parentResult As Result = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                                          String.Format("Attempting to assign a Provisioning Method to Plan Template Id {0}.", _planTemplateId))

           Try

               If CoreEngine.GetInstance.IsCurrentLoginDemo Then

                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                        "The current Login is for Demonstration only. A Provisioning Method cannot be added to a Plan Template.")
                   r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

               ElseIf PermissionEngine.GetInstance.CheckPermission("CreateProvisioningMethod") Then
                   For Each ptr As PlanTemplateResource In Me.Resources
                       For Each ps As Service In ptr.Services
                           ' A plain-service hit does not leave the loop at once. The extension
                           ' scan still runs before the Match check breaks out of both loops.
                           If ps.Methods.Contains(ServiceMethodRef.Key) Then Match = True
                           For Each se As ServiceExtension In ps.Extensions
                               If se.Methods.Contains(ServiceMethodRef.Key) Then
                                   Match = True
                                   Exit For
                               End If
                           Next
                           If Match Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                                  String.Format("A matching Service has been found to contain the Provisioning Method {0}.", ServiceMethodRef.Name))
                               Exit For
                           End If
                       Next

                       If Match Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                                 String.Format("A matching Service has been found to contain the Provisioning Method {0}.", ServiceMethodRef.Name))
                           Exit For
                       End If
                   Next

                   If Match Then
                       parentResult = PlanTemplateProvisionEngine.GetInstance.Create(_planTemplateId, ServiceMethodRef.MethodId, Me.Methods.Count + 1, FriendlyName, tmpPTP)
                       If parentResult.Status = ResponseStatus.Success Then
                           If Not _templateMethods Is Nothing Then _templateMethods.Add(tmpPTP)
                           ' Adding a method makes the provisioning list the template's own, so
                           ' inheritance is cleared and then saved.
                           _isProvisioningInherited = False
                           IsDirty = True
                           parentResult = Save()
                           If parentResult.Status = ResponseStatus.Success Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                                                         String.Format("Successfully created Provisioning Method Id {0} on Plan Template Id {1}.", tmpPTP.ProvisionId, _planTemplateId))
                               r.SetResponse(ResponseStatus.Success, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                               r.SetInteger(tmpPTP.ProvisionId)
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                                                         String.Format("Failed to create Provisioning Method {0} on Plan Template Id {1}.", FriendlyName, _planTemplateId))
                               r.SetResponse(ResponseStatus.Failure, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                               r.AppendChild(parentResult)
                           End If
                       Else
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                                                         String.Format("Failed to create Plan Template Provision for Plan Template Id {0}.", _planTemplateId))
                           r.SetResponse(ResponseStatus.Failure, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                           r.AppendChild(parentResult)
                       End If
                   Else
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                                                     String.Format("failed to locate Service Method to Plan Template Id {0}.", _planTemplateId))
                       r.SetResponse(ResponseStatus.Failure, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                   End If

               Else ' SecurityError
                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                          String.Format("The Account Id: {0} has insufficient permissions to assign a Provisioning Method to a Plan Template.", SystemSetting.CurrentLogin.AccountId))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
               End If
           Catch ex As Exception
               Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AssignMethod", _
                  String.Format("The exception {0} occurred while attempting to assign a Provisioning Method to a Plan Template.", ex.Message))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
               r.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Provisioning Method to a Plan Template: {0}.", ex.StackTrace)
           End Try

           Return r
       End Function

       Public Function CreateDomain(ByVal DomainName As String, ByRef PreferredServicesRef As ServiceCollection) As Result
           Return CreateDomain(DomainName, False, PreferredServicesRef, Nothing)
       End Function

       Public Function CreateDomain(ByVal DomainName As String, ByRef PreferredServicesRef As ServiceCollection, ByRef ExcludedResourcesRef As List(Of Integer)) As Result
           Return CreateDomain(DomainName, False, PreferredServicesRef, ExcludedResourcesRef)
       End Function

       ''' <summary>
       ''' CheckLicence runs first, and its Result becomes the object returned, so a licence failure
       ''' comes back as is. Only logins whose account has no parent may create a domain here;
       ''' others get a SecurityError. Parked domains are created without services, set to Parked
       ''' and counted against MaxParkedDomains. Other domains go through InstallDomain, are created
       ''' with the chosen services, set to Active, counted against MaxDomains, and get their
       ''' service settings applied.
       ''' </summary>
       Public Function CreateDomain(ByVal DomainName As String, ByVal IsParked As Boolean, ByRef PreferredServicesRef As ServiceCollection, ByRef ExcludedResourcesRef As List(Of Integer)) As Result
           Dim r As Result = Nothing
           Dim tmpR As Result = Nothing
           Dim TargetServices As New ServiceCollection
           Dim limits As New OnlineServiceLimitList
           Dim newDomain As Domain = Nothing
           Dim tmpService As Service = Nothing
           Dim DateCreated As DateTime = DateTime.UtcNow

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                    String.Format("Attempting to create Domain {0} against Plan Template Id {1}.", DomainName, _planTemplateId))

           r = Domain.CheckLicence(LimitCheckEnum.Reached)
           If r.Status = ResponseStatus.Success Then

               If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                      "The current Login is for Demonstration only. A Domain cannot be created against a Plan Template.")
                   r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
               ElseIf Not SystemSetting.CurrentLogin.ParentAccount.HasParent Then
                   Try

                       ' A name that Domain.Exists reports is refused with code 17 before either
                       ' path runs.
                       If Domain.Exists(DomainName) Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                                String.Format("Unable to create Domain {0} as the specified Domain already exists.", DomainName))
                           r.SetResponse(ResponseStatus.Failure, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                       Else
                           If IsParked Then

                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                                              String.Format("Attempting to create Domain {0} as parked.", DomainName))
                               ' Built with id -1 and then created with Nothing as its services,
                               ' because the parked path installs none.
                               newDomain = New Domain(-1, 1, DomainName, _accountId, Structures.VoidValue.VoidInteger, _planTemplateId, DateCreated, DateCreated)
                               tmpR = DomainEngine.Create(newDomain, Nothing)
                               r.AppendChild(tmpR)

                               If tmpR.Status = ResponseStatus.Success Then
                                   tmpR = newDomain.SetStatus(DomainStatusEnum.Parked)
                                   If tmpR.Status = ResponseStatus.Success Then
                                       ' Each step runs only after the previous one succeeded.
                                       ' Here the MaxParkedDomains usage is raised by 1.
                                       tmpR = newDomain.GetLimit("MaxParkedDomains", System.Guid.Empty, 0).SetUsage(1, SOLTAVIK.Base.Enumerators.LimitActionType.Add, True)
                                       r.AppendChild(tmpR)
                                   End If
                               End If

                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                                              String.Format("Attempting to create Domain {0}.", DomainName))

                               ' InstallDomain fills TargetServices, limits and newDomain by
                               ' reference. TargetServices is then passed to DomainEngine.Create.
                               tmpR = DomainEngine.InstallDomain(DomainName, SystemSetting.CurrentLogin.ParentAccount, Me, PreferredServicesRef, ExcludedResourcesRef, TargetServices, limits, newDomain)

                               r.AppendChild(tmpR)
                               If tmpR.Status = ResponseStatus.Success Then

                                   tmpR = DomainEngine.Create(newDomain, TargetServices)
                                   r.AppendChild(tmpR)
                                   If tmpR.Status = ResponseStatus.Success Then
                                       tmpR = newDomain.SetStatus(DomainStatusEnum.Active)
                                       If tmpR.Status = ResponseStatus.Success Then
                                           tmpR = newDomain.GetLimit("MaxDomains", System.Guid.Empty, 0).SetUsage(1, SOLTAVIK.Base.Enumerators.LimitActionType.Add, True)
                                           r.AppendChild(tmpR)

                                           If tmpR.Status = ResponseStatus.Success AndAlso newDomain.SetServiceSettings(r) Then
                                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                                                 String.Format("Successfully applied the Service Settings for the Domain {0}.", DomainName))
                                           End If
                                       End If
                                   End If

                               End If
                           End If
                           ' tmpR holds the result of the last step that ran, so the first failing
                           ' step decides. Example: if SetStatus fails, the usage step is skipped
                           ' and that failure selects the failure branch.
                           If tmpR.Status = ResponseStatus.Success Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                                              String.Format("Successfully created Domain {0} against Plan Template Id {1}.", DomainName, _planTemplateId))
                               r.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                               ' On success the result integer is the new domain's
                               ' OnlineServiceId. The template's Methods then run against the
                               ' domain; a provisioning failure is only appended as a child, and
                               ' the created domain stays.
                               r.SetInteger(newDomain.OnlineServiceId)
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", String.Format("Preparing to Execute Provisioning Methods for the Domain {0}.", newDomain.Name))
                               tmpR = OnlineServiceEngine.ExecuteProvisionMethods(newDomain, Methods, Nothing)
                               If tmpR.Status = ResponseStatus.Failure Then
                                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", String.Format("Failed to Execute Provisioning Methods for the Domain {0}.", newDomain.Name))
                                   r.AppendChild(tmpR)
                               End If
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                                     String.Format("Successfully created Domain {0} against Plan Template Id {1}.", DomainName, _planTemplateId))
                               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                           End If
                       End If
                   Catch ex As Exception
                       Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                                 String.Format("The exception {0} occurred while attempting to assign a create a Domain against Plan Template.", ex.Message))
                       r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                       r.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Domain against a Plan Template: {0}.", ex.StackTrace)
                   End Try
               Else
                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDomain", _
                          String.Format("The Account Id: {0} has insufficient permissions to create a Domain against a Plan Template.", SystemSetting.CurrentLogin.AccountId))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
               End If
           End If
           Return r
       End Function

       ''' <summary>
       ''' Copies the template under a new name. It creates the template row with the same account,
       ''' package and inheritance flags, then copies its resources, provisioning methods with
       ''' parameters, DNS templates and extra features, in that order. Each stage runs only if the
       ''' last call of the previous stage succeeded, and each stops at its first failure. On any
       ''' failure the partial copy is removed through its own Delete. Returns the new id on success
       ''' (code 16).
       ''' </summary>
       Public Function Copy(ByVal TemplateName As String) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim tmpPT As PlanTemplate = Nothing
           Dim tmpPTP As PlanTemplateProvision = Nothing
           Dim tmpDNST As DnsTemplate = Nothing
           Dim tmpPTRO As PlanTemplateResource = Nothing
           Dim tmpPTPP As PlanTemplateProvisionParameter = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                                         String.Format("Attempting to copy Plan Template Id {0}.", _planTemplateId))

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                          "The current Login is for Demonstration only. A Plan Template cannot be copied.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

           ElseIf PermissionEngine.GetInstance.CheckPermission("CreatePlanTemplate") Then
               Try
                   tmpR = PlanTemplateEngine.Create(_accountId, TemplateName, _packageId, _isResourcesInherited, _isProvisioningInherited, _isDnsTemplatesInherited, tmpPT)

                   If tmpR.Status = ResponseStatus.Success Then
                       ' An empty stage leaves tmpR holding the earlier success, so the next stage
                       ' still runs.
                       For Each ptr As PlanTemplateResource In Resources
                           tmpR = PlanTemplateResourceEngine.Create(tmpPT, ptr, ptr.OnlineServiceType.Code, ptr.AllowStaticIPs, ptr.IsPrimary, ptr.IsBandwidthCollected, ptr.IsDiskspaceCollected, tmpPTRO)
                           If tmpR.Status = ResponseStatus.Failure Then
                               r.AppendChild(tmpR)
                               Exit For
                           Else
                               ' Resources flagged IsDistributedToPrimaryResource also get
                               ' SetPrimaryResource(True) on the copy.
                               If ptr.IsDistributedToPrimaryResource Then
                                   tmpR = tmpPTRO.SetPrimaryResource(True)
                                   If tmpR.Status = ResponseStatus.Failure Then
                                       r.AppendChild(tmpR)
                                       Exit For
                                   End If
                               End If
                           End If
                       Next

                       If tmpR.Status = ResponseStatus.Success Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                              String.Format("Successfully copied Resources from Plan Template Id {0}. Attempting to copy Provisioning Methods", _planTemplateId))
                           ' Methods and DnsTemplates yield the parent's items when this template
                           ' inherits them. Those items are then copied as rows of the new
                           ' template, even though its flags also say inherited.
                           For Each ptpp As PlanTemplateProvision In Methods
                               tmpR = PlanTemplateProvisionEngine.GetInstance.Create(tmpPT.PlanTemplateId, ptpp.ProviderMethodId, ptpp.RunOrder, ptpp.FriendlyName, tmpPTP)
                               If tmpR.Status = ResponseStatus.Success Then
                                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                                                  String.Format("Successfully copied Provisioning Method Id {0} from Plan Template Id {1}. Attempting to copy Provisioning Method Parameters", tmpPTP.ProviderMethodId, _planTemplateId))
                                   For Each ptppp As PlanTemplateProvisionParameter In ptpp.Parameters
                                       ' Copies every parameter attribute and its value onto the
                                       ' new provision, and adds each created parameter to that
                                       ' provision's Parameters collection.
                                       tmpR = PlanTemplateProvisionParameterEngine.Create(tmpPTP.ProvisionId, ptppp.ParameterId, ptppp.ProviderMethodId, ptppp.Name, ptppp.FriendlyName, ptppp.Type, ptppp.ReferenceGuid, ptppp.RegularExpression, ptppp.MinimumValue, ptppp.MaximumValue, ptppp.DefaultValue, ptppp.PossibleValues, ptppp.IsRequired, ptppp.AllowTagText, ptppp.PermittedTags, ptppp.Value, tmpPTPP)
                                       If tmpR.Status = ResponseStatus.Success Then
                                           tmpPTP.Parameters.Add(tmpPTPP)
                                       Else
                                           r.AppendChild(tmpR)
                                           Exit For
                                       End If
                                   Next
                               Else
                                   r.AppendChild(tmpR)
                                   Exit For
                               End If
                           Next

                           If tmpR.Status = ResponseStatus.Success Then

                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                                  String.Format("Successfully copied Provisioning Methods from Plan Template Id {0}. Successfully copied Provisioning Methods. Attempting to copy DNS Templates.", _planTemplateId))

                               For Each dnst As DnsTemplate In DnsTemplates
                                   tmpR = DnsTemplateEngine.GetInstance.Create(tmpPT.PlanTemplateId, dnst.ResourceId, dnst.DnsRecordName, dnst.DnsRecordData, dnst.DnsRecordPreference, dnst.TemplateType, tmpDNST)
                                   If tmpR.Status = ResponseStatus.Failure Then
                                       r.AppendChild(tmpR)
                                       Exit For
                                   End If
                               Next
                               If tmpR.Status = ResponseStatus.Success Then

                                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                                      String.Format("Successfully copied DNS Templates from Plan Template Id {0}. Attempting to copy Extra Features.", _planTemplateId))

                                   For Each ef As ExtraFeature In Me.ExtraFeatures
                                       ' Each extra feature copies itself onto the new template
                                       ' under its existing name.
                                       tmpR = ef.Copy(ef.Name, tmpPT)
                                       If tmpR.Status = ResponseStatus.Failure Then
                                           r.AppendChild(tmpR)
                                           Exit For
                                       End If
                                   Next

                               End If

                           End If
                       End If
                   Else
                       r.AppendChild(tmpR)
                   End If

                   ' r holds only failures appended above. AllStatus therefore decides between
                   ' returning the new id and deleting the partial copy.
                   If r.AllStatus = ResponseStatus.Success Then

                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                          String.Format("Successfully copied Extra Features from Plan Template Id {0}.", _planTemplateId))

                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                          String.Format("Successfully copied Plan Template Id {0}.", _planTemplateId))
                       r.SetResponse(ResponseStatus.Success, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                       r.SetInteger(tmpPT.PlanTemplateId)

                   Else
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                         String.Format("Failed to copy Plan Template Id {0}.", _planTemplateId))
                       r.SetResponse(ResponseStatus.Failure, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                       If Not tmpPT Is Nothing Then
                           ' Cleanup goes through the copy's Delete, so it needs
                           ' DeletePlanTemplate and follows that method's teardown order.
                           tmpR = tmpPT.Delete
                           If tmpR.Status = ResponseStatus.Failure Then r.AppendChild(tmpR)
                       End If
                   End If
               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                      String.Format("The exception {0} occurred while attempting to copy a a Plan Template.", ex.Message))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to copy a Plan Template: {0}.", ex.StackTrace)
               End Try
           Else 'SecurityError

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                  String.Format("The Account Id: {0} has insufficient permissions to copy a Plan Template.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       ''' <summary>
       ''' Setting the current value returns success code 3 at once. Otherwise the flag changes
       ''' first. Turning inheritance on deletes every own resource row through DeleteAll; turning
       ''' it off copies resources from the parent. Any copy or delete failure restores the previous
       ''' flag and clears IsDirty, and rows created before the failure remain. On success the
       ''' template is saved.
       ''' </summary>
       Public Function InheritResources(ByVal Inherit As Boolean) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim ParentAdded As Boolean = True
           ' Kept so that a failure can put the flag back.
           Dim staticInherited As Boolean = _isResourcesInherited
           Dim tmpPTR As PlanTemplateResource = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                String.Format("Attempting to inherit Resources for Plan Template Id {0}.", _planTemplateId))

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                          "The current Login is for Demonstration only. A Plan Template cannot have it's inheritance changed.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

           ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
               Try

                   If _isResourcesInherited = Inherit Then
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                 String.Format("An attempt was made to set the Plan Templates (Plan Template Id: {0}) Resource Inheritance to {1}, which is the current inheritance setting", _planTemplateId, Inherit.ToString))
                       r.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                       Return r
                   Else
                       _isResourcesInherited = Inherit

                       If Inherit Then

                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                     String.Format("Attempting to delete all Plan Template Resources for Plan Template Id: {0}.", _planTemplateId))

                           tmpR = PlanTemplateResourceEngine.DeleteAll(_planTemplateId)
                           If tmpR.Status = ResponseStatus.Success Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                         String.Format("Successfully deleted all Plan Template Resources for Plan Template Id: {0}.", _planTemplateId))
                               ' Dropping the cache makes the next Resources read reload from the
                               ' store.
                               _resources = Nothing
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                        String.Format("Failed to delete all Plan Template Resources for Plan Template Id: {0}.", _planTemplateId))
                               ParentAdded = False
                               r.AppendChild(tmpR)
                           End If
                       Else

                           If ParentPackage Is Nothing Then

                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                         String.Format("Attempting to copy all Plan Template Resources for Plan Template Id: {0} from Parent Plan Template Id {1}.", _planTemplateId, ParentPackage.ParentPlan.ParentTemplate.PlanTemplateId))

                               For Each ptr As PlanTemplateResource In ParentPackage.ParentPlan.ParentTemplate.Resources
                                   tmpR = PlanTemplateResourceEngine.Create(Me, ptr, ptr.OnlineServiceType.Code, ptr.AllowStaticIPs, ptr.IsPrimary, ptr.IsBandwidthCollected, ptr.IsDiskspaceCollected, tmpPTR)
                                   If tmpR.Status = ResponseStatus.Failure Then
                                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                         String.Format("Failed to copy Plan Template Resource for Plan Template Id: {0}.", _planTemplateId))
                                       ParentAdded = False
                                       r.AppendChild(tmpR)
                                       Exit For
                                   Else
                                       Resources.Add(tmpPTR)
                                   End If
                               Next
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                         String.Format("Attempting to copy all Plan Template Resources for Plan Template Id: {0} from Parent Package Id {1}.", _planTemplateId, ParentPackage.PackageId))
                               Dim parentCopy As PlanTemplateResource = Nothing
                               ' Copies each parent package resource that the parent template also
                               ' lists. The copy takes the parent template's settings but the
                               ' resource's own online service type code. Package resources absent
                               ' from the parent template are skipped.
                               For Each resource As Resource In ParentPackage.AllResources
                                   parentCopy = Nothing
                                   If ParentPackage.ParentPlan.ParentTemplate.Resources.Contains(ParentPackage.ParentPlan.ParentTemplate.PlanTemplateId, resource.ResourceId, parentCopy) Then
                                       tmpR = PlanTemplateResourceEngine.Create(Me, resource, resource.OnlineServiceType.Code, parentCopy.AllowStaticIPs, parentCopy.IsPrimary, parentCopy.IsBandwidthCollected, parentCopy.IsDiskspaceCollected, tmpPTR)
                                       If tmpR.Status = ResponseStatus.Failure Then
                                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                             String.Format("Failed to copy Plan Template Resource for Plan Template Id: {0}.", _planTemplateId))
                                           ParentAdded = False
                                           r.AppendChild(tmpR)
                                           Exit For
                                       Else
                                           Resources.Add(tmpPTR)
                                       End If
                                   End If
                               Next
                           End If
                       End If
                   End If

                   If ParentAdded Then
                       IsDirty = True
                       tmpR = Save()
                       If tmpR.Status = ResponseStatus.Success Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                              String.Format("Successfully set inheritance for Plan Template Resources for Plan Template Id: {0}.", _planTemplateId))
                           r.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                       Else
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                                String.Format("Failed to set inheritance for Plan Template Resources for Plan Template Id: {0}.", _planTemplateId))
                           r.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                           r.AppendChild(tmpR)
                       End If
                   Else ' Error Updating PlanTemplateResources
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                            String.Format("Failed to set inheritance for Plan Template Resources for Plan Template Id: {0}.", _planTemplateId))
                       r.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                       ' Rollback of the flag change made before the work. IsDirty is cleared, so
                       ' a later Save will not persist the changed value.
                       _isResourcesInherited = staticInherited
                       IsDirty = False
                   End If

               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                       String.Format("The exception {0} occurred while set the inheritance for a Plan Template.", ex.Message))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to set the inheritance for a Plan Template: {0}.", ex.StackTrace)
               End Try

           Else 'SecurityError
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritResources", _
                  String.Format("The Account Id: {0} has insufficient permissions to set the inheritance for a Plan Template.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       ''' <summary>
       ''' Setting the current value returns success code 4. Turning inheritance on deletes this
       ''' template's methods one by one while the flag is still False, so Methods yields the own
       ''' list. The flag changes only after every step has succeeded, and the template is then
       ''' saved.
       ''' </summary>
       Public Function InheritProvisioning(ByVal Inherit As Boolean) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim tmpPTP As PlanTemplateProvision = Nothing
           Dim ParentAdded As Boolean = True

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritProvisioning", _
                                String.Format("Attempting to inherit Provisioning for Plan Template Id {0}.", _planTemplateId))

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritProvisioning", _
                          "The current Login is for Demonstration only. A Plan Template cannot have it's Provisioing inheritance changed.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
           ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
               Try
                   If _isProvisioningInherited = Inherit Then
                       r.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritProvisioning", _
                                 String.Format("An attempt was made to set the Plan Templates (Plan Template Id: {0}) Provisioning Inheritance to {1}, which is the current inheritance setting", _planTemplateId, Inherit.ToString))
                   Else
                       If Inherit Then
                           ' Deletes item 0 and re-reads Count on each pass, so each delete must
                           ' remove the item from Methods or the loop meets it again.
                           While Methods.Count <> 0
                               tmpR = Me.Methods(0).Delete()
                               If tmpR.Status = ResponseStatus.Failure Then
                                   r.AppendChild(tmpR)
                                   ParentAdded = False
                                   Exit While
                               End If
                           End While
                       Else
                           ' Turning inheritance off copies each of the parent template's methods
                           ' with its run order and friendly name, then copies every parameter
                           ' value onto the new method. A failed method create is recorded and
                           ' clears ParentAdded, so the save below does not run.
                           For Each ptosp As PlanTemplateProvision In ParentPackage.ParentPlan.ParentTemplate.Methods
                               tmpR = PlanTemplateProvisionEngine.GetInstance.Create(_planTemplateId, ptosp.ProviderMethodId, ptosp.RunOrder, ptosp.FriendlyName, tmpPTP)
                               If tmpR.Status = ResponseStatus.Success Then
                                   ' A failed SetParameter exits only the parameter loop. Later
                                   ' parent methods are still copied, but ParentAdded is already
                                   ' False, so no save follows.
                                   For Each ptppp As PlanTemplateProvisionParameter In ptosp.Parameters
                                       tmpR = tmpPTP.SetParameter(ptppp.ParameterId, ptppp.GetValue)
                                       If tmpR.Status = ResponseStatus.Failure Then
                                           r.AppendChild(tmpR)
                                           ParentAdded = False
                                           Exit For
                                       End If
                                   Next
                               Else
                                   r.AppendChild(tmpR)
                                   ParentAdded = False
                                   Exit For
                               End If
                           Next
                       End If

                       If ParentAdded Then
                           _isProvisioningInherited = Inherit
                           IsDirty = True
                           tmpR = Save()
                           If tmpR.Status = ResponseStatus.Success Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritProvisioning", _
                                         String.Format("Successfully set Plan Template Id {0} to inherit Provisioning.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritProvisioning", _
                                         String.Format("Failed to set Plan Template Id {0} to inherit Provisioning.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                               r.AppendChild(tmpR)
                           End If
                       End If
                   End If
               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "InheritProvisioning", _
                       String.Format("The exception {0} occurred while set the Provisioning inheritance for a Plan Template.", ex.Message))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Proviioning inheritance for a Plan Template: {0}.", ex.StackTrace)
               End Try

           Else 'SecurityError
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritProvisioning", _
                 String.Format("The Account Id: {0} has insufficient permissions to set the Provisioning inheritance for a Plan Template.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       ''' <summary>
       ''' Setting the current value returns success code 9. The flag changes before the work and is
       ''' restored on failure. Turning inheritance on deletes the DnsTemplates entries owned by
       ''' this template; turning it off copies each parent entry through AddDnsTemplate, which
       ''' checks permissions again and requires any linked resource to be in this template's
       ''' Resources.
       ''' </summary>
       Public Function InheritTemplates(ByVal Inherit As Boolean) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim tmpDNST As DnsTemplate = Nothing
           Dim ParentAdded As Boolean = True
           Dim ct As Integer = 0
           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritTemplates", _
                                String.Format("Attempting to inherit DNS Templates for Plan Template Id {0}.", _planTemplateId))

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritTemplates", _
                          "The current Login is for Demonstration only. A Plan Template cannot have it's DNS Template inheritance changed.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

           ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
               Try
                   If _isDnsTemplatesInherited = Inherit Then
                       r.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritTemplates", _
                                         String.Format("An attempt was made to set the Plan Templates (Plan Template Id: {0}) Template Inheritance to {1}, which is the current inheritance setting", _planTemplateId, Inherit.ToString))
                   Else
                       If Inherit Then
                           _isDnsTemplatesInherited = Inherit ' Has to be set so the Item Can be Deleted
                           ct = 0
                           ' Walks by index: entries owned by another template are stepped over,
                           ' and after a delete the index stays so the next entry shifts in.
                           ' DnsTemplates is re-read on each pass and reloads while IsDirty is
                           ' True.
                           While (ct < DnsTemplates.Count)
                               tmpDNST = DnsTemplates(ct)
                               If tmpDNST.PlanTemplateId = _planTemplateId Then
                                   tmpR = tmpDNST.Delete()
                                   If tmpR.Status = ResponseStatus.Failure Then
                                       r.AppendChild(tmpR)
                                       ParentAdded = False
                                       ' Restores the flag so the template keeps its own list
                                       ' after a failed delete.
                                       _isDnsTemplatesInherited = Not Inherit
                                       Exit While
                                   End If
                               Else
                                   ct = ct + 1
                               End If
                           End While
                       Else
                           _isDnsTemplatesInherited = Inherit ' Has to be set so it will inherit from the parent

                           For Each tmpPDnst As DnsTemplate In ParentPackage.ParentPlan.ParentTemplate.DnsTemplates
                               ' A parent entry tied to a resource this template lacks fails
                               ' AddDnsTemplate with code 13. That failure aborts the copy and
                               ' restores the flag.
                               tmpR = AddDnsTemplate(tmpPDnst.DnsRecordName, tmpPDnst.DnsRecordData, tmpPDnst.DnsRecordPreference, tmpPDnst.TemplateType, tmpPDnst.Resource)
                               If tmpR.Status = ResponseStatus.Failure Then
                                   r.AppendChild(tmpR)
                                   ParentAdded = False
                                   _isDnsTemplatesInherited = Not Inherit
                                   Exit For
                               End If
                           Next
                       End If

                       If ParentAdded Then
                           IsDirty = True
                           tmpR = Save()
                           If tmpR.Status = ResponseStatus.Success Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritTemplates", _
                                         String.Format("Successfully set Plan Template Id {0} to inherit DNS Templates.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritTemplates", _
                                         String.Format("Failed to set Plan Template Id {0} to inherit Provisioning.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                               r.AppendChild(tmpR)
                           End If
                       End If
                   End If
               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "InheritTemplates", _
                       String.Format("The exception {0} occurred while set the DNS Template inheritance for a Plan Template.", ex.Message))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to set the DNS Template inheritance for a Plan Template: {0}.", ex.StackTrace)
               End Try

           Else 'SecurityError
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InheritTemplates", _
                  String.Format("The Account Id: {0} has insufficient permissions to set the DNS Template inheritance for a Plan Template.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       ''' <summary>
       ''' Creates the feature through the overload below with IsAvailableToAllRoles set to False,
       ''' then allows each role. A role failure sets the status to Failure and appends the child,
       ''' but the loop continues and the feature stays. There is no exception handler here, so an
       ''' exception from AllowAccountRole reaches the caller.
       ''' </summary>
       Public Function CreateExtraFeature(ByVal Name As String, ByVal Description As String, ByVal IsAvailable As Boolean, ByVal StartDate As DateTime, ByVal EndDate As Nullable(Of Date), ByRef AccountRolesRef As AccountRoleCollection, ByRef ExtraFeatureRef As ExtraFeature) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                                          String.Format("Attempting to create Extra Feature {0} for Account Id {1}.", Name, _accountId))
           r = CreateExtraFeature(Name, Description, IsAvailable, StartDate, EndDate, False, ExtraFeatureRef)
           If r.Status = ResponseStatus.Success Then
               For Each ar As AccountRole In AccountRolesRef
                   tmpR = ExtraFeatureRef.AllowAccountRole(ar)
                   If tmpR.Status = ResponseStatus.Success Then
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                             String.Format("Successfully Assigned Account Role Id {0} to Extra Feature Id {1}.", ar.AccountRoleId, ExtraFeatureRef.ExtraFeatureId))
                   Else
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                            String.Format("Failed To Assign Account Role Id {0} to Extra Feature Id {1}.", ar.AccountRoleId, ExtraFeatureRef.ExtraFeatureId))
                       r.Status = ResponseStatus.Failure
                       r.AppendChild(tmpR)
                   End If
               Next
           End If
           Return r
       End Function

       ''' <summary>
       ''' Names are unique per template, compared case-insensitively with the invariant culture, so
       ''' "Backup" and "BACKUP" clash (code 19). Start and end dates are converted to UTC ticks,
       ''' and a missing end date is sent as VoidInteger. On success the id is returned and the
       ''' feature is added to ExtraFeatures.
       ''' </summary>
       Public Function CreateExtraFeature(ByVal Name As String, ByVal Description As String, ByVal IsAvailable As Boolean, ByVal StartDate As DateTime, ByVal EndDate As Nullable(Of Date), ByVal IsAvailableToAllRoles As Boolean, ByRef ExtraFeatureRef As ExtraFeature) As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim DateTicksEndDate As Long = Structures.VoidValue.VoidInteger

           If CoreEngine.GetInstance.IsCurrentLoginDemo Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                    "The current Login is for Demonstration only. An Extra Feature cannot be created against a Plan Template.")
               r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

           ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
               Try
                   Dim Match As Boolean = True
                   If Not ExtraFeatures.Count = 0 Then
                       For Each eF As ExtraFeature In ExtraFeatures
                           If String.Compare(eF.Name, Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                                 String.Format("An attempt was made to Create an Extra Feature against the Plan Template (Plan Template Id: {0} with a duplicate name of {1}", _planTemplateId, Name))
                               r.SetResponse(ResponseStatus.Failure, 19, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                               Match = False
                               Exit For
                           End If
                       Next
                   End If

                   If Match Then
                       If EndDate.HasValue Then DateTicksEndDate = EndDate.Value.ToUniversalTime.Ticks
                       tmpR = ExtraFeatureEngine.Create(Structures.VoidValue.VoidInteger, _planTemplateId, Name, Description, IsAvailable, StartDate.ToUniversalTime.Ticks, DateTicksEndDate, IsAvailableToAllRoles, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, ExtraFeatureRef)
                       If tmpR.Status = ResponseStatus.Success Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                                 String.Format("Successfully created Extra Feature Id {0} for Plan Template Id {1}.", ExtraFeatureRef.ExtraFeatureId, _planTemplateId))
                           r.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                           r.SetInteger(ExtraFeatureRef.ExtraFeatureId)
                           ExtraFeatures.Add(ExtraFeatureRef)

                       Else
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                                 String.Format("Failed to create Extra Feature for Plan Template Id {0}.", _planTemplateId))
                           r.SetResponse(ResponseStatus.Failure, 20, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                           r.AppendChild(tmpR)
                       End If
                   End If
               Catch ex As Exception
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                       String.Format("The exception {0} occurred while attepting to create an Extra Feature against a Plan Template.", ex.Message))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                   r.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Extra Feature against a Plan Template: {0}.", ex.StackTrace)
               End Try

           Else 'SecurityError
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", _
                       String.Format("The Account Id: {0} has insufficient permissions to create an Extra Feature against a Plan Template.", SystemSetting.CurrentLogin.AccountId))
               r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
           End If

           Return r

       End Function

       ''' <summary>
       ''' Deletes provisioning methods whose IsAvailable is False, advancing the index only past
       ''' kept ones, and stops at the first failed delete. No demo or permission check runs here.
       ''' Returns code 24 on success and 40 on failure.
       ''' </summary>
       Public Function DeleteObsoleteMethods() As Result
           Dim r As New Result
           Dim tmpR As Result = Nothing
           Dim tmpPTP As PlanTemplateProvision = Nothing
           Dim ct As Integer = 0

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteObsoleteMethods", _
                    String.Format("Attempting to update the Methods for Plan Template {0}.", _planTemplateId))

           While ct < Me.Methods.Count
               tmpPTP = Me.Methods(ct)
               If tmpPTP.IsAvailable Then
                   ct = ct + 1
               Else
                   tmpR = tmpPTP.Delete()
                   If tmpR.Status = ResponseStatus.Failure Then
                       r.AppendChild(tmpR)
                       Exit While
                   End If
               End If
           End While

           If r.AllStatus = ResponseStatus.Success Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteObsoleteMethods", _
                     String.Format("Successfully deleted obsolete Provisioning Methods from Plan Template {0}.", _planTemplateId))
               r.SetResponse(ResponseStatus.Success, 24, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
           Else
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteObsoleteMethods", _
                   String.Format("Failed to delete all obsolete Provisioning Methods from Plan Template {0}.", _planTemplateId))
               r.SetResponse(ResponseStatus.Failure, 40, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
           End If

           Return r

       End Function

       ''' <summary>
       ''' Runs the base Save first and keeps its Result object. With UpdatePlanTemplate granted, it
       ''' persists only when the object is dirty or new. A name already used by another template of
       ''' the account fails with code 31. Otherwise LastModifiedDateUTC is stamped,
       ''' PlanTemplateEngine.Save runs, and the id from its result replaces _planTemplateId, which
       ''' gives a new template its real id. With nothing changed, it returns success code 7 without
       ''' an engine call.
       ''' </summary>
       Public Overrides Function Save() As Result
           Dim r As Result = Nothing
           Dim tmpR As Result = Nothing
           Dim tmpPT As PlanTemplate = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                               String.Format("Attempting to save the Plan Template Id {0}.", _planTemplateId))
           r = MyBase.Save
           If r.Status = ResponseStatus.Success Then
               If PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
                   If Me.IsDirty OrElse Me.IsNew Then
                       Try
                           ' A template found by name is ignored when it is this one, so saving an
                           ' unchanged name succeeds.
                           If ParentAccount.PlanTemplates.ContainsName(_name, tmpPT) AndAlso tmpPT.PlanTemplateId <> Me._planTemplateId Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                               String.Format("Unable to save the Plan Template {0} as a Plan Template of this name already exists.", Me._name))
                               r.SetResponse(ResponseStatus.Failure, 31, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                           Else
                               Me.LastModifiedDateUTC = DateTime.UtcNow
                               tmpR = PlanTemplateEngine.Save(Me)
                               If tmpR.Status = ResponseStatus.Success Then
                                   _planTemplateId = tmpR.GetInteger
                                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                               String.Format("Successfully saved Plan Template Id {0}.", _planTemplateId))
                                   r.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                               Else
                                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                       String.Format("Failed to save Plan Template Id {0}.", _planTemplateId))
                                   r.SetResponse(ResponseStatus.Failure, 21, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                                   r.AppendChild(tmpR)
                               End If
                           End If
                       Catch ex As Exception
                           Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              String.Format("The exception {0} occurred while attempting to save the Plan Template.", ex.Message))
                           r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                           r.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plan Template: {0}.", ex.StackTrace)
                       End Try
                   Else
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          String.Format("No data has changed for Plan Template Id {0}. A save is not required.", _planTemplateId))
                       r.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                   End If
               Else 'SecurityError

                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                      String.Format("The Account Id: {0} has insufficient permissions to save a Plan Template.", SystemSetting.CurrentLogin.AccountId))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
               End If
           End If
           Return r
       End Function

       ''' <summary>
       ''' Runs the base Delete first. It refuses while plans use the template (code 22, with
       ''' "plancount=3" for three plans) or while domains do (code 23). It then tears down in
       ''' order: own DNS templates, own provisioning methods, extra features, resources, and
       ''' finally the row. Each stage starts only if the previous one left its collection empty or
       ''' inherited. Success returns code 10 with the id; otherwise code 24.
       ''' </summary>
       Public Overrides Function Delete() As Result
           Dim r As Result = Nothing
           Dim tmpR As Result = Nothing
           Dim tmpPTR As PlanTemplateResource = Nothing

           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                  String.Format("Attempting to delete the Plan Template Id {0}.", _planTemplateId))

           r = MyBase.Delete
           If r.Status = ResponseStatus.Success Then
               If PermissionEngine.GetInstance.CheckPermission("DeletePlanTemplate") Then
                   Try
                       If Plans.Count <> 0 Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                    String.Format("Unable to delete the Plan Template Id {0} as there are {1} Plan(s) based upon it.", _planTemplateId, Plans.Count))
                           r.SetResponse(ResponseStatus.Failure, 22, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError", String.Format("plancount={0}", Plans.Count))
                       ElseIf Domains.Count <> 0 Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                   String.Format("Unable to delete the Plan Template Id {0} as there are {1} Domains(s) based upon it.", _planTemplateId, Domains.Count))
                           r.SetResponse(ResponseStatus.Failure, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError", String.Format("domaincount={0}", Domains.Count))
                       Else

                           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                  String.Format("Attempting to delete the DNS Templates for Plan Template Id {0}.", _planTemplateId))

                           ' Inherited DNS templates belong to the parent and are not deleted.
                           ' Items are deleted from index 0 until the count reaches zero, so each
                           ' delete must remove its item from the list.
                           If Not IsDnsTemplatesInherited Then
                               While DnsTemplates.Count <> 0
                                   tmpR = DnsTemplates(0).Delete
                                   If tmpR.Status = ResponseStatus.Failure Then
                                       r.AppendChild(tmpR)
                                       Exit While
                                   End If
                               End While
                           End If

                           If (IsDnsTemplatesInherited OrElse DnsTemplates.Count = 0) Then

                               ' Empties the cached list. When DNS templates are inherited,
                               ' DnsTemplates is the parent's collection object, so that shared
                               ' in-memory list is emptied too.
                               DnsTemplates.Clear()

                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                      String.Format("Attempting to delete Plan Template Provisioning Methods for Plan Template Id: {0}.", _planTemplateId))

                               ' Provisioning methods are deleted the same way, and only when they
                               ' are not inherited.
                               If Not ProvisioningInherited Then
                                   While Me.Methods.Count <> 0
                                       tmpR = Me.Methods(0).Delete
                                       If tmpR.Status = ResponseStatus.Failure Then
                                           r.AppendChild(tmpR)
                                           Exit While
                                       End If
                                   End While
                               End If

                               If (ProvisioningInherited OrElse Methods.Count = 0) Then

                                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                          String.Format("Attempting to delete Plan Template Extra Features for Plan Template Id: {0}.", _planTemplateId))

                                   ' Extra features are fetched by this template's id, so they are
                                   ' deleted without an inheritance check.
                                   While ExtraFeatures.Count <> 0
                                       tmpR = ExtraFeatures(0).Delete
                                       If tmpR.Status = ResponseStatus.Failure Then
                                           r.AppendChild(tmpR)
                                           Exit While
                                       End If
                                   End While

                                   If ExtraFeatures.Count = 0 Then

                                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                                     String.Format("Attempting to delete Plan Template Resources for Plan Template Id: {0}.", _planTemplateId))

                                       ' Resource rows are deleted one by one only when there is
                                       ' no parent package. With a parent package, this step is
                                       ' skipped and the row delete proceeds directly.
                                       Dim CanDeleteResources As Boolean = (Not ParentPackage Is Nothing)

                                       If Not CanDeleteResources Then
                                           While Resources.Count <> 0
                                               tmpR = Resources(0).Delete
                                               If tmpR.Status = ResponseStatus.Failure Then
                                                   r.AppendChild(tmpR)
                                                   Exit While
                                               End If
                                           End While
                                       End If


                                       If CanDeleteResources OrElse Resources.Count = 0 Then

                                           ' IsDeleted is set only after the engine delete
                                           ' succeeds, and the id goes into the result integer.
                                           tmpR = PlanTemplateEngine.Delete(Me)
                                           If tmpR.Status = ResponseStatus.Success Then
                                               r.SetInteger(_planTemplateId)
                                               Me.IsDeleted = True
                                           Else
                                               r.AppendChild(tmpR)
                                           End If

                                       End If

                                   End If

                               End If

                           End If

                           If r.AllStatus = ResponseStatus.Success Then
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                                   String.Format("Successfully deleted Plan Template Id {0}.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                           Else
                               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                          String.Format("Failed to delete Plan Template Id {0}.", _planTemplateId))
                               r.SetResponse(ResponseStatus.Failure, 24, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                               ' The result of the last call made is appended as detail to the
                               ' failure response.
                               r.AppendChild(tmpR)
                           End If

                       End If

                   Catch ex As Exception
                       Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("The exception {0} occurred while attempting to delete a Plan Template.", ex.Message))
                       r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                       r.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Plan Template: {0}.", ex.StackTrace)
                   End Try

               Else 'SecurityError

                   Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                     String.Format("The Account Id: {0} has insufficient permissions to delete a Plan Template.", SystemSetting.CurrentLogin.AccountId))
                   r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
               End If
           End If
           Return r


       End Function

End Class
