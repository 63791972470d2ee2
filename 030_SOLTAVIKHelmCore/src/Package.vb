#Region " Namespaces "

Imports SOLTAVIK
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports System.Xml

#End Region

''' <summary>
''' Package object that belongs to one account and one plan, and holds that plan's resources,
''' limits, extra features, domains and child plan templates. Related objects are loaded lazily
''' through the engine classes and cached in the private fields below. Operations return a Result
''' object instead of throwing. Exceptions are caught, logged and turned into a Generic failure
''' whose AdvancedErrors holds the stack trace.
''' </summary>
Public NotInheritable Class Package
    Inherits HelmDataObject

#Region " Constants "

    ''' <summary>
    ''' Class name passed to every Log call so that entries from this type can be told apart.
    ''' </summary>
    Private Const CLASS_NAME As String = "Package"

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Builds an in-memory package from values already loaded or about to be created. The two dates
    ''' go to the HelmDataObject base. Lazily loaded members such as ParentAccount, ParentPlan and
    ''' Limits are not touched here, so construction costs nothing beyond the assignments.
    ''' </summary>
    Public Sub New(ByVal PackageId As Integer, ByVal AccountId As Integer, ByVal PlanId As Integer, ByVal PackageName As String, ByVal IsShared As Boolean, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        _packageId = PackageId
        _accountId = AccountId
        _planId = PlanId
        _packageName = PackageName
        _shared = IsShared

        ' A PackageId of -1 marks a package with no stored row yet. Save relies on this, because a
        ' new package is written even when IsDirty is False. For example, New Package(-1, 5, 9,
        ' "Web", False, now, now) gives IsNew = True, while an id of 42 gives IsNew = False.
        Me.IsNew = (_packageId = -1)
    End Sub

#End Region

#Region " Private Properties "

    ''' <summary>
    ''' Set in the constructor and replaced after a successful Save with the id the engine returns,
    ''' so a new package moves from -1 to its stored id.
    ''' </summary>
    Private _packageId As Integer
    Private _accountId As Integer
    ''' <summary>
    ''' ChangePlan replaces this value and clears _plan, so ParentPlan reloads against the new id.
    ''' </summary>
    Private _planId As Integer
    Private _packageName As String
    ''' <summary>
    ''' Read by CheckLimit and CheckLimitIsAvailable to choose between summing over the account's
    ''' shared packages and checking this package alone.
    ''' </summary>
    Private _shared As Boolean
    ''' <summary>
    ''' Each of these reference fields stays Nothing until its property is first read. For the
    ''' collection fields, this is also how AssignResource and PurchaseExtraFeature tell whether a
    ''' collection has already been loaded into memory.
    ''' </summary>
    Private _account As Account = Nothing
    Private _plan As Plan = Nothing
    Private _domains As DomainCollection = Nothing
    Private _extraFeatures As PackageExtraFeatureCollection = Nothing
    ''' <summary>
    ''' Cache behind GetLimits. It holds every limit the engine returns for this package, before the
    ''' filtering that the public Limits property applies.
    ''' </summary>
    Private _limits As PackageLimitCollection = Nothing
    Private _planTemplates As PlanTemplateCollection = Nothing
    Private _resources As PackageResourceCollection = Nothing
    Private _packageBilling As PackageBilling = Nothing

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Created on first access from the current package id. If the id later changes in Save, the
    ''' cached billing object still carries the id it was built with.
    ''' </summary>
    Public ReadOnly Property Billing() As PackageBilling
        Get
            If _packageBilling Is Nothing Then _packageBilling = New PackageBilling(_packageId)
            Return _packageBilling
        End Get
    End Property

    ''' <summary>
    ''' Returns the the Package Id.
    ''' </summary>
    Public ReadOnly Property PackageId() As Integer
        Get
            Return _packageId
        End Get
    End Property

    ''' <summary>
    ''' Returns the the Account Id.
    ''' </summary>
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    ''' <summary>
    ''' Returns the the Plan Id.
    ''' </summary>
    Public ReadOnly Property PlanId() As Integer
        Get
            Return _planId
        End Get
    End Property

    ''' <summary>
    ''' Setting the name only changes memory and sets IsDirty; Save must be called to persist it.
    ''' The setter does nothing when the value is identical, compared case-sensitively, or when the
    ''' current login lacks the UpdatePackage permission. A rejected change is silent, because a
    ''' property setter cannot return a Result.
    ''' </summary>
    Public Property Name() As String
        Get
            Return _packageName
        End Get
        Set(ByVal Value As String)
            If String.Compare(Value, _packageName) <> 0 AndAlso _
                PermissionEngine.GetInstance.CheckPermission("UpdatePackage") Then
                _packageName = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property IsShared() As Boolean
        Get
            Return _shared
        End Get
    End Property

    ''' <summary>
    ''' Loaded on first read through AccountEngine, which fills _account by reference. If the lookup
    ''' leaves it Nothing, the next read tries again, because the test is on the field rather than
    ''' on a separate loaded flag.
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
    ''' Same lazy pattern as ParentAccount, keyed on _planId. Much of this class reaches the plan
    ''' template through ParentPlan.ParentTemplate, so this is the usual route to template
    ''' resources, methods and the master template.
    ''' </summary>
    Public ReadOnly Property ParentPlan() As Plan
        Get
            If _plan Is Nothing Then
                PlanEngine.GetPlan(_planId, _plan)
            End If

            Return _plan
        End Get
    End Property

    ''' <summary>
    ''' The first read creates the collection and fills it from PackageEngine. Later reads return
    ''' the same instance after calling Clean on it, so callers holding an earlier reference see the
    ''' same object.
    ''' </summary>
    Public ReadOnly Property Domains() As DomainCollection
        Get
            If _domains Is Nothing Then
                _domains = New DomainCollection()

                PackageEngine.GetDomains(_packageId, _domains)
            Else
                _domains.Clean()
            End If

            Return _domains
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh filtered view of GetLimits on every call and does not cache it. Only
    ''' installed limits are returned. A MaxBandwidth or MaxDiskspace limit is dropped when its
    ''' matching template resource does not collect that statistic. The aggregate MaxTotalBandwidth
    ''' and MaxTotalDiskspace limits are dropped when no collected per-resource limit of that kind
    ''' survives.
    ''' </summary>
    Public ReadOnly Property Limits() As PackageLimitCollection
        Get
            Dim returnLimits As New PackageLimitCollection
            Dim maxDiskspaceExists, maxBandwidthExists, diskBandwidthIsValid As Boolean
            Dim currentLimit As PackageLimit = Nothing
            Dim templateResource As PlanTemplateResource

            maxBandwidthExists = False
            maxDiskspaceExists = False
            diskBandwidthIsValid = False

            'for each limit, check if it exists in pt resource;
            For Each currentLimit In GetLimits()
                If currentLimit.IsInstalled = True Then
                    ' Reset to True for every installed limit, so an exclusion decided for one
                    ' limit never carries over to the next one.
                    diskBandwidthIsValid = True
                    ' Only the two statistic-dependent limits need the template check. All other
                    ' installed limits pass straight through to the Add below.
                    If String.Compare(currentLimit.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0 OrElse String.Compare(currentLimit.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        'for each pt resource . . 
                        For Each templateResource In Me.ParentPlan.ParentTemplate.Resources
                            ' A template resource matches on provider GUID, provider type code and
                            ' online service type code together. If no template resource matches,
                            ' the flag stays True and the limit is kept.
                            If templateResource.ProviderGuid.CompareTo(currentLimit.ProviderGuid) = 0 AndAlso templateResource.Type.Code = currentLimit.ProviderType.Code AndAlso templateResource.OnlineServiceType.Code = currentLimit.OnlineServiceType.Code Then
                                ' Worked case: MaxBandwidth for a provider whose template resource
                                ' has IsBandwidthCollected = False. The flag turns False, so the
                                ' limit is not added, and maxBandwidthExists stays False unless
                                ' another collected MaxBandwidth limit is found.
                                If String.Compare(currentLimit.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    'bandwidth limits
                                    If templateResource.IsBandwidthCollected AndAlso Not maxBandwidthExists Then maxBandwidthExists = True
                                    'if bandwidth is not collected then set the flag diskBandwidthIsValid back to false
                                    If Not templateResource.IsBandwidthCollected Then diskBandwidthIsValid = False
                                ElseIf String.Compare(currentLimit.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    'diskspace limits
                                    If templateResource.IsDiskspaceCollected AndAlso Not maxDiskspaceExists Then maxDiskspaceExists = True
                                    'if diskspace is not collected then set the flag diskBandwidthIsValid back to false
                                    If Not templateResource.IsDiskspaceCollected Then diskBandwidthIsValid = False
                                End If

                                ' Only the first matching template resource decides the outcome
                                ' for this limit.
                                Exit For
                            End If
                        Next
                    End If

                    If diskBandwidthIsValid Then returnLimits.Add(currentLimit)
                End If

            Next

            'Remove the total limits of bandwidth and diskspace
            If maxBandwidthExists = False Then
                ' The entry key has the form name|packageId|providerGuid|providerTypeCode, here
                ' with the GUID literal shown and type code 0. For package 42 the key reads
                ' MaxTotalBandwidth|42|…|0. If that entry is not in the filtered list, Entry
                ' returns Nothing and nothing is removed.
                currentLimit = returnLimits.Entry("MaxTotalBandwidth" & "|" & _packageId & "|" & "00000000-0000-0000-0000-000000000000" & "|" & 0)
                If currentLimit IsNot Nothing Then returnLimits.Remove(currentLimit)
            End If

            ' Same removal for the disk space aggregate, driven by maxDiskspaceExists.
            If maxDiskspaceExists = False Then
                currentLimit = returnLimits.Entry("MaxTotalDiskspace" & "|" & _packageId & "|" & "00000000-0000-0000-0000-000000000000" & "|" & 0)
                If currentLimit IsNot Nothing Then returnLimits.Remove(currentLimit)
            End If

            Return returnLimits
        End Get
    End Property

    'MARKED FOR DEPRECATION
    Default Public ReadOnly Property Limit(ByVal LimitName As String, ByVal ProviderGuid As Guid) As PackageLimit
        Get
            Dim resolvedType As ProviderType = Nothing
            ' Type resolution is skipped when the GUID's string form equals the literal here,
            ' ignoring case. In that case resolvedType falls through to ProviderType.None below.
            If String.Compare(ProviderGuid.ToString, "00000000-0000-0000-0000-000000000000", True, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                ' AllResources is searched in order. A resource whose own GUID matches supplies
                ' its type. Otherwise every extension of every service on that resource is
                ' checked.
                For Each currentResource As Resource In Me.AllResources
                    If currentResource.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                        resolvedType = currentResource.Type
                    Else
                        For Each currentService As Service In currentResource.Services
                            For Each serviceExtension As ServiceExtension In currentService.Extensions
                                If serviceExtension.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                                    resolvedType = serviceExtension.Type
                                    ' This exits only the extensions loop. The services loop keeps
                                    ' running, but resolvedType is already set, and the outer loop
                                    ' stops at the check below.
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                    If resolvedType IsNot Nothing Then Exit For
                Next

                ' When no resource or extension in this package carries the GUID, the type is
                ' looked up globally by GUID.
                If resolvedType Is Nothing Then
                    'must be on RS/PS
                    resolvedType = ProviderTypeEngine.GetProviderType(ProviderGuid)
                End If
            End If

            If resolvedType Is Nothing Then resolvedType = ProviderType.None

            ' Reads the filtered Limits property. A limit hidden by that filter, such as an
            ' uninstalled one, comes back as Nothing even when GetLimits holds it.
            Return Me.Limits.Entry(LimitName, ProviderGuid, resolvedType.Code, resolvedType.OnlineServiceTypeCode, _packageId, Me.ParentPlan.ParentTemplate.MasterTemplate.PlanTemplateId)
        End Get
    End Property

    ''' <summary>
    ''' Child plan templates owned by this package. They load on first read and are cleaned and
    ''' reused afterwards, like Domains.
    ''' </summary>
    Public ReadOnly Property PlanTemplates() As PlanTemplateCollection
        Get
            If _planTemplates Is Nothing Then
                _planTemplates = New PlanTemplateCollection()

                PlanTemplateEngine.GetPlanTemplates(_packageId, _planTemplates)
            Else
                _planTemplates.Clean()
            End If

            Return _planTemplates
        End Get
    End Property

    ''' <summary>
    ''' Filters the parent plan's available extra features down to those this package's owner may
    ''' buy now. A feature must be marked available, have started, and either not have ended or
    ''' carry the no-end marker. It must also be open to all roles or to the owner's role. When the
    ''' owning account has billing enabled, it must also have at least one cost. A new collection is
    ''' built on every call.
    ''' </summary>
    Public ReadOnly Property AvailableExtraFeatures() As ExtraFeatureCollection
        Get
            Dim filterCriteriaGroup As HelmCollectionFilterCriteria
            Dim filter As New HelmCollectionFilter()
            Dim availableFeatures As New ExtraFeatureCollection()

            filterCriteriaGroup = Nothing

            'is available
            filter.Criteria.Add(New HelmCollectionFilterCriteria("IsAvailable", FilterOperators.EqualTo, Boolean.TrueString))

            'time based
            filter.Criteria.Add(New HelmCollectionFilterCriteria("StartDateUTC.Ticks", FilterOperators.LessThanOrEqualTo, Date.UtcNow.Ticks.ToString))
            ' The end-date condition is a group with two alternatives joined by Or, so a feature
            ' passes if it ends now or later, or if it carries the marker value noted below.
            Dim endCriteria As New HelmCollectionFilterCriteria("EndDateTicks", FilterOperators.GreaterThanOrEqualTo, Date.UtcNow.Ticks.ToString)
            ' An extra feature without an end date (-777745684) has not ended.
            endCriteria.AddCriteria(New HelmCollectionFilterCriteria("EndDateTicks", FilterOperators.EqualTo, "-777745684"), FilterAssociationEnum.Or)
            filter.Criteria.Add(endCriteria)

            'roles
            filterCriteriaGroup = New HelmCollectionFilterCriteria("IsAvailableToAllRoles", FilterOperators.EqualTo, Boolean.TrueString)
            ' Role membership is written as a string expression naming the owner's AccountRoleId.
            ' It is Or-ed with IsAvailableToAllRoles, so either condition admits the feature.
            filterCriteriaGroup.AddCriteria(New HelmCollectionFilterCriteria(String.Format("Roles.Contains({0}|String)", Me.ParentAccount.Role.AccountRoleId), FilterOperators.EqualTo, Boolean.TrueString), FilterAssociationEnum.Or)

            filter.Criteria.Add(filterCriteriaGroup)

            'identify the 0 price plan for non billing entities
            If Me.ParentAccount.Billing.IsBillingEnabled = True Then
                ' Features with no cost entries are removed only for billing-enabled owners. For
                ' non-billing owners, cost is not part of the filter.
                filter.Criteria.Add(New HelmCollectionFilterCriteria("Billing.ExtraFeatureCosts.Count", FilterOperators.GreaterThan, "0"))
            End If

            ' The True argument is passed through to the plan's AvailableExtraFeatures. The filter
            ' writes matching items into availableFeatures.
            Me.ParentPlan.AvailableExtraFeatures(True).Filter(filter, availableFeatures)

            Return availableFeatures
        End Get
    End Property

    ''' <summary>
    ''' Extra features bought for this package. Lazily loaded like the other collections.
    ''' PurchaseExtraFeature appends to it when it is already in memory, and Delete empties it one
    ''' item at a time.
    ''' </summary>
    Public ReadOnly Property ExtraFeatures() As PackageExtraFeatureCollection
        Get
            If _extraFeatures Is Nothing Then
                _extraFeatures = New PackageExtraFeatureCollection()
                PackageExtraFeatureEngine.GetInstance.GetExtraFeatures(Me, _extraFeatures)
            Else
                _extraFeatures.Clean()
            End If

            Return _extraFeatures
        End Get
    End Property

    ''' <summary>
    ''' Resources assigned directly to this package, as opposed to those defined on the plan
    ''' template. AssignResource adds new assignments here only when the collection is already
    ''' loaded.
    ''' </summary>
    Public ReadOnly Property Resources() As PackageResourceCollection
        Get
            If _resources Is Nothing Then
                _resources = New PackageResourceCollection()
                PackageResourceEngine.GetResources(_packageId, _resources)
            Else
                _resources.Clean()
            End If

            Return _resources
        End Get
    End Property

    ''' <summary>
    ''' Merges template resources with package overrides, returning one entry per template resource
    ''' in template order. A package resource replaces its template resource when it matches.
    ''' Template resources with no match are returned as they are.
    ''' </summary>
    Public ReadOnly Property AllResources() As ResourceCollection
        Get
            Dim resourceList As New ResourceCollection
            Dim matchedResource As PackageResource = Nothing
            ' Reset for every template resource, so each one is matched on its own.
            Dim added As Boolean

            For Each templateResource In Me.ParentPlan.ParentTemplate.Resources
                added = False

                For Each matchedResource In Me.Resources
                    ' For a type that allows several instances, the provider GUID must also match,
                    ' so each instance pairs only with its own template entry. For a
                    ' single-instance type, the type codes are enough.
                    If matchedResource.Type.IsMultiplePermitted Then
                        If matchedResource.ProviderGuid.CompareTo(templateResource.ProviderGuid) = 0 AndAlso matchedResource.Type.Code = templateResource.Type.Code AndAlso matchedResource.OnlineServiceType.Code = templateResource.OnlineServiceType.Code Then
                            added = True
                        End If
                    Else
                        If matchedResource.Type.Code = templateResource.Type.Code AndAlso matchedResource.OnlineServiceType.Code = templateResource.OnlineServiceType.Code Then
                            added = True
                        End If
                    End If

                    ' On a match, the loop stops while matchedResource still points at the
                    ' matching package resource. The Add below depends on this, because
                    ' matchedResource is declared outside the loop and otherwise holds the last
                    ' item visited.
                    If added Then Exit For

                Next

                If added Then
                    resourceList.Add(matchedResource)
                Else
                    resourceList.Add(templateResource)
                End If

            Next

            Return resourceList
        End Get
    End Property

    'MARKED FOR DEPRECATION
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _packageId.ToString
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Gets the Package Diskspace usage for the specified date period.
    ''' </summary>
    ''' <param name="StartDate">The Start Date.</param>
    ''' <param name="EndDate">The End Date.</param>
    ''' <param name="DiskspaceDocument">The Diskspace statistics.</param>
    ''' <returns>The Diskspace usage statistics based on the dates.</returns>
    Public Function GetDiskspace(ByVal StartDate As Date, ByVal EndDate As Date, ByRef DiskspaceDocument As XmlDocument) As Result
        Dim returnResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
         String.Format("Attempting to retrieve the Diskspace for Package Id {0}.", _
          Me.PackageId))

        Try
            ' A reversed range fails with PackageError code 27 and never reaches the engine, so
            ' DiskspaceDocument is left as the caller passed it.
            If StartDate.Ticks > EndDate.Ticks Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                 String.Format("Unable to retrieve the Diskspace for Package Id {0} as the specified Start Date is later than the End Date.", _
                  Me.PackageId))

                returnResult = New Result
                returnResult.SetResponse(ResponseStatus.Failure, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
            Else
                ' The engine gets the Me.PackageId value, which is the stored id after any earlier
                ' Save.
                returnResult = PackageEngine.GetDiskspace(StartDate, EndDate, PackageId, DiskspaceDocument)

                If returnResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                     String.Format("Successfully retrieved the Diskspace for Package Id {0} (Start Date: {1}, End Date : {2}).", _
                      Me.PackageId, StartDate.Ticks, EndDate.Ticks))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                     String.Format("Failed to retrieve the Diskspace for Package Id {0} (Start Date: {1}, End Date : {2}).", _
                      Me.PackageId, StartDate.Ticks, EndDate.Ticks))
                End If
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
             String.Format("The exception {0} occurred while attempting to retrieve the Package Diskspace usage.", _
              ex.Message))

            ' Any exception replaces the partial result with a fresh Generic failure. The stack
            ' trace goes into AdvancedErrors, and the log gets only the message.
            returnResult = New Result
            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Package Diskspace usage: {0}", _
             ex.StackTrace)
        End Try

        Return returnResult
    End Function

    ''' <summary>
    ''' Gets the Package Bandwidth usage for the specified date period.
    ''' </summary>
    ''' <param name="StartDate">The Start Date.</param>
    ''' <param name="EndDate">The End Date.</param>
    ''' <param name="BandwidthDocument">The Bandwidth statistics.</param>
    ''' <returns>The Bandwidth usage statistics based on the dates.</returns>
    Public Function GetBandWidth(ByVal StartDate As Date, ByVal EndDate As Date, ByRef BandwidthDocument As XmlDocument) As Result
        Dim returnResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
         String.Format("Attempting to retrieve the Bandwidth for Package Id {0}.", _
          Me.PackageId))

        Try
            ' Tick comparison, so a zero-length range with StartDate equal to EndDate is passed on
            ' to the engine.
            If StartDate.Ticks > EndDate.Ticks Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                 String.Format("Unable to retrieve the Bandwidth for Package Id {0} as the specified Start Date is later than the End Date.", _
                  Me.PackageId))

                returnResult = New Result
                returnResult.SetResponse(ResponseStatus.Failure, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
            Else
                returnResult = PackageEngine.GetBandWidth(StartDate, EndDate, PackageId, BandwidthDocument)

                If returnResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                     String.Format("Successfully retrieved the Bandwidth for Package Id {0} (Start Date: {1}, End Date : {2}).", _
                      Me.PackageId, StartDate.Ticks, EndDate.Ticks))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                     String.Format("Failed to retrieve the Bandwidth for Package Id {0} (Start Date: {1}, End Date : {2}).", _
                      Me.PackageId, StartDate.Ticks, EndDate.Ticks))
                End If
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
             String.Format("The exception {0} occurred while attempting to retrieve the Package Bandwidth.", _
              ex.Message))

            returnResult = New Result
            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Package Bandwidth: {0}", _
             ex.StackTrace)
        End Try

        Return returnResult
    End Function

    ''' <summary>
    ''' Removes a service from every child plan template. If that succeeds and ResourcesRef is still
    ''' in AllResources, the package's installed limits for the provider GUID and type are deleted,
    ''' followed by the matching limits on the package's extra features. Failures are gathered as
    ''' child Results. The final response is PackageSuccess 16 or PackageError 24, with the GUID and
    ''' type code as parameters.
    ''' </summary>
    Friend Function DeleteService(ByRef ResourcesRef As ResourceCollection, ByVal ServiceId As Integer, ByVal ProviderGuid As Guid, ByVal Type As ProviderType) As Result
        Dim returnResult As New Result
        Dim resourceResult As Result = Nothing
        Dim limitIndex As Integer = 0
        Dim currentLimit As PackageLimit = Nothing
        Dim deletedLimits As HelmObjectList(Of PackageLimit) = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteService", _
         String.Format("Attempting to delete Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) for Package {3}.", _
          ServiceId, ProviderGuid.ToString, Type.Code, Me.Key))

        Try
            'remove the service from plan templates
            For Each childTemplate In Me.PlanTemplates
                resourceResult = childTemplate.DeleteService(ResourcesRef, ServiceId, ProviderGuid, Type)
                If resourceResult.Status = ResponseStatus.Failure Then
                    'one of the plan templates has failed to delete, no need to proceed further, but collect the error
                    returnResult.AppendChild(resourceResult)
                End If
            Next

            'remove the limits if the last resource for the group has been removed
            If returnResult.AllStatus = ResponseStatus.Success Then
                'Am i the last one in the group to remove?
                If Me.AllResources.Contains(ResourcesRef) Then
                    deletedLimits = New HelmObjectList(Of PackageLimit)

                    ' Walks GetLimits by index. The index only advances when a limit is skipped.
                    ' After a successful Delete, the same index is read again from whatever
                    ' GetLimits then holds. The first failed delete stops the walk.
                    Do While limitIndex < Me.GetLimits.Count
                        currentLimit = Me.GetLimits.Item(limitIndex)
                        ' A limit qualifies when its provider GUID and provider type code match
                        ' the removed service and it is installed. Limits of other providers are
                        ' skipped.
                        If currentLimit.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso currentLimit.ProviderType.Code = Type.Code AndAlso currentLimit.IsInstalled = True Then
                            resourceResult = currentLimit.Delete
                            If resourceResult.Status = ResponseStatus.Success Then
                                deletedLimits.Add(currentLimit)
                            Else
                                'it failed, so collect it for error processing purposes and no need to iterate anymore
                                returnResult.AppendChild(resourceResult)
                                Exit Do
                            End If
                        Else
                            limitIndex = limitIndex + 1
                        End If
                    Loop

                    ' deletedLimits.Count is used as a condition, so any nonzero count counts as
                    ' True. Feature limits are only examined when at least one package limit was
                    ' removed and nothing has failed so far.
                    If returnResult.AllStatus = ResponseStatus.Success AndAlso deletedLimits.Count Then
                        Dim featureLimit As ExtraFeatureLimit = Nothing
                        limitIndex = 0

                        For Each packageFeature In Me.ExtraFeatures
                            ' Reset per feature, so each feature's own limit list is scanned from
                            ' the start.
                            limitIndex = 0
                            Do While limitIndex < packageFeature.GetLimits.Count
                                featureLimit = packageFeature.GetLimits.Item(limitIndex)

                                'need to delete the extended feature limits associated with the packgae limit being removed
                                If deletedLimits.Contains(featureLimit.Name & "|" & packageFeature.PackageId & "|" & ProviderGuid.ToString.ToUpper & "|" & Type.Code) Then
                                    resourceResult = featureLimit.Delete
                                    If resourceResult.Status = ResponseStatus.Success Then
                                        'do nothing here
                                    Else
                                        'it failed, so collect it for error processing purposes and no need to iterate anymore
                                        returnResult.AppendChild(resourceResult)
                                        ' One failed feature-limit delete stops the scan of that
                                        ' feature's limits only. The For Each still moves on to
                                        ' the next feature.
                                        Exit Do
                                    End If
                                Else
                                    limitIndex = limitIndex + 1
                                End If
                            Loop
                        Next
                    End If
                End If
            End If

            If returnResult.AllStatus = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteService", _
                 String.Format("Successfully deleted Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) from Package {3}.", _
                  ServiceId, ProviderGuid.ToString, Type.Code, Me.Key))

                ' The success response carries providerguid and providertypecode as a
                ' pipe-separated parameter string, so callers can tell which service was removed.
                returnResult.SetResponse(ResponseStatus.Success, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess", String.Format("providerguid={0}|providertypecode={1}", ProviderGuid.ToString, Type.Code))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteService", _
                 String.Format("Failed to delete Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) from Package {3}.", _
                  ServiceId, ProviderGuid.ToString, Type.Code, Me.Key))

                returnResult.SetResponse(ResponseStatus.Failure, 24, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError", String.Format("providerguid={0}|providertypecode={1}", ProviderGuid.ToString, Type.Code))
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteService", _
             String.Format("The exception {0} occurred while attempting to delete the Service (Service Id: {1}, Provider Guid: {2},  Provider Type Code: {3}) for Package {4}.", _
              ex.Message, ServiceId, ProviderGuid.ToString, Type.Code, Me.Key))

            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) for Package {3}: {4}.", _
             ServiceId, ProviderGuid.ToString, Type.Code, Me.Key, ex.StackTrace)
        End Try

        Return returnResult
    End Function

    ''' <summary>
    ''' Looks up one limit in the unfiltered GetLimits cache, keyed on name, provider GUID, provider
    ''' type code, online service type code, this package id and the master template's id.
    ''' CheckLimit and CheckLimitIsAvailable use it, so uninstalled limits are found here, unlike
    ''' through the default Limit property.
    ''' </summary>
    Friend Function GetLimit(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer) As PackageLimit
        Return Me.GetLimits.Entry(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, _packageId, Me.ParentPlan.ParentTemplate.MasterTemplate.PlanTemplateId)
    End Function

    ''' <summary>
    ''' Loads and caches every limit for this package. The limits are keyed on the nearest plan
    ''' template, walking upward from the current plan's template, that does not inherit its
    ''' resources. Later calls return the cached collection after calling Clean on it.
    ''' </summary>
    Friend Function GetLimits() As PackageLimitCollection
        Dim template As PlanTemplate

        If _limits Is Nothing Then
            _limits = New PackageLimitCollection()

            template = Me.ParentPlan.ParentTemplate

            ' Each pass moves from a template that inherits resources to the template of its
            ' owning package's plan. The loop ends at the first template with ResourcesInherited =
            ' False. Example: template 7 inherits, its package's plan uses template 3, which does
            ' not, so limits load against template 3.
            Do
                If template.ResourcesInherited Then template = template.ParentPackage.ParentPlan.ParentTemplate
            Loop While template.ResourcesInherited

            ' The engine fills _limits by reference for this package id and the resolved template
            ' id.
            PackageLimitEngine.GetLimits(_packageId, template.PlanTemplateId, _limits)
        Else
            _limits.Clean()
        End If

        Return _limits
    End Function

    ''' <summary>
    ''' Assigns a concrete resource to the package. The resource's provider GUID must appear among
    ''' the plan template's resources. If the same resource is already assigned, only its
    ''' AllowStaticIPs flag is brought in line. A second resource of a single-instance type is
    ''' refused. Otherwise a new package resource is created and its key is returned through
    ''' SetString.
    ''' </summary>
    Public Function AssignResource(ByRef ResourceRef As Resource, ByVal AllowStaticIps As Boolean) As Result
        Dim returnResult As New Result
        Dim resourceResult As Result = Nothing
        Dim assignedResource As PackageResource = Nothing
        Dim existsInPackage, existsInTemplate, isMultiPermitted As Boolean

        existsInPackage = False
        existsInTemplate = False
        isMultiPermitted = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
         String.Format("Attempting to assign a Resource to Package Id {0}.", _
          _packageId))

        ' Demo logins are refused before any permission check or lookup, with Generic code 5.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
             "The current Login is for Demonstration only. A Resource cannot be assigned to a Package.")

            returnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("OverridePackageResource") Then
            Try
                'verify that the resource type exists in the package template resources
                For Each templateResource As PlanTemplateResource In Me.ParentPlan.ParentTemplate.Resources
                    ' Only the provider GUID is compared against the template here. The type codes
                    ' are checked only against resources already on the package.
                    If templateResource.ProviderGuid.CompareTo(ResourceRef.ProviderGuid) = 0 Then
                        existsInTemplate = True
                        Exit For
                    End If
                Next

                If existsInTemplate Then
                    ' The first package resource that hits either condition ends the scan. When a
                    ' collection holds both a same-id match and a blocking same-type resource,
                    ' whichever comes first decides the outcome.
                    For Each assignedResource In Me.Resources
                        'verify that the resource type and instance does not exist in the package resources
                        If assignedResource.ResourceId = ResourceRef.ResourceId Then
                            existsInPackage = True
                            'If the resource instance is already assigned to the package then exit
                            Exit For
                        ElseIf assignedResource.Type.Code = ResourceRef.Type.Code AndAlso Not assignedResource.Type.IsMultiplePermitted Then
                            isMultiPermitted = True
                            'If the resource of a certain type and the resource type does not permit multi assignment then exit
                            Exit For
                        End If
                    Next

                    If isMultiPermitted Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
                         String.Format("Unable to assign Resource (Resource Id: {0}, Type: {1}) to Package {2} as a Resource of this type has already been assigned", _
                          ResourceRef.ResourceId, ResourceRef.Type.Code, ResourceRef.Type, _packageId))

                        returnResult.SetResponse(ResponseStatus.Failure, 19, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")

                    ElseIf existsInPackage Then
                        ' Re-assigning the same resource succeeds with code 13 either way. A save
                        ' only happens when the requested AllowStaticIps differs from the stored
                        ' flag.
                        If assignedResource.AllowStaticIPs = AllowStaticIps Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
                             String.Format("The specified Resource Id {0} has already been assigned to the Package Id {1}", _
                              ResourceRef.ResourceId, _packageId))

                            returnResult.SetResponse(ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                        Else
                            assignedResource.AllowStaticIPs = AllowStaticIps
                            ' On a failed save, the flag stays changed in memory while the
                            ' response reports PackageError 18 with the save failure attached.
                            resourceResult = assignedResource.Save
                            If resourceResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
                                 String.Format("The specified Resource Id {0} has already been assigned to the Package Id {1}", _
                                  ResourceRef.ResourceId, _packageId))

                                returnResult.SetResponse(ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
                                 String.Format("Failed to assign Resource Id {0} to Package Id {1}", _
                                  ResourceRef.ResourceId, _packageId))

                                returnResult.SetResponse(ResponseStatus.Failure, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                                returnResult.AppendChild(resourceResult)
                            End If
                        End If
                    Else
                        'Assign the resource to the package
                        resourceResult = PackageResourceEngine.Create(Me, ResourceRef, AllowStaticIps, False, assignedResource)

                        If resourceResult.Status = ResponseStatus.Success Then
                            'do not create the package resource collection if it is not yet in the memory
                            If assignedResource IsNot Nothing AndAlso _resources IsNot Nothing Then _resources.Add(assignedResource)

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
                             String.Format("Successfully assigned Resource Id {0} to Package Id {1}", _
                              ResourceRef.ResourceId, _packageId))

                            returnResult.SetResponse(ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                            ' The Result string carries the new package resource's Key so that
                            ' callers can find it again.
                            returnResult.SetString(assignedResource.Key)
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
                             String.Format("Failed to assign Resource Id {0} to Package Id {1}", _
                              ResourceRef.ResourceId, _packageId))

                            returnResult.SetResponse(ResponseStatus.Failure, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                            returnResult.AppendChild(resourceResult)
                        End If

                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
                     String.Format("Unable to assign Resource Id {0} to Package Id {1} as there is no Resource (Guid: {2}, Type: {3}) present in the parent Plan Template Id {4}.", _
                      ResourceRef.ResourceId, _packageId, ResourceRef.ProviderGuid.ToString.ToUpper, ResourceRef.Type.Code, Me.ParentPlan.ParentTemplate.PlanTemplateId))

                    returnResult.SetResponse(ResponseStatus.Failure, 20, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
                 String.Format("The exception {0} occurred while attempting to assign a Resource to a Package.", _
                  ex.Message))

                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Resource to a Package: {0}.", _
                 ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AssignResource", _
             String.Format("The Account Id: {0} has insufficient permissions to asign a Resource to a Package.", _
              SystemSetting.CurrentLogin.AccountId))

            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Convenience overload that refreshes with IsRealTime = False.
    ''' </summary>
    Public Function RefreshUsage() As Result
        Return Me.RefreshUsage(False)
    End Function

    ''' <summary>
    ''' Recomputes usage from the bottom up. Child plan templates and domains are refreshed first.
    ''' Then each package limit's usage is set to the sum of their totals, and extra features are
    ''' reapplied to it. Failures are collected and the remaining items are still processed. The
    ''' response is PackageSuccess 6 or PackageError 8.
    ''' </summary>
    Public Function RefreshUsage(ByVal IsRealTime As Boolean) As Result
        Dim returnResult As New Result
        Dim internalResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", _
         String.Format("Attempting to refresh the usage figures for the Package {0} Plan Templates.", Me.Key))

        Try
            ' Children are refreshed before the limits are summed, so the totals read below come
            ' from fresh figures.
            For Each childTemplate In Me.PlanTemplates
                internalResult = childTemplate.RefreshUsage(IsRealTime)
                If internalResult.AllStatus = ResponseStatus.Failure Then returnResult.AppendChild(internalResult)
            Next

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", _
             String.Format("Completed the refresh of the usage figures for the Package {0} Plan Template(s).", Me.Key))

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", _
             String.Format("Attempting to refresh the usage figures for the Package {0} Domains(s).", Me.Key))

            For Each childDomain As Domain In Me.Domains
                internalResult = childDomain.RefreshUsage(IsRealTime)
                If internalResult.AllStatus = ResponseStatus.Failure Then returnResult.AppendChild(internalResult)
            Next

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", _
             String.Format("Recalculating usage figures for the Package {0} Limit(s).", Me.Key))

            ' Iterates the unfiltered limit cache, so uninstalled limits are also recalculated.
            For Each currentLimit As PackageLimit In Me.GetLimits
                'set the usage for aggregated limits
                internalResult = currentLimit.SetUsage(Me.PlanTemplates.GetLimits(currentLimit.Name, currentLimit.ProviderGuid, currentLimit.ProviderType.Code).TotalUsage + Me.Domains.GetLimits(currentLimit.Name, currentLimit.ProviderGuid, currentLimit.ProviderType.Code).TotalUsage, LimitActionType.Replace, False)
                If internalResult.Status = ResponseStatus.Failure Then returnResult.AppendChild(internalResult)

                'apply the extra features
                currentLimit.SetExtendedValue(ExtendedValueType.NotSet)
                ' This call also saves the limit, so the usage set above is persisted here as
                ' well.
                internalResult = Me.ApplyExtraFeatures(currentLimit)
                If internalResult.Status = ResponseStatus.Failure Then returnResult.AppendChild(internalResult)
            Next

            If returnResult.AllStatus = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", _
                 String.Format("Successfully refreshed usage for Package {0}.", Me.Key))

                returnResult.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", _
                 String.Format("Failed to refresh usage for Package Id {0}.", Me.Key))

                returnResult.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RefreshUsage", _
             String.Format("The exception {0} occurred while attempting to refresh Limit Usage figures for Package {1}.", _
              ex.Message, Me.Key))

            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to refresh Limit Usage figures for Package {0}: {1}.", _
             Me.Key, ex.StackTrace)
        End Try

        Return returnResult
    End Function

    ''' <summary>
    ''' Re-extends every cached limit from scratch by resetting each one to NotSet and applying the
    ''' package's extra features to it. Each limit is saved by the per-limit overload. The response
    ''' is PackageSuccess 15 when every limit succeeded, otherwise PackageError 22 with the failures
    ''' attached.
    ''' </summary>
    Friend Function ApplyExtraFeatures() As Result
        Dim returnResult As New Result
        Dim internalResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ApplyExtraFeatures", _
         String.Format("Applying the Extra Feature(s) for the Package {0}.", _
          Me.Key))

        For Each currentLimit As PackageLimit In Me.GetLimits()
            currentLimit.SetExtendedValue(ExtendedValueType.NotSet)
            ' Failures are gathered without stopping the loop, so the remaining limits are still
            ' processed and saved.
            internalResult = ApplyExtraFeatures(currentLimit)
            If internalResult.Status = ResponseStatus.Failure Then returnResult.AppendChild(internalResult)
        Next

        If returnResult.AllStatus = ResponseStatus.Success Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ApplyExtraFeatures", _
             String.Format("Succesfully applied the Extra Feature(s) for the Package {0}.", _
              Me.Key))

            returnResult.SetResponse(ResponseStatus.Success, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ApplyExtraFeatures", _
             String.Format("Failed to apply the Extra Feature(s) for the Package {0}.", _
              Me.Key))

            returnResult.SetResponse(ResponseStatus.Failure, 22, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Adds the effect of every purchased extra feature whose limit matches LimitRef on name
    ''' (ignoring case), provider GUID and provider type code, then saves LimitRef even when nothing
    ''' matched. Callers reset ExtendedValue to NotSet first, because non-tickbox features add onto
    ''' any value already present. The response is PackageSuccess 14 or PackageError 21.
    ''' </summary>
    Friend Function ApplyExtraFeatures(ByRef LimitRef As PackageLimit) As Result
        Dim returnResult As New Result
        Dim internalResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExtendPackageLimit",
         String.Format("Applying the Extra Feature(s) for the Package Limit {0}.", _
          LimitRef.Key))

        Try
            For Each packageFeature In Me.ExtraFeatures
                For Each featureLimit In packageFeature.Limits
                    If String.Compare(featureLimit.Name, LimitRef.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 AndAlso featureLimit.ProviderGuid.CompareTo(LimitRef.ProviderGuid) = 0 AndAlso featureLimit.ProviderType.Code = LimitRef.ProviderType.Code Then
                        'gotcha
                        If LimitRef.ExtendedValue <> -1 Then
                            ' An unlimited feature limit sets the extended value to Unlimited,
                            ' whatever the quantities are.
                            If featureLimit.IsUnlimited Then
                                LimitRef.SetExtendedValue(ExtendedValueType.Unlimited)
                            ElseIf featureLimit.Type = DataTypeEnum.Tickbox Then
                                'feature gets applied only ONCE
                                If LimitRef.ExtendedValue = ExtendedValueType.NotSet AndAlso featureLimit.Quantity = 1 Then
                                    'need to apply the extended value ONCE
                                    LimitRef.SetExtendedValue(featureLimit.Quantity)
                                End If
                            Else
                                'handles reset for subsequent purchase of extra feature
                                If LimitRef.ExtendedValue = ExtendedValueType.NotSet Then
                                    'need to apply the extended value ONCE
                                    LimitRef.SetExtendedValue(packageFeature.Quantity * featureLimit.Quantity)
                                Else
                                    ' Later matches add on top. Continuing the example, a second
                                    ' feature bought once with quantity 5 brings the value from 10
                                    ' to 15.
                                    LimitRef.SetExtendedValue(LimitRef.ExtendedValue + packageFeature.Quantity * featureLimit.Quantity)
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            ' Saving here is what persists both the new extended value and any usage set earlier
            ' by RefreshUsage.
            internalResult = LimitRef.Save

            If internalResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExtendPackageLimit",
                 String.Format("Succesfully applied the Extra Feature(s) for the Package Limit {0}.", _
                  LimitRef.Key))

                returnResult.SetResponse(ResponseStatus.Success, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExtendPackageLimit",
                 String.Format("Failed to apply the Extra Feature(s) for the Package Limit {0}.", _
                  LimitRef.Key))

                returnResult.SetResponse(ResponseStatus.Failure, 21, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExtendPackageLimit",
             String.Format("The exception {0} occurred while attempting to extend the Package Limit {1}.", _
              ex.Message, LimitRef.Key))

            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to extend the Package Limit {0}: {1}.", _
             LimitRef.Key, ex.StackTrace)
        End Try

        Return returnResult
    End Function

    ''' <summary>
    ''' Creates a non-parked domain with no excluded resources.
    ''' </summary>
    Public Function CreateDomain(ByVal DomainName As String, ByRef PreferredServicesRef As ServiceCollection) As Result
        Return Me.CreateDomain(DomainName, False, PreferredServicesRef, Nothing)
    End Function

    ''' <summary>
    ''' Creates a non-parked domain, passing the caller's excluded resource ids through.
    ''' </summary>
    Public Function CreateDomain(ByVal DomainName As String, ByRef PreferredServicesRef As ServiceCollection, ByRef ExcludedResourcesRef As List(Of Integer)) As Result
        Return Me.CreateDomain(DomainName, False, PreferredServicesRef, ExcludedResourcesRef)
    End Function

    ''' <summary>
    ''' Creates a domain on this package. The licence check runs first, and if it fails its Result
    ''' is returned unchanged. Parked domains are created bare with status Parked and count against
    ''' MaxParkedDomains. Other domains go through DomainEngine.InstallDomain, which picks their
    ''' services, and are then marked Active and counted against MaxDomains. On success the new
    ''' domain id is returned through SetInteger.
    ''' </summary>
    Public Function CreateDomain(ByVal DomainName As String, ByVal IsParked As Boolean, ByRef PreferredServicesRef As ServiceCollection, ByRef ExcludedResourcesRef As List(Of Integer)) As Result
        Dim returnResult As Result = Nothing
        Dim internalResult As Result = Nothing
        Dim services As New ServiceCollection
        Dim serviceLimits As New OnlineServiceLimitList
        Dim newDomain As Domain = Nothing
        Dim creationDate As DateTime = Date.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
         String.Format("Attempting to create a Domain against Package Id {0}.", _
          _packageId))

        ' The licence check comes before the demo and permission checks. Its Result object becomes
        ' the return value unless a later branch replaces it.
        returnResult = Domain.CheckLicence(LimitCheckEnum.Reached)

        If returnResult.Status = ResponseStatus.Success Then
            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                 String.Format("The current Login is Demo. Unable to create Domain {0} against a Package.", _
                  DomainName))

                returnResult = New Result
                returnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ElseIf PermissionEngine.GetInstance.CheckPermission("CreateOnlineService") Then
                Try
                    ' Duplicate names are refused with DomainError 1 before any limit is
                    ' consulted.
                    If Domain.Exists(DomainName) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                         String.Format("Unable to create Domain {0} as the specified Domain already exists.", _
                          DomainName))

                        returnResult = New Result
                        returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                    ElseIf IsParked Then
                        returnResult = New Result()
                        ' Checked as an Add of one more parked domain at package level, with
                        ' Guid.Empty and type code 0. If CheckLimit reports the limit reached, no
                        ' domain is created and DomainError 2 is returned.
                        If Me.CheckLimit("MaxParkedDomains", Guid.Empty, 0, 1, LimitActionType.Add) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain",
                                 String.Format("Unable to create Domain {0} as the Limit {1} has been reached.",
                                  DomainName, "MaxParkedDomains"))

                            returnResult.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                        Else
                            ' Id -1 marks the domain as new. Creation and modification dates share
                            ' one UTC timestamp taken at the start of the method.
                            newDomain = New Domain(-1, 1, DomainName,
                                _accountId, _packageId, ParentPlan.ParentTemplate.PlanTemplateId, creationDate, creationDate)

                            ' A parked domain is stored with no services, hence Nothing for the
                            ' service collection.
                            internalResult = DomainEngine.Create(newDomain, Nothing)

                            If internalResult.Status = ResponseStatus.Success Then
                                internalResult = newDomain.SetStatus(DomainStatusEnum.Parked)
                                ' Each step runs only if the previous one succeeded, so
                                ' internalResult holds the first failure. The parked-domain usage
                                ' is raised by 1 through the domain's own MaxParkedDomains limit.
                                If internalResult.Status = ResponseStatus.Success Then internalResult = newDomain.GetLimit("MaxParkedDomains", Guid.Empty, 0).SetUsage(1, LimitActionType.Add, True)
                            End If

                            If internalResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                                 String.Format("Successfully created Domain Id {0} against Package Id {1}.", _
                                  newDomain.OnlineServiceId, _packageId))

                                returnResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                                returnResult.SetInteger(newDomain.OnlineServiceId)
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                                 String.Format("Failed to create the Domain {0} against Package Id {1}.", _
                                  DomainName, _packageId))

                                returnResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                                returnResult.AppendChild(internalResult)
                            End If
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                         String.Format("Attempting to create Domain {0}.", DomainName))

                        ' InstallDomain fills services, serviceLimits and newDomain by reference.
                        ' Its Result becomes returnResult, so when it fails that failure is
                        ' returned as is, and nothing is stored.
                        returnResult = DomainEngine.InstallDomain(DomainName, ParentAccount, Me, PreferredServicesRef, ExcludedResourcesRef, services, serviceLimits, newDomain)
                        If returnResult.Status = ResponseStatus.Success Then

                            ' The domain is stored together with the services that InstallDomain
                            ' chose.
                            internalResult = DomainEngine.Create(newDomain, services)

                            If internalResult.Status = ResponseStatus.Success Then
                                internalResult = newDomain.SetStatus(DomainStatusEnum.Active)
                                If internalResult.Status = ResponseStatus.Success Then
                                    internalResult = newDomain.GetLimit("MaxDomains", Guid.Empty, 0).SetUsage(1, LimitActionType.Add, True)
                                    If internalResult.Status = ResponseStatus.Success Then
                                        ' Applying service settings only changes what is logged. A
                                        ' failure here does not alter internalResult, so the
                                        ' domain is still reported as created.
                                        If newDomain.SetServiceSettings(returnResult) Then
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain",
                                             String.Format("Successfully applied the Service Settings for the Domain {0}.",
                                              DomainName))
                                        Else
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain",
                                             String.Format("Failed to apply the Service Settings for the Domain {0}.",
                                              DomainName))
                                        End If
                                    End If
                                End If
                            End If

                            If internalResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                                 String.Format("Successfully created Domain Id {0} against Package Id {1}.", _
                                  newDomain.OnlineServiceId, _packageId))

                                ' Success is recorded before provisioning runs. A provisioning
                                ' failure is attached as a child but does not change the top-level
                                ' success status.
                                returnResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                                returnResult.SetInteger(newDomain.OnlineServiceId)

                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", String.Format("Preparing to Execute Provisioning Methods for the Domain {0}.", newDomain.Name))
                                'provisioning methods are called, always as inherited from the MasterTemplate
                                internalResult = OnlineServiceEngine.ExecuteProvisionMethods(newDomain, Me.ParentPlan.ParentTemplate.Methods, Nothing)
                                If internalResult.Status = ResponseStatus.Failure Then
                                    returnResult.AppendChild(internalResult)
                                End If
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                                 String.Format("Successfully created Domain {0} against Package Id {1}.", _
                                  DomainName, _packageId))

                                returnResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                                returnResult.AppendChild(internalResult)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                     String.Format("The exception {0} occurred while attempting to assign a create a Domain against Plan Template.", _
                      ex.Message))

                    returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Domain against a Plan Template: {0}.", _
                     ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomain", _
                 String.Format("The Account Id: {0} has insufficient permissions to create a Domain against a Plan Template.", _
                  SystemSetting.CurrentLogin.AccountId))

                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Creates a child plan template owned by this package and returns it through PlanTemplateRef,
    ''' with its id also given through SetInteger. A name already used among this package's plan
    ''' templates is refused with PlanTemplateError 38. The response is PackageSuccess 7 or
    ''' PackageError 9.
    ''' </summary>
    Public Function CreatePlanTemplate(ByVal TemplateName As String, ByVal IsResourcesInherited As Boolean, ByVal IsProvisioningInherited As Boolean, ByRef PlanTemplateRef As PlanTemplate) As Result
        Dim returnResult As New Result
        Dim internalResult As Result = Nothing
        ' Declared but not read anywhere in this method.
        Dim check As Boolean = True

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreatePlanTemplate", _
         String.Format("Attempting to create a Plan Template against Package Id {0}.", _
          _packageId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreatePlanTemplate", _
               "The current Login is Demo. Unable to create a Plan Template against Package.")

            returnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

        ElseIf PermissionEngine.GetInstance.CheckPermission("CreatePlanTemplate") Then
            Try

                ' PlanTemplateRef is handed to ContainsName by reference, so on a duplicate name
                ' the caller's reference may be filled by that call.
                If PlanTemplates.ContainsName(TemplateName, PlanTemplateRef) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreatePlanTemplate", _
                     String.Format("Unable to create the Plan Template {0} as a Plan Template of this name already exists.", _
                      TemplateName))

                    returnResult.SetResponse(ResponseStatus.Failure, 38, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")

                Else
                    ' The new template is created under this package's account id. The inheritance
                    ' flags are passed as given, and the third flag is fixed at False.
                    internalResult = PlanTemplateEngine.Create(AccountId, TemplateName, _packageId, IsResourcesInherited, IsProvisioningInherited, False, PlanTemplateRef)

                    If internalResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreatePlanTemplate", _
                         String.Format("Successfully created Plan Template Id {0} against Package Id {1}.", _
                          PlanTemplateRef.PlanTemplateId, _packageId))

                        returnResult.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                        returnResult.SetInteger(PlanTemplateRef.PlanTemplateId)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreatePlanTemplate", _
                         String.Format("Failed to create Plan Template {0} against Package Id {1}.", _
                          TemplateName, _packageId))

                        returnResult.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                        returnResult.AppendChild(internalResult)
                    End If
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreatePlanTemplate", _
                 String.Format("The exception {0} occurred while attempting to create a Plan Template against a Package.", _
                  ex.Message))

                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Template against a Package: {0}.", _
                 ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreatePlanTemplate", _
             String.Format("The Account Id: {0} has insufficient permissions to create a Plan Template against a Package.", _
              SystemSetting.CurrentLogin.AccountId))

            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return returnResult
    End Function

    'MARKED FOR DEPRECATION
    Public Function CheckLimit(ByVal LimitName As String, ByVal OnlineServiceTypeCode As Integer) As Boolean
        Return Me.CheckLimit(LimitName, Guid.Empty, 0, OnlineServiceTypeCode, LimitActionType.Add)
    End Function

    ''' <summary>
    ''' Returns True when Operation would exceed the limit. Any parent package is checked first, and
    ''' if it is reached this package is not examined. A shared package sums usage and value over
    ''' all of the account's shared packages on the same template, while a non-shared package uses
    ''' its own limit. A missing limit counts as reached, and an unlimited or unlimited-extended
    ''' limit counts as not reached.
    ''' </summary>
    Friend Function CheckLimit(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal Operation As LimitActionType) As Boolean
        Dim isLimitReached As Boolean = False
        Dim checkUnlimited As Boolean = False
        Dim checkAggregated As PackageLimit = Nothing
        Dim sharedPackage As Package = Nothing
        Dim packages As PackageCollection = Nothing
        Dim limitValue, limitUsage As Long

        limitValue = 0
        limitUsage = 0

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
         String.Format("Attempting to check the Limit {0} for Package Id {1}.", _
          LimitName, _packageId))

        ' Recursion goes up through ParentPlan.ParentPackage, so each ancestor package is checked
        ' in turn before the shared and own limits below.
        If Me.IsShared Then
            'if the package is shared then check the parent package limit first
            'and, get the shared packages for the parent account and check if there is any limit reached
            If Me.ParentPlan.ParentPackage IsNot Nothing Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
                 String.Format("Checking the Limit {0} for the Parent Package Id {1}.", _
                  LimitName, Me.ParentPlan.ParentPackage.PackageId))

                isLimitReached = Me.ParentPlan.ParentPackage.CheckLimit(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, Operation)
            End If

            If Not isLimitReached Then
                ' The shared set comes from the owning account's packages filtered by account id
                ' and the plan's template id.
                packages = Me.ParentAccount.Packages.GetShared(_accountId, Me.ParentPlan.TemplateId)

                ' Count is used as a condition, so an empty shared set skips the loop. Both totals
                ' then stay 0, and an Add check ends up reached because 0 >= 0.
                If packages.Count Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
                     String.Format("Checking the Limit {0} for the the Shared Packages for Package Id {1}.", _
                      LimitName, _packageId))

                    For Each sharedPackage In packages
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", String.Format("Checking Shared Package Limits for Package Id {0}", sharedPackage.PackageId))

                        checkAggregated = sharedPackage.GetLimit(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode)

                        ' One shared package without the limit stops the scan and blocks the
                        ' operation.
                        If checkAggregated Is Nothing Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit",
                             String.Format("Unable to retrieve Package Limits for Package Id {0}. Assumming that the Limit has been reached.",
                              sharedPackage.PackageId))

                            isLimitReached = True
                            Exit For
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit",
                             String.Format("The usage of Limit {0} is at {1}.",
                              checkAggregated.Name, checkAggregated.Usage))

                            ' One unlimited shared package makes the whole shared group unlimited,
                            ' and the final step forces the result to False.
                            If checkAggregated.IsUnlimited OrElse (checkAggregated.IsExtended AndAlso checkAggregated.ExtendedValue = ExtendedValueType.Unlimited) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
                                 String.Format("The Limit {0} is unlimited.", _
                                  checkAggregated.Name))

                                checkUnlimited = True
                                Exit For
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
                                 String.Format("The value of Limit {0} is at {1}.", _
                                  checkAggregated.Name, checkAggregated.Value))

                                ' Totals accumulate across the shared packages. Example: usages 3
                                ' and 4 and values 5 and 5 give 7 against 10, so one more can be
                                ' added.
                                limitUsage += checkAggregated.Usage
                                limitValue += checkAggregated.Value
                            End If

                        End If
                    Next
                End If

            End If
        Else
            If Me.ParentPlan.ParentPackage IsNot Nothing Then
                isLimitReached = Me.ParentPlan.ParentPackage.CheckLimit(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, Operation)
            End If

            If Not isLimitReached Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
                 String.Format("Checking Non-Shared Limits for Package {0}", _packageId))

                ' A non-shared package is judged only by its own limit, found through the
                ' unfiltered limit cache.
                checkAggregated = Me.GetLimit(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode)

                If checkAggregated Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit",
                     String.Format("Unable to retrieve Package Limits for Package Id {0}. Assumming that the Limit has been reached.",
                      _packageId))

                    isLimitReached = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
                     String.Format("The usage of Limit {0} is at {1}.", _
                      checkAggregated.Name, checkAggregated.Usage))

                    If checkAggregated.IsUnlimited OrElse (checkAggregated.IsExtended AndAlso checkAggregated.ExtendedValue = ExtendedValueType.Unlimited) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
                         String.Format("The Limit {0} is unlimited.", _
                          checkAggregated.Name))

                        checkUnlimited = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimit", _
                         String.Format("The value of Limit {0} is at {1}.", _
                          checkAggregated.Name, checkAggregated.Value))

                        limitUsage += checkAggregated.Usage
                        limitValue += checkAggregated.Value
                    End If

                End If
            End If
        End If

        ' An unlimited limit overrides everything, including a reached result from a parent
        ' package.
        If checkUnlimited Then
            isLimitReached = False
        ElseIf Not isLimitReached Then
            Select Case Operation
                Case LimitActionType.Add
                    'ie. add 1 more
                    isLimitReached = (limitUsage >= limitValue)
                Case LimitActionType.Override
                    'ie. set a value of feature to go beyond limit - reu: storage
                    If checkAggregated.Usage = 0 AndAlso limitUsage >= limitValue Then
                        isLimitReached = True
                    Else
                        isLimitReached = False
                    End If
            End Select
        End If

        Return isLimitReached
    End Function

    ''' <summary>
    ''' Returns whether a limit is offered at all, meaning its value is nonzero. Usage does not
    ''' matter here. Any parent package is checked first, and a False there is final. A shared
    ''' package is available when at least one shared package has a nonzero value for the limit. A
    ''' non-shared package needs its own value to be nonzero. A missing limit means not available.
    ''' </summary>
    Friend Function CheckLimitIsAvailable(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer) As Boolean
        Dim isAvailable As Boolean = True
        Dim checkAggregated As PackageLimit = Nothing
        Dim packages As PackageCollection = Nothing
        Dim sharedPackage As Package

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimitIsAvailable", _
         String.Format("Attempting to check if the the Limit {0} for Package Id {1} is available.", _
          LimitName, _packageId))

        'check the parent package limit first,
        'then for a shared package get the shared packages for the parent account and check if the limit is available
        If Me.ParentPlan.ParentPackage IsNot Nothing Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimitIsAvailable", _
             String.Format("Checking the Limit {0} for the Parent Package Id {1}.", _
              LimitName, Me.ParentPlan.ParentPackage.PackageId))

            isAvailable = Me.ParentPlan.ParentPackage.CheckLimitIsAvailable(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode)
        End If

        If isAvailable Then
            If Me.IsShared Then
                packages = Me.ParentAccount.Packages.GetShared(_accountId, Me.ParentPlan.TemplateId)

                ' With no shared packages, the loop is skipped and isAvailable keeps the True it
                ' had after the parent check.
                If packages.Count Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimitIsAvailable", _
                     String.Format("Checking the Limit {0} for the the Shared Packages for Package Id {1} to determine if the Limit is available.", _
                      LimitName, _packageId))

                    For Each sharedPackage In packages
                        checkAggregated = sharedPackage.GetLimit(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode)

                        If checkAggregated Is Nothing Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimitIsAvailable",
                             String.Format("Unable to retrieve Package Limit for Package Id {0}. Assumming that the Limit is not available.",
                              sharedPackage.PackageId))

                            isAvailable = False
                            Exit For
                        Else
                            'is this limit available?
                            If checkAggregated.Type = DataTypeEnum.Tickbox Then
                                'if limit value is 0 then it is not available
                                isAvailable = Not (checkAggregated.Value = 0)
                            Else
                                'limits
                                isAvailable = Not (checkAggregated.Value = 0)
                            End If

                            ' The first shared package with a nonzero value makes the limit
                            ' available. A package whose value is 0 sets isAvailable to False, and
                            ' the next package may set it back to True.
                            If isAvailable Then Exit For
                        End If
                    Next
                End If
            Else
                checkAggregated = Me.GetLimit(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode)

                If checkAggregated Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLimitIsAvailable",
                     String.Format("Unable to retrieve Package Limits for Package Id {0}. Assumming that the Limit is not available.",
                      _packageId))

                    ' The tickbox and numeric branches below apply the same test, so any nonzero
                    ' value, including negative values, counts as available.
                    isAvailable = False
                Else
                    'is this limit available?
                    If checkAggregated.Type = DataTypeEnum.Tickbox Then
                        'if limit value is 0 then it is not available
                        isAvailable = Not (checkAggregated.Value = 0)
                    Else
                        'limits
                        isAvailable = Not (checkAggregated.Value = 0)
                    End If
                End If
            End If
        End If

        Return isAvailable
    End Function

    ''' <summary>
    ''' Purchases a specific Extra Feature for a Package.
    ''' </summary>
    ''' <param name="ExtraFeatureRef">The Extra Feature to purchase.</param>
    ''' <param name="Quantity">The Extra Feature quantity.</param>
    ''' <param name="PackageExtraFeatureRef">The new Package Extra Feature.</param>
    ''' <returns>A Result object containing the outcome of the operation.</returns>
    Public Function PurchaseExtraFeature(ByRef ExtraFeatureRef As ExtraFeature, ByVal Quantity As Integer, ByRef PackageExtraFeatureRef As PackageExtraFeature) As Result
        Dim returnResult As New Result
        Dim internalResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "PurchaseExtraFeature", _
         String.Format("Attempting to purchase an Extra Feature for Package Id {0}.", _
          _packageId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "PurchaseExtraFeature", _
               "The current Login is for Demonstration only. A Extra Feature cannot be purchased.")

            returnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePackage") Then
            Try
                internalResult = PackageExtraFeatureEngine.GetInstance.Create(Me, Quantity, ExtraFeatureRef, PackageExtraFeatureRef)

                If internalResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "PurchaseExtraFeature", _
                     String.Format("Successfully purchased Extra Feature Id {0} for Package {1}", _
                      ExtraFeatureRef.ExtraFeatureId, _packageId))

                    returnResult.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                    returnResult.SetInteger(PackageExtraFeatureRef.PackageExtraFeatureId)

                    'do not create the package extra feature collection if it is not yet in the memory
                    If _extraFeatures IsNot Nothing Then _extraFeatures.Add(PackageExtraFeatureRef)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "PurchaseExtraFeature", _
                     String.Format("Failed to purchase Extra Feature Id {0} for Package {1}", _
                      ExtraFeatureRef.ExtraFeatureId, _packageId))

                    returnResult.SetResponse(ResponseStatus.Failure, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                    returnResult.AppendChild(internalResult)
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "PurchaseExtraFeature", _
                 String.Format("The exception {0} occurred while attempting to purchase an Extra Feature against a Package.", _
                  ex.Message))

                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to purchase an Extra Feature against a Package: {0}.", _
                 ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "PurchaseExtraFeature", _
             String.Format("The Account Id: {0} has insufficient permissions to purchase an Extra Feature for a Package.", _
              SystemSetting.CurrentLogin.AccountId))

            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Changes the shared flag in memory only when the value actually changes, then always calls
    ''' Save. An unchanged flag on a stored package therefore returns Save's no-change success, code
    ''' 9. The UpdatePackage permission is checked here and again inside Save.
    ''' </summary>
    Public Function SetShared(ByVal IsShared As Boolean) As Result
        Dim returnResult As Result = Nothing
        Dim internalResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
         String.Format("Attempting to set the shared Status to {0} for Package Id {1}.", _
          IsShared, _packageId))

        If PermissionEngine.GetInstance.CheckPermission("UpdatePackage") Then
            If Me.IsShared <> IsShared Then
                _shared = IsShared
                Me.IsDirty = True
            End If

            returnResult = Me.Save()
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
             String.Format("The Account Id: {0} has insufficient permissions to set a Package's Shared Status.", _
              SystemSetting.CurrentLogin.AccountId))

            returnResult = New Result
            returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Saves through the base class first, then writes this package only if it is dirty or new. The
    ''' base Save failing, or the UpdatePackage permission being absent, prevents the write.
    ''' LastModifiedDateUTC is stamped before writing. After a successful write the package id is
    ''' replaced with the one returned by PackageEngine.Save.
    ''' </summary>
    Public Overrides Function Save() As Result
        Dim internalResult As Result = Nothing
        Dim returnResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
         String.Format("Attempting to save the Package Id {0}.", _
          _packageId))

        returnResult = MyBase.Save()

        If returnResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("UpdatePackage") Then
                ' A stored, unchanged package returns success code 9 without calling the engine. A
                ' new package is written even when it is not dirty.
                If Not MyBase.IsDirty AndAlso Not Me.IsNew Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                     String.Format("No data has changed for Package Id {0}. A save is not required.", _
                      _packageId))

                    returnResult.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                Else
                    Try
                        Me.LastModifiedDateUTC = Date.UtcNow

                        internalResult = PackageEngine.Save(Me)

                        If internalResult.Status = ResponseStatus.Success Then
                            ' For a new package this turns the -1 id into the stored id, and after
                            ' that IsNew-based checks no longer see it as new. Collections or
                            ' billing objects created earlier still hold the id they were built
                            ' with.
                            _packageId = internalResult.GetInteger

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                             String.Format("Successfully saved Package Id {0}.", _
                              _packageId))

                            returnResult.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                             String.Format("Failed to save Package Id {0}.", _
                              _packageId))

                            returnResult.SetResponse(ResponseStatus.Failure, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                            returnResult.AppendChild(internalResult)
                        End If

                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                         String.Format("The exception {0} occurred while attempting to save the Package.", _
                          ex.Message))

                        returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Package: {0}.", _
                         ex.StackTrace)
                    End Try
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                 String.Format("The Account Id: {0} has insufficient permissions to save a Package.", _
                  SystemSetting.CurrentLogin.AccountId))

                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Deletes the package in a fixed order after the base Delete and the DeletePackage permission
    ''' check. It refuses while domains or plan templates exist, with codes 12 and 13 carrying the
    ''' counts. Otherwise it removes extra features, the package's own limits, and billing recurring
    ''' transactions, then the package row. Any failure stops the later steps, and earlier deletions
    ''' are not undone. The package is marked IsDeleted only on full success.
    ''' </summary>
    Public Overrides Function Delete() As Result
        Dim returnResult As New Result
        Dim internalResult As Result = Nothing
        Dim check As Boolean = True
        Dim ownLimits As PackageLimitCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
         String.Format("Attempting to delete the Package Id {0}.", _
          _packageId))

        returnResult = MyBase.Delete()

        If returnResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("DeletePackage") Then
                ' Count is used as a condition, so any nonzero number of domains blocks the
                ' delete. The count is included as the domaincount parameter.
                If Me.Domains.Count Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                     String.Format("Unable to delete the Package Id {0} as there are {1} Domains using it.", _
                      _packageId, Me.Domains.Count))

                    returnResult.SetResponse(ResponseStatus.Failure, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError", String.Format("domaincount={0}", Me.Domains.Count))
                Else
                    If check Then
                        If Me.PlanTemplates.Count Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                             String.Format("Unable to delete the Package Id {0} as there are {1} Plan Templates using it.", _
                              _packageId, Me.PlanTemplates.Count))

                            returnResult.SetResponse(ResponseStatus.Failure, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError", String.Format("plantemplatecount={0}", Me.PlanTemplates.Count))
                        Else
                            'delete all package extra features
                            While Me.ExtraFeatures.Count
                                internalResult = Me.ExtraFeatures(0).Delete

                                If internalResult.Status = ResponseStatus.Failure Then
                                    check = False
                                    Exit While
                                End If
                            End While

                            'delete all package limits - but not the inherited ones!
                            If check Then
                                ' Only limits that belong to this package id are deleted. Limits
                                ' inherited from elsewhere stay in place.
                                ownLimits = Me.GetLimits().ExcludeInherited(_packageId)

                                While ownLimits.Count
                                    internalResult = ownLimits.Item(0).Delete

                                    If internalResult.Status = ResponseStatus.Success Then
                                        ' Each deleted limit is removed from the local list, so
                                        ' the While ends once every own limit has gone.
                                        ownLimits.Remove(ownLimits.Item(0))
                                    Else
                                        returnResult.AppendChild(internalResult)
                                        check = False
                                        Exit While
                                    End If
                                End While
                            End If

                            If check Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Deleting any recurring transactions associated with Package {0}", _packageId))

                                ' Recurring transactions are read afresh through the Billing
                                ' object on every pass and deleted from index 0.
                                While Me.Billing.RecurringTransactions.Count
                                    internalResult = Me.Billing.RecurringTransactions.Item(0).Delete()

                                    If internalResult.Status = ResponseStatus.Failure Then
                                        returnResult.AppendChild(internalResult)
                                        check = False
                                        Exit While
                                    End If
                                End While
                            End If

                            'delete the package
                            If check Then
                                ' The package row is deleted last, after everything that refers to
                                ' it.
                                internalResult = PackageEngine.Delete(Me)

                                If internalResult.Status = ResponseStatus.Failure Then check = False
                            End If

                            If check Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                                 String.Format("Successfully deleted Package Id {0}.", _
                                  _packageId))

                                returnResult.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")

                                Me.IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                                 String.Format("Failed to delete Package Id {0}.", _
                                  _packageId))

                                returnResult.SetResponse(ResponseStatus.Failure, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                                returnResult.AppendChild(internalResult)

                                check = False
                            End If
                        End If
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                 String.Format("The Account Id: {0} has insufficient permissions to delete a Package.", _
                  SystemSetting.CurrentLogin.AccountId))

                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Gets a list of Plans available for the Account Package.
    ''' </summary>
    ''' <returns>A collection of Plans available to the Account.</returns>
    Public Function GetAvailableUpgradePlans() As PlanCollection
        Dim filterCriteriaGroup As HelmCollectionFilterCriteria
        Dim filter As New HelmCollectionFilter
        Dim plans As New PlanCollection()

        filterCriteriaGroup = Nothing

        ' Every criterion below is added only when a parent account exists, because the candidate
        ' plans come from that parent's plan list.
        If Me.ParentAccount.HasParent Then
            'is available
            filter.Criteria.Add(New HelmCollectionFilterCriteria("IsAvailable", FilterOperators.EqualTo, Boolean.TrueString))

            'should have limits already initialised. Does not seem to work with plans that do not have any limits
            filter.Criteria.Add(New HelmCollectionFilterCriteria("Limits.Initialised.Count", FilterOperators.GreaterThan, "0"))

            'extra security - check if the parent account is available or not
            filter.Criteria.Add(New HelmCollectionFilterCriteria("ParentAccount.Status", FilterOperators.EqualTo, AccountStatusEnum.Active))

            'time based
            filter.Criteria.Add(New HelmCollectionFilterCriteria("StartDateUTC.Ticks", FilterOperators.LessThanOrEqualTo, Date.UtcNow.Ticks.ToString))
            filter.Criteria.Add(New HelmCollectionFilterCriteria("EndDateTicks", FilterOperators.GreaterThanOrEqualTo, Date.UtcNow.Ticks.ToString))

            'roles
            filterCriteriaGroup = New HelmCollectionFilterCriteria("IsAvailableToAllRoles", FilterOperators.EqualTo, Boolean.TrueString)
            filterCriteriaGroup.AddCriteria(New HelmCollectionFilterCriteria(String.Format("Roles.Contains({0}|String)", Me.ParentAccount.Role.AccountRoleId), FilterOperators.EqualTo, Boolean.TrueString), FilterAssociationEnum.Or)

            filter.Criteria.Add(filterCriteriaGroup)

            'identify the 0 price plan for non billing entities
            If Me.ParentAccount.Parent.Billing.IsBillingEnabled = True Then
                filter.Criteria.Add(New HelmCollectionFilterCriteria("Billing.PlanCosts.Count", FilterOperators.GreaterThan, "0"))
            End If

            'same template
            filter.Criteria.Add(New HelmCollectionFilterCriteria("ParentTemplate.PlanTemplateID", FilterOperators.EqualTo, Me.ParentPlan.ParentTemplate.PlanTemplateId.ToString))
            'not myself
            filter.Criteria.Add(New HelmCollectionFilterCriteria("PlanID", FilterOperators.NotEqualTo, Me.ParentPlan.PlanId.ToString))
            Me.ParentAccount.Parent.Plans.Filter(filter, plans)
        End If

        Return plans
    End Function

    ''' <summary>
    ''' Change the plan the package is being hosted under.
    ''' </summary>
    ''' <param name="DestinationPlan">The plan the package is being moved into.</param>
    Public Function ChangePlan(ByRef DestinationPlan As Plan) As Result
        Return Me.ChangePlan(DestinationPlan, Nothing)
    End Function

    ''' <summary>
    ''' Change the plan the package is being hosted under.
    ''' </summary>
    ''' <param name="DestinationPlan">The plan the package is being moved into.</param>
    ''' <param name="DestinationPlanCost">The plan cost of the destination plan.</param>
    Public Function ChangePlan(ByRef DestinationPlan As Plan, ByRef DestinationPlanCost As PlanCost) As Result
        Dim returnResult As New Result
        Dim con As New SqlClient.SqlConnection
        Dim internalResult As Result = Nothing
        Dim success As Boolean = True
        Dim loopCount As Integer = 0
        Dim extraFeatureRecurringTransactions As New ExtraFeatureRecurringTransactionCollection
        Dim planRecurringTransactions As New PlanRecurringTransactionCollection

        'get recurring transactions for the package.
        returnResult = PlanRecurringTransactionEngine.GetInstance().GetRecurringTransactions(Me.AccountId, planRecurringTransactions)

        'get recurring transactions for the extra features.
        returnResult = ExtraFeatureRecurringTransactionEngine.GetRecurringTransactions(Me.AccountId, extraFeatureRecurringTransactions)

        'step 1 - extra features
        'no need to pass the original plan cost id since removing of extra features is already included here.
        con.ConnectionString = HelmData.GetInstance.GetConnStr
        con.Open()
        con.Dispose()

        loopCount = 0
        ' The index advances only past features that are kept. A deleted billing feature is
        ' followed by re-reading the same index from ExtraFeatures.
        Do While loopCount < Me.ExtraFeatures.Count
            Dim currentFeature As PackageExtraFeature = Me.ExtraFeatures.Item(loopCount)
            'billing extra features are removed together with their recurring transactions
            If currentFeature.PlanTemplateId = CInt(ExtraFeatureTypeEnum.Billing) Then
                'remove extra feature R/Ts from memory list
                Dim rt As ExtraFeatureRecurringTransaction = Nothing

                For Each rt In extraFeatureRecurringTransactions
                    If rt.PackageExtraFeatureId = currentFeature.PackageExtraFeatureId Then
                        rt.Delete()
                        Exit For
                    End If
                Next

                returnResult = currentFeature.Delete()

            Else
                loopCount += 1
            End If
            If returnResult.Status = ResponseStatus.Failure Then
                success = False
                Exit Do
            End If
        Loop

        'step 2 - plan recurring transactions associated with Package R/Ts. update focus only.
        If success AndAlso DestinationPlanCost IsNot Nothing Then
            Dim planTransaction As PlanRecurringTransaction = Nothing

            For Each planTransaction In planRecurringTransactions
                If planTransaction.PackageId = Me.PackageId Then
                    planTransaction.Recurrence = DestinationPlanCost.Recurrence
                    ' The destination cost's recurrence type is cast to the core
                    ' recurring-interval enum, so the two enums must keep matching numeric values.
                    planTransaction.RecurrenceType = CType(DestinationPlanCost.RecurrenceType, Core.Enumerators.RecurringTransactionIntervalEnum)
                    planTransaction.RecurringFee = DestinationPlanCost.RecurringFee

                    planTransaction.PromotionCode = "!$%NULL%$!"
                    planTransaction.PromotionDurationType = PromotionDurationTypeEnum.None
                    planTransaction.PromotionDuration = 0
                    planTransaction.PromotionInterval = Core.Enumerators.CostIntervalTypeEnum.None
                    planTransaction.PromotionMoneyWorth = 0
                    planTransaction.PromotionPercentageWorth = 0

                    planTransaction.PlanCostId = DestinationPlanCost.PlanCostId
                    planTransaction.Save()

                    Exit For
                End If
            Next
        End If

        'step 3 - update the limits in memory first, so the limits get saved to db. For this, first THE PACKAGE's
        'limit values are updated with the destination plan's limits to get passed onto the SP where it only updates the
        'focus limits
        If success Then
            Dim currentLimit As PackageLimit = Nothing
            Dim destinationLimit As PlanLimit = Nothing

            ' Iterates the filtered Limits view, so uninstalled and excluded statistic limits are
            ' not touched. Each one is marked dirty so the save inside ApplyExtraFeatures writes
            ' it.
            For Each currentLimit In Me.Limits
                currentLimit.IsDirty = True
                'match, sync and save them
                For Each destinationLimit In DestinationPlan.Limits
                    ' Matching uses name (ignoring case), provider GUID and provider type code. A
                    ' package limit with no counterpart in the destination keeps its old value but
                    ' is still re-extended and saved.
                    If String.Compare(currentLimit.Name, destinationLimit.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 AndAlso currentLimit.ProviderGuid.CompareTo(destinationLimit.ProviderGuid) = 0 AndAlso currentLimit.ProviderType.Code = destinationLimit.ProviderType.Code Then
                        'ok match found, sync them
                        currentLimit.SetValue(destinationLimit.Value)

                        Exit For

                    End If
                Next

                'update extended values
                currentLimit.SetExtendedValue(ExtendedValueType.NotSet)

                ' This call also saves the limit, so the new value is written to storage here,
                ' before the package row is updated in step 4.
                returnResult = Me.ApplyExtraFeatures(currentLimit)

                If returnResult.Status = ResponseStatus.Failure Then
                    success = False
                    Exit For
                End If
            Next
        End If

        'step 4 - finally update the package
        If success Then
            Me.IsDirty = True

            ' The package is pointed at the new plan, and the cached Plan is cleared so ParentPlan
            ' loads the destination plan on its next read.
            _planId = DestinationPlan.PlanId

            ' invalidate the current Plan object instance in cache
            _plan = Nothing

            ' The engine is called directly rather than Me.Save, so Save's permission check, its
            ' no-change shortcut and the LastModifiedDateUTC stamp are not applied here.
            returnResult = PackageEngine.Save(Me)
        End If

        ' returnResult holds whichever step ran last. The PackageSuccess 9 response is set only
        ' when that step succeeded, and otherwise the failing step's Result is returned.
        If returnResult.Status = ResponseStatus.Success Then
            returnResult.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
        End If

        Return returnResult
    End Function

#End Region

End Class
