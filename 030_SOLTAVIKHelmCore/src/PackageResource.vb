' Models a resource assigned to a package, plus a keyed list of such resources, using
' PackageEngine, PackageResourceEngine and OnlineServiceEngine to load, persist and install them.
' A PackageResource loads its parent package on first use. It derives its collection flags and
' limits from that package's plan template and limit list rather than from stored fields. Changes
' mark the object dirty; Save and Delete run the base class operation first and only then write
' through PackageResourceEngine, each gated by permission checks and reported through a
' Response.Result. Primary status moves by clearing the current primary before saving the new one,
' and the collection loads missing entries from the store on demand.
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

#Region "Package Resource"

Public NotInheritable Class PackageResource
    Inherits AssignedResource

#Region "Declarations"

    ''' <summary>
    ''' Passed to every log call so entries from this class can be told apart from the collection's,
    ''' which uses its own name.
    ''' </summary>
    Private Const ClassName As String = "PackageResource"

    Private _packageId As Integer
    Private _allowStaticIps As Boolean
    ''' <summary>
    ''' Only changed through SetIsPrimary, so every change goes through Save.
    ''' </summary>
    Private _isPrimary As Boolean
    ''' <summary>
    ''' Cache for the Parent property; stays Nothing until Parent is first read.
    ''' </summary>
    Private _package As Package = Nothing

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Friend, so instances are built only inside this assembly, typically by the engines that load
    ''' them. Shared resource data goes to the base constructor. Only the package-specific values
    ''' are kept here, and the parent package is left to be loaded lazily.
    ''' </summary>
    Friend Sub New(ByVal PackageId As Integer, ByVal ResourceId As Integer, ByVal AllowStaticIps As Boolean, _
                    ByVal IsPrimary As Boolean, ByVal ResourceName As String, ByVal ProviderGuid As Guid, _
                    ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, _
                    ByVal DistributionTypeOption As Core.Enumerators.DistributionTypeEnum, _
                    ByVal DistributedToPrimaryResouce As Boolean, ByVal IsInUse As Boolean, _
                    ByVal CreationDate As Date, ByVal LastModifiedDate As Date)

        MyBase.New(ResourceId, ResourceName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, _
                    DistributionTypeOption, DistributedToPrimaryResouce, IsInUse, CreationDate, LastModifiedDate)

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        'Initialize
        'with the minimum set of values.
        '---------------------------------
        Me._packageId = PackageId
        Me._allowStaticIps = AllowStaticIps
        Me._isPrimary = IsPrimary

    End Sub

#End Region

#Region "Public Properties"

    Public ReadOnly Property PackageId() As Integer
        Get
            Return Me._packageId
        End Get
    End Property 'PackageId

    ''' <summary>
    ''' A change is taken only when the value differs and the login holds UpdatePackage. Otherwise
    ''' the assignment is silently ignored, so callers cannot tell from the setter whether it
    ''' applied.
    ''' </summary>
    Public Property AllowStaticIPs() As Boolean
        Get
            Return Me._allowStaticIps
        End Get
        Set(ByVal Value As Boolean)
            If Value <> Me._allowStaticIps _
                AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePackage") Then
                Me._allowStaticIps = Value
                ' Marking dirty makes the next Save write to the store instead of reporting that
                ' nothing changed.
                Me.IsDirty = True
            End If
        End Set
    End Property 'AllowStaticIPs

    Public ReadOnly Property IsPrimary() As Boolean
        Get
            Return Me._isPrimary
        End Get
    End Property 'IsPrimary

    Public ReadOnly Property Parent() As Package
        Get
            ' The loaded package is kept in the field so later reads skip the lookup. While it is
            ' still Nothing, each read repeats the lookup.
            If Me._package Is Nothing Then
                PackageEngine.GetPackage(Me.PackageId, Me._package)
            End If

            Return Me._package
        End Get
    End Property

    Public Overrides Property IsBandwidthCollected() As Boolean
        Get
            Dim bandwidthCollected As Boolean = False

            ' Walks every template resource of the parent plan's template and does not stop at the
            ' first match, so when several entries match, the last one decides the result. With no
            ' match the result stays False.
            For Each templateResource As PlanTemplateResource In Me.Parent.ParentPlan.ParentTemplate.Resources
                If templateResource.Type.Code = Type.Code And _
                    templateResource.OnlineServiceType.Code = OnlineServiceType.Code Then

                    'For resources than can contain multiple resource definitions (Add-ons) we need to compare Resource Ids first.
                    '------------------------------------------------------------------------------------------------------------
                    If templateResource.Type.IsMultiplePermitted Then
                        ' Both GUIDs are compared as strings. For an add-on type, two template
                        ' entries of the same type code are told apart only by this provider GUID.
                        If templateResource.ProviderGuid.ToString = Me.ProviderGuid.ToString Then
                            bandwidthCollected = templateResource.IsBandwidthCollected
                        End If

                        'It is a primary resource that does not contain multiple definitions, so we can return the appropriate
                        'settings regardless of what has been selected.
                        '-----------------------------------------------------------------------------------------------------
                    Else
                        ' Single-definition types have at most one relevant template entry per
                        ' type and service type, so its flag applies whatever provider was chosen.
                        bandwidthCollected = templateResource.IsBandwidthCollected
                    End If
                End If
            Next

            Return bandwidthCollected
        End Get
        Set(ByVal Value As Boolean)
            ' Not Implemented
        End Set
    End Property

    Public Overrides Property IsDiskspaceCollected() As Boolean
        Get
            Dim diskspaceCollected As Boolean = False

            ' Same scan as IsBandwidthCollected, with the same last-match-wins rule and a False
            ' default when nothing matches.
            For Each templateResource As PlanTemplateResource In Me.Parent.ParentPlan.ParentTemplate.Resources
                If templateResource.Type.Code = Type.Code And _
                    templateResource.OnlineServiceType.Code = OnlineServiceType.Code Then

                    'For resources than can contain multiple resource definitions (Add-ons) we need to compare Resource Ids first.
                    '------------------------------------------------------------------------------------------------------------
                    If templateResource.Type.IsMultiplePermitted Then
                        If templateResource.ProviderGuid.ToString = Me.ProviderGuid.ToString Then
                            diskspaceCollected = templateResource.IsDiskspaceCollected
                        End If

                        'It is a primary resource that does not contain multiple definitions, so we can return the appropriate
                        'settings regardless of what has been selected.
                        '-----------------------------------------------------------------------------------------------------
                    Else
                        diskspaceCollected = templateResource.IsDiskspaceCollected
                    End If
                End If
            Next

            Return diskspaceCollected
        End Get
        Set(ByVal Value As Boolean)
            ' Not Implemented
        End Set
    End Property

    ''' <summary>
    ''' Builds a new collection on every read from the parent package's limits, keeping only
    ''' installed limits that belong to this resource. Callers that add to it do not change the
    ''' package.
    ''' </summary>
    Public ReadOnly Property Limits() As PackageLimitCollection
        Get
            Dim packageLimits As New PackageLimitCollection

            Dim serviceAdded As Boolean = False
            For Each limit As PackageLimit In Me.Parent.GetLimits()
                If limit.IsInstalled Then
                    ' Limits whose provider type code is above 2000 are matched against the
                    ' extensions of this resource's services; all others are matched against the
                    ' resource itself. For example, a limit with code 2500 is checked against each
                    ' extension, while one with code 1500 is compared with this resource's GUID,
                    ' type and service type.
                    If limit.ProviderType.Code > 2000 Then
                        ' Reset for each limit so a match found for an earlier limit does not stop
                        ' the search for this one.
                        serviceAdded = False
                        For Each currentService As Service In Services
                            For Each extension As ServiceExtension In currentService.Extensions
                                ' All three values must agree: provider GUID, provider type code
                                ' and online service type code. Matching GUID alone is not enough.
                                If limit.ProviderGuid.CompareTo(extension.ProviderGuid) = 0 AndAlso _
                                    limit.ProviderType.Code = extension.Type.Code AndAlso _
                                    limit.OnlineServiceType.Code = extension.OnlineServiceType.Code Then
                                    packageLimits.Add(limit)
                                    serviceAdded = True
                                    ' Leaves the extension loop after the first match. The check
                                    ' on serviceAdded below then leaves the service loop too, so a
                                    ' limit is added at most once even if several services carry
                                    ' matching extensions.
                                    Exit For
                                ElseIf serviceAdded Then
                                    serviceAdded = False
                                    Exit For
                                End If
                            Next
                            If serviceAdded Then Exit For
                        Next
                    Else
                        ' The direct comparison uses this resource's own provider GUID, type code
                        ' and online service type code.
                        If limit.ProviderGuid.CompareTo(Me.ProviderGuid) = 0 AndAlso _
                            limit.ProviderType.Code = Me.Type.Code AndAlso _
                            limit.OnlineServiceType.Code = Me.OnlineServiceType.Code Then
                            packageLimits.Add(limit)
                        End If
                    End If
                End If

            Next

            Return packageLimits
        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' Prefixes the package id so the same resource in two packages gets distinct keys;
            ' with package id 7 and a base key of "42" the key is "7|42".
            Return Me._packageId & "|" & MyBase.Key
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Assigns this resource to an online service by letting OnlineServiceEngine pick a concrete
    ''' Service for it and then delegating the installation to that service. The online service is
    ''' passed on by reference to Service.Install, and its result is returned unchanged.
    ''' </summary>
    Public Function Install(ByRef OnlineServiceRef As OnlineService, Optional ByVal BuildDnsZone As Boolean = True) As Response.Result

        Dim result As New Response.Result
        Dim newService As Service = Nothing
        Dim pendingServiceTypeCodes As New List(Of Integer)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Attempting to assign the Package Resource {0} to the Domain Id {1}).", Key, OnlineServiceRef.OnlineServiceId))

        ' Demonstration logins are refused before any permission check or service selection takes
        ' place.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", "The current Login is for Demonstration only. The Package Resource cannot be installed on a Domain.")
            result.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            ' Both permissions are required; AndAlso skips the second check when the first fails.
            If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") _
              AndAlso PermissionEngine.GetInstance.CheckPermission("ChooseServices") Then

                ' Passes this resource as the source for selection; a Nothing result means no
                ' service could be selected and nothing is installed.
                newService = OnlineServiceEngine.SelectService(Nothing, Me, Nothing, Nothing, pendingServiceTypeCodes)

                If newService Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Unable to assign a Service from Package Resource {0}. The Domain cannot be installed.", Key))
                    result.SetResponse(ResponseStatus.Error, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                Else
                    result = newService.Install(OnlineServiceRef, BuildDnsZone)
                End If

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("The Account Id: {0} has insufficient permissions to assign a Package Resource to a Domain.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return result

    End Function 'Install

    ''' <summary>
    ''' Makes this resource the package's primary resource, or clears it when IsPrimary is False.
    ''' Any current primary is cleared first, so a package is not left with two primaries if the
    ''' later step succeeds. The final response reflects the combined status of all steps.
    ''' </summary>
    Public Function SetPrimaryResource(ByVal IsPrimary As Boolean) As Response.Result

        Dim result As New Response.Result
        Dim serviceResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", String.Format("Attempting to set the Package Resource {0} as the Primary Resource.", Key))

        ' A resource that distributes to the primary resource cannot itself become primary;
        ' clearing the flag (IsPrimary False) is still allowed.
        If IsPrimary AndAlso IsDistributedToPrimaryResource Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", String.Format("Unable to set the Package Resource {0} to Primary as it is currently configured to Distribute to the Primary Resource.", Key))
            result.SetResponse(ResponseStatus.Error, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
        Else

            'Determine if there is an existing Primary resource and if so, set it to 'False'.
            '--------------------------------------------------------------------------------
            If IsPrimary Then
                ' Only the first primary found is cleared, relying on there being at most one per
                ' package. Each clear is saved immediately through SetIsPrimary.
                For Each primaryResource As PackageResource In Me.Parent.Resources
                    If primaryResource.IsPrimary Then
                        serviceResult = primaryResource.SetIsPrimary(False)

                        If serviceResult.Status = ResponseStatus.Error Then
                            ' A failed clear is attached as a child result, which makes AllStatus
                            ' non-successful and prevents this resource from being promoted below.
                            result.AppendChild(serviceResult)
                        End If
                        Exit For
                    End If
                Next
            End If

            ' AllStatus covers appended children, so this step is skipped whenever clearing the
            ' old primary failed.
            If result.AllStatus = ResponseStatus.Success Then
                serviceResult = Me.SetIsPrimary(IsPrimary)

                If serviceResult.Status = ResponseStatus.Error Then
                    result.AppendChild(serviceResult)
                End If
            End If

            If result.AllStatus = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", String.Format("Successfully set the Package Resource {0} to Primary.", Key))
                result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", String.Format("Failed to set the Package Resource {0} to Primary.", Key))
                result.SetResponse(ResponseStatus.Error, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
            End If

        End If

        Return result

    End Function 'SetPrimaryResource

    ''' <summary>
    ''' Marks the object dirty only on a real change but always calls Save. Save then reports "no
    ''' change" success when nothing differs, or persists the new flag.
    ''' </summary>
    Private Function SetIsPrimary(ByVal IsPrimary As Boolean) As Response.Result

        If Me._isPrimary <> IsPrimary Then
            Me._isPrimary = IsPrimary
            Me.IsDirty = True
        End If

        Return Save()

    End Function 'SetIsPrimary

    ''' <summary>
    ''' Saves the base resource first; the package-specific record is written only when that
    ''' succeeded. SetResponse then replaces the base response, and an engine failure is attached as
    ''' a child result.
    ''' </summary>
    Public Overrides Function Save() As Response.Result

        Dim result As Response.Result = Nothing
        Dim engineResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Package Resource (Package Id {0}, Resource Id: {1}).", Me._packageId, ResourceId))

        result = MyBase.Save()

        If result.Status = ResponseStatus.Success Then
            ' Without OverridePackageResource the base save has already happened, but this part is
            ' refused with a security error.
            If PermissionEngine.GetInstance.CheckPermission("OverridePackageResource") Then
                ' New objects are written even when not dirty, since they have no stored record
                ' yet.
                If IsDirty OrElse IsNew Then
                    Try

                        ' The timestamp is set before the engine call, so a failed save still
                        ' leaves the in-memory date updated.
                        Me.LastModifiedDateUTC = Date.UtcNow
                        engineResult = PackageResourceEngine.Save(Me)

                        If engineResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Package Resource (Package Id {0}, Resource Id: {1}).", Me._packageId, ResourceId))
                            result.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Package Resource (Package Id {0}, Resource Id: {1}).", Me._packageId, ResourceId))
                            result.SetResponse(ResponseStatus.Error, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                            result.AppendChild(engineResult)
                        End If

                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Package Resource.", ex.Message))
                        result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' The stack trace goes to AdvancedErrors, keeping the main response
                        ' generic.
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Package Resource: {0}.", ex.StackTrace)
                    End Try

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Package Resource (Package Id: {0}, Resource Id: {1}). A save is not required.", Me._packageId, ResourceId))
                    result.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                End If

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Package Resource.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return result

    End Function 'Save

    ''' <summary>
    ''' Deletes the base resource first and removes the package-specific record only if that
    ''' succeeded. Unlike Save, there is no dirty check, so the engine is always called once the
    ''' permission check passes.
    ''' </summary>
    Public Overrides Function Delete() As Response.Result

        Dim result As Response.Result = Nothing
        Dim engineResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Package Resource (Package Id: {0}, Resource Id: {1}).", Me._packageId, ResourceId))

        result = MyBase.Delete()

        If result.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("OverridePackageResource") Then
                Try

                    engineResult = PackageResourceEngine.Delete(Me)

                    If engineResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Package Resource (Package Id {0}, Resource Id: {1}).", Me._packageId, ResourceId))
                        result.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                        ' Set only after the engine reports success, so a failed or thrown delete
                        ' leaves the object not marked deleted.
                        Me.IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Package Resource (Package Id {0}, Resource Id: {1}).", Me._packageId, ResourceId))
                        result.SetResponse(ResponseStatus.Error, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                        result.AppendChild(engineResult)
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Package Resource.", ex.Message))
                    result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Package Resource: {0}.", ex.StackTrace)
                End Try

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Package Resource.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return result

    End Function 'Delete

#End Region

End Class 'PackageResource
#End Region

#Region "Package Resource Collection"

''' <summary>
''' Keyed list of package resources whose keys follow PackageResource.Key. Lookups can fall back to
''' loading from the store, and the loaded item is then added to the list.
''' </summary>
Public NotInheritable Class PackageResourceCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of PackageResource)

#Region "Declarations"

    Private Const ClassName As String = "PackageResourceCollection"

#End Region

#Region "Constructors"

    Public Sub New()
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub 'New

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Typed indexer by position that hides the base indexer so callers get PackageResource without
    ''' casting.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As PackageResource
        Get
            Return MyBase.Item(Index)
        End Get
    End Property 'Item

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns the entry for the package and resource ids, loading it through PackageResourceEngine
    ''' and caching it in this collection when it is not already present. Returns Nothing when the
    ''' load fails. An exception is logged rather than thrown, and whatever had been found by then
    ''' is still returned.
    ''' </summary>
    Friend Overloads ReadOnly Property Entry(ByVal PackageId As Integer, ByVal ResourceId As Integer) As PackageResource
        Get
            Dim foundResource As PackageResource = Nothing
            Dim result As Response.Result = Nothing

            Try
                ' Contains fills foundResource by reference when the key is present, so a hit
                ' needs no store access.
                If Not Me.Contains(PackageId, ResourceId, foundResource) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Package Resource (Package Id: {0}, Resource Id: {1}) is not in the collection. Attempting to retrieve the Package Resource from the database.", PackageId, ResourceId))
                    result = PackageResourceEngine.GetResource(PackageId, ResourceId, foundResource)

                    ' Only a successful, non-empty load is added, so failed lookups are retried
                    ' from the store on the next call.
                    If result.Status = ResponseStatus.Success AndAlso Not foundResource Is Nothing Then
                        Me.Add(foundResource)
                    End If
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Package Resource (Package Id: {1}, Resource Id: {2}) from the collection.", ex.Message, PackageId, ResourceId))
            End Try

            Return foundResource
        End Get
    End Property

    Public Overloads Function Contains(ByVal PackageId As Integer, ByVal ResourceId As Integer, ByRef PackageResourceRef As PackageResource) As Boolean
        ' Builds the lookup key as "PackageId|ResourceId", for example 7 and 42 give "7|42". It
        ' finds an item only when that item's Key produced the same text.
        Return MyBase.Contains(PackageId & "|" & ResourceId, PackageResourceRef)
    End Function 'Contains (PackageId, ResourceId, PackageResourceRef)

    Public Overloads Function Contains(ByRef PackageResourceRef As PackageResource) As Boolean
        ' Uses the resource's own composite Key, so a different instance with the same package and
        ' resource ids counts as present.
        Return MyBase.Contains(PackageResourceRef.Key)
    End Function 'Contains (PackageResource)

    ''' <summary>
    ''' Returns the first resource whose provider GUID matches, or Nothing when none does; order
    ''' follows the collection's filtered result.
    ''' </summary>
    Public Function GetByGuid(ByVal ProviderGuid As Guid) As PackageResource

        Dim collectionFilter As New SOLTAVIK.Base.HelmCollectionFilter
        Dim foundResource As PackageResource = Nothing
        Dim filteredList As New PackageResourceCollection

        ' The GUID is compared as its upper-case string form, so the filter matches regardless of
        ' how the caller's Guid would otherwise be formatted.
        collectionFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("ProviderGuid", SOLTAVIK.Base.FilterOperators.Equal, ProviderGuid.ToString.ToUpper))
        Me.Filter(collectionFilter, filteredList)

        ' Count is used as a Boolean: zero is False, so an empty result leaves foundResource as
        ' Nothing.
        If filteredList.Count Then
            foundResource = filteredList(0)
        End If

        Return foundResource

    End Function 'GetByGuid

#End Region

End Class 'PackageResourceCollection

#End Region
