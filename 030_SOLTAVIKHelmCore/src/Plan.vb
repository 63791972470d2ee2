' Represents one plan owned by an account and ties it to its template, packages, limits, extra
' features, account roles and billing. Each related collection or object is fetched through an
' engine call on first read and kept in a private field; later reads of a cached collection call
' Clean on it instead of fetching it again. Setters change a field only when the value differs and
' the UpdatePlan permission check passes, and they set IsDirty so that Save writes the plan
' through PlanEngine. The workflow methods (role grants, package and extra feature creation,
' copying, usage refresh, service removal and deletion) return a Result, log their progress, and
' collect failed child Results, mostly stopping at the first failure.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Inherits the IsNew, IsDirty and IsDeleted flags and the base Save and Delete, which the
''' overrides below call before any plan-specific work.
''' </summary>
Public NotInheritable Class Plan
    Inherits HelmDataObject

#Region "Properties, Methods and Events"
    ''' <summary>
    ''' Passed as the class label to every Log call in this class.
    ''' </summary>
    Private Const ClassName As String = "Plan"
    ''' <summary>
    ''' Holds -1 for a plan that has not yet been stored; the constructor derives IsNew from that
    ''' value, and Save replaces it with the id returned by PlanEngine.Save.
    ''' </summary>
    Private _planId As Integer
    Private _accountId As Integer
    Private _planTemplateId As Integer
    Private _name As String
    Private _isAvailable As Boolean
    Private _limitPerAccount As Integer
    ''' <summary>
    ''' Start date held as raw UTC tick counts, not as a Date; the Date-typed properties build their
    ''' values from these ticks on each read.
    ''' </summary>
    Private _startDateUTC As Long
    ''' <summary>
    ''' End date in UTC ticks, or Structures.VoidValue.VoidInteger64 when the plan has no end date;
    ''' EndDateUTC and EndDateLocal return Nothing for that sentinel, and Availability and Save skip
    ''' their end-date checks for it.
    ''' </summary>
    Private _endDateUTC As Long
    Private _isShared As Boolean
    Private _isAvailableToAllRoles As Boolean
    ''' <summary>
    ''' This field and the ones after it start as Nothing and are filled on first read by their
    ''' matching property (ParentTemplate, ParentPackage, Packages, GetLimits, ExtraFeatures,
    ''' ParentAccount, Roles, Billing); no code in this class clears them again.
    ''' </summary>
    Private _planTemplate As PlanTemplate = Nothing
    Private _parentPackage As Package = Nothing
    Private _packages As PackageCollection = Nothing
    Private _limits As PlanLimitCollection = Nothing
    Private _extraFeatures As ExtraFeatureCollection = Nothing
    Private _account As Account = Nothing
    Private _accountRoles As AccountRoleCollection = Nothing
    Private _planBilling As Billing.PlanBilling = Nothing

    ''' <summary>
    ''' StartDate and EndDate arrive as tick counts and are stored unchanged; the creation and
    ''' modification dates are passed to the base class.
    ''' </summary>
    Public Sub New(ByVal PlanId As Integer, ByVal AccountId As Integer, ByVal PlanTemplateId As Integer, ByVal Name As String, ByVal Available As Boolean, ByVal LimitPerAccount As Integer, ByVal StartDate As Long, ByVal EndDate As Long, ByVal IsShared As Boolean, ByVal IsAvailableToAllRoles As Boolean, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _planId = PlanId
        _accountId = AccountId
        _planTemplateId = PlanTemplateId
        _name = Name
        _isAvailable = Available
        _limitPerAccount = LimitPerAccount
        _startDateUTC = StartDate
        _endDateUTC = EndDate
        _isShared = IsShared
        _isAvailableToAllRoles = IsAvailableToAllRoles

        ' -1 is the id of a plan that has not yet been stored, so IsNew is True only for that id
        ' and Save then takes the path that writes it.
        IsNew = (_planId = -1)
    End Sub

    Public ReadOnly Property PlanId() As Integer
        Get
            Return _planId
        End Get
    End Property

    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    Public ReadOnly Property TemplateId() As Integer
        Get
            Return _planTemplateId
        End Get
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get

        Set(ByVal value As String)
            ' AndAlso short-circuits, so the permission engine is asked only when the name
            ' actually differs; without the permission the assignment is silently ignored and no
            ' error is raised. String.Compare here is case-sensitive, so a change of case alone
            ' also counts as a change.
            If ((String.Compare(value, _name) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdatePlan"))) Then
                _name = value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property IsAvailable() As Boolean
        Get
            Return _isAvailable
        End Get

        Set(ByVal value As Boolean)
            ' Same pattern as Name: an unchanged value or a failed UpdatePlan check leaves the
            ' field and IsDirty untouched.
            If ((value <> _isAvailable) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdatePlan"))) Then
                _isAvailable = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a comma-separated list of translated messages, one for each reason the plan is not
    ''' currently offered, and falls back to one translated message when none applies. Reading it
    ''' can trigger the lazy loads of ParentAccount, Billing, GetLimits and Roles.
    ''' </summary>
    Public ReadOnly Property Availability() As String
        Get
            ' Local Variables
            Dim liSB As New System.Text.StringBuilder

            If Not Me.IsAvailable Then
                liSB.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 35))
            End If

            ' The missing-price reason is checked only when the parent account has billing
            ' enabled; with billing off, an empty PlanCosts.Available list is not reported.
            If Me.ParentAccount.Billing.IsBillingEnabled Then
                If Me.Billing.PlanCosts.Available.Count = 0 Then
                    ' A non-zero length means an earlier reason has already been written, so this
                    ' one is prefixed with ", ". For example, an unavailable plan with no
                    ' available costs yields "first, second" rather than two messages run
                    ' together.
                    If CBool(liSB.Length) Then
                        liSB.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 36))
                    Else
                        liSB.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 36))
                    End If
                End If
            End If

            ' Counts only the Initialised subset of the unfiltered GetLimits collection, not the
            ' filtered Limits property.
            If Me.GetLimits.Initialised.Count = 0 Then
                If CBool(liSB.Length) Then
                    liSB.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 37))
                Else
                    liSB.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 37))
                End If
            End If

            ' Compares raw UTC tick counts, so a start date later than the current UTC time adds
            ' the not-yet-started reason, with the local start date passed into the translation as
            ' the startdate parameter.
            If Date.UtcNow.Ticks < _startDateUTC Then
                If CBool(liSB.Length) Then
                    liSB.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 39, String.Format("startdate={0}", Me.StartDateLocal)))
                Else
                    liSB.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 39, String.Format("startdate={0}", Me.StartDateLocal)))
                End If
            End If

            ' An end date held as the VoidInteger64 sentinel never counts as expired; otherwise a
            ' current UTC tick count greater than the stored one adds the expired reason with the
            ' local end date.
            If _endDateUTC <> Structures.VoidValue.VoidInteger64 AndAlso Date.UtcNow.Ticks > _endDateUTC Then
                If CBool(liSB.Length) Then
                    liSB.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 40, String.Format("expirydate={0}", Me.EndDateLocal)))
                Else
                    liSB.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 40, String.Format("expirydate={0}", Me.EndDateLocal)))
                End If
            End If

            ' Reported only when the plan is restricted to chosen roles and the Roles collection
            ' (loaded here if needed) is empty.
            If Not _isAvailableToAllRoles AndAlso Me.Roles.Count = 0 Then
                If CBool(liSB.Length) Then
                    liSB.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 41))
                Else
                    liSB.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 41))
                End If
            End If

            ' Reached when none of the checks above appended anything.
            If liSB.ToString.Length = 0 Then liSB.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 38))

            Return liSB.ToString
        End Get
    End Property

    Public Property LimitPerAccount() As Integer
        Get
            Return _limitPerAccount
        End Get

        Set(ByVal value As Integer)
            If ((value <> _limitPerAccount) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdatePlan"))) Then
                _limitPerAccount = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter rebuilds a UTC-kind Date from the stored ticks; the setter stores value.Ticks
    ''' unchanged, without consulting the value's Kind.
    ''' </summary>
    Public Property StartDateUTC() As Date
        Get
            Return New Date(_startDateUTC, DateTimeKind.Utc)

        End Get

        Set(ByVal value As Date)
            If ((value.Ticks <> _startDateUTC) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdatePlan"))) Then
                _startDateUTC = value.Ticks
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the raw stored ticks, including the VoidInteger64 sentinel when there is no end
    ''' date, unlike EndDateUTC, which maps that sentinel to Nothing.
    ''' </summary>
    Public ReadOnly Property EndDateTicks() As Long
        Get
            Return _endDateUTC
        End Get
    End Property

    ''' <summary>
    ''' Exposes the end date as Nothing when the sentinel is stored; otherwise it returns a UTC-kind
    ''' Date built from the stored ticks.
    ''' </summary>
    Public Property EndDateUTC() As Nullable(Of Date)
        Get
            ' Defaults
            Dim lnReturnValue As New Nullable(Of Date)

            If _endDateUTC <> Structures.VoidValue.VoidInteger64 Then lnReturnValue = New Date(_endDateUTC, DateTimeKind.Utc)

            Return lnReturnValue
        End Get

        Set(ByVal value As Nullable(Of Date))
            ' The permission check comes first here, so it runs on every assignment. Two cases
            ' change state: a value whose ticks differ is stored, and Nothing replaces an existing
            ' end date with the sentinel. For example, assigning Nothing when the sentinel is
            ' already held does nothing, and IsDirty stays unchanged.
            If PermissionEngine.GetInstance().CheckPermission("UpdatePlan") Then
                If value.HasValue AndAlso (value.Value.Ticks <> _endDateUTC) Then
                    _endDateUTC = value.Value.Ticks
                    IsDirty = True
                ElseIf Not value.HasValue AndAlso (_endDateUTC <> Structures.VoidValue.VoidInteger64) Then
                    _endDateUTC = Structures.VoidValue.VoidInteger64
                    IsDirty = True
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property IsShared() As Boolean
        Get
            Return _isShared
        End Get
    End Property

    ''' <summary>
    ''' Switching between "all roles" and "chosen roles" has different side effects in each
    ''' direction; see the setter branches below.
    ''' </summary>
    Public Property IsAvailableToAllRoles() As Boolean
        Get
            Return _isAvailableToAllRoles
        End Get

        Set(ByVal value As Boolean)
            ' If changing to all Roles, all existing Role assignments must be removed.
            Dim lnResult As Result = Nothing

            If (value <> _isAvailableToAllRoles) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdatePlan")) Then
                If value Then
                    ' Removal is requested through PlanEngine with the VoidInteger value in place
                    ' of a role id. The flag flips, IsDirty is set and the cached Roles collection
                    ' is emptied only when that call reports Success; otherwise the property keeps
                    ' its old value without raising an error.
                    lnResult = PlanEngine.RemoveAccountRole(_planId, Structures.VoidValue.VoidInteger)
                    If lnResult.Status = ResponseStatus.Success Then
                        _isAvailableToAllRoles = value
                        IsDirty = True
                        Roles.Clear()
                    End If
                Else
                    ' Turning the flag off touches no role records, so the plan is then visible
                    ' only to roles later granted through AllowAccountRole; Availability and
                    ' DenyAccountRole depend on this flag.
                    _isAvailableToAllRoles = value
                    IsDirty = True
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Converts the stored UTC ticks to the local time zone of the running machine, so the result
    ''' depends on where the code runs.
    ''' </summary>
    Public ReadOnly Property StartDateLocal() As Date
        Get
            ' Return the Start Date.
            Dim lnUTCDate As New Date(_startDateUTC, DateTimeKind.Utc)

            Return lnUTCDate.ToLocalTime
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the sentinel is stored; otherwise the UTC end date converted to local time.
    ''' </summary>
    Public ReadOnly Property EndDateLocal() As Nullable(Of Date)
        Get
            ' Defaults.
            Dim lnReturnValue As New Nullable(Of Date)
            ' Local variables
            Dim lnUTCDate As Date

            If _endDateUTC <> Structures.VoidValue.VoidInteger64 Then
                lnUTCDate = New Date(_endDateUTC, DateTimeKind.Utc)
                lnReturnValue = lnUTCDate.ToLocalTime
            End If

            Return lnReturnValue
        End Get
    End Property

    ''' <summary>
    ''' The first read fetches the packages built on this plan by plan id; Delete, DeleteService,
    ''' RefreshUsage and SetShared all iterate this collection.
    ''' </summary>
    Public ReadOnly Property Packages() As PackageCollection
        Get
            If _packages Is Nothing Then
                _packages = New PackageCollection
                PackageEngine.GetPackages(_planId, _packages)
            Else
                _packages.Clean()
            End If

            Return _packages
        End Get
    End Property

    ''' <summary>
    ''' Resolves the package through ParentTemplate.PackageId, so the template is loaded first. If
    ''' the lookup leaves the field as Nothing, the next read tries again; Delete uses a Nothing
    ''' result here to choose its branch.
    ''' </summary>
    Public ReadOnly Property ParentPackage() As Package
        Get
            If _parentPackage Is Nothing Then
                PackageEngine.GetPackage(ParentTemplate.PackageId, _parentPackage)
            End If

            Return _parentPackage
        End Get
    End Property

    ''' <summary>
    ''' Loaded once by _planTemplateId; many members (Limits, Limit, GetLimits, DeleteService,
    ''' RefreshUsage) depend on its Resources and PlanTemplateId.
    ''' </summary>
    Public ReadOnly Property ParentTemplate() As PlanTemplate
        Get
            If _planTemplate Is Nothing Then
                PlanTemplateEngine.GetPlanTemplate(_planTemplateId, _planTemplate)
            End If

            Return _planTemplate
        End Get
    End Property

    ''' <summary>
    ''' Returns a new filtered collection on each read, built from the cached GetLimits: only
    ''' installed limits are kept, and a MaxBandwidth or MaxDiskspace limit is dropped when its
    ''' matching template resource does not collect that measure. The MaxTotalBandwidth and
    ''' MaxTotalDiskspace entries are then removed unless at least one matching resource collects
    ''' that measure.
    ''' </summary>
    Public ReadOnly Property Limits() As PlanLimitCollection
        Get
            ' Defaults
            Dim lnAdd As Boolean = True
            Dim lnLimits As New PlanLimitCollection
            Dim lnBandwidthFound As Boolean = False
            Dim lnDiskspaceFound As Boolean = False
            Dim lnLimit As PlanLimit = Nothing

            For Each lnLimit In Me.GetLimits
                ' Limits that are not installed are skipped entirely and never affect the found
                ' flags.
                If lnLimit.IsInstalled Then
                    ' Only add a Bandwidth / Diskspace Limit if it is collected within the Plan Template Resources.
                    lnAdd = True

                    ' Names are compared case-insensitively with the invariant culture, so
                    ' "maxbandwidth" also matches.
                    If (String.Compare(lnLimit.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0) OrElse (String.Compare(lnLimit.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                        For Each lnPlanTemplateResource As PlanTemplateResource In Me.ParentTemplate.Resources
                            ' A resource matches only when its provider guid, provider type code
                            ' and online service type code all equal the limit's.
                            If ((lnPlanTemplateResource.ProviderGuid.CompareTo(lnLimit.ProviderGuid) = 0) AndAlso (lnPlanTemplateResource.Type.Code = lnLimit.ProviderType.Code)) AndAlso (lnPlanTemplateResource.OnlineServiceType.Code = lnLimit.OnlineServiceType.Code) Then
                                If String.Compare(lnLimit.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    If lnPlanTemplateResource.IsBandwidthCollected AndAlso (Not lnBandwidthFound) Then lnBandwidthFound = True
                                    If Not lnPlanTemplateResource.IsBandwidthCollected Then lnAdd = False
                                ElseIf String.Compare(lnLimit.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    If lnPlanTemplateResource.IsDiskspaceCollected AndAlso (Not lnDiskspaceFound) Then lnDiskspaceFound = True
                                    If Not lnPlanTemplateResource.IsDiskspaceCollected Then lnAdd = False
                                End If

                                ' The first matching resource decides; later resources with the
                                ' same guid and codes are not examined for this limit.
                                Exit For
                            End If
                        Next
                    End If

                    ' lnAdd starts True for each limit, so a bandwidth or diskspace limit with no
                    ' matching resource at all is still kept. Example: MaxBandwidth for provider
                    ' A, type 3, service 1, where resource A/3/1 has IsBandwidthCollected False;
                    ' lnAdd becomes False, the limit is dropped, lnBandwidthFound stays False and
                    ' MaxTotalBandwidth is removed below.
                    If lnAdd Then lnLimits.Add(lnLimit)
                End If
            Next

            ' Remove Total Bandwidth / Diskspace if not found in the Resources.
            If Not lnBandwidthFound Then
                ' The total entries are looked up by a composite key of name, plan id, the
                ' all-zero guid text and type code 0; a missing entry returns Nothing and nothing
                ' is removed.
                lnLimit = lnLimits(String.Concat("MaxTotalBandwidth", "|", _planId, "|", "00000000-0000-0000-0000-000000000000", "|", 0))
                If Not lnLimit Is Nothing Then lnLimits.Remove(lnLimit)
            End If
            If Not lnDiskspaceFound Then
                lnLimit = lnLimits(String.Concat("MaxTotalDiskspace", "|", _planId, "|", "00000000-0000-0000-0000-000000000000", "|", 0))
                If Not lnLimit Is Nothing Then lnLimits.Remove(lnLimit)
            End If

            Return lnLimits
        End Get
    End Property

    ''' <summary>
    ''' Looks up a limit in the filtered Limits collection by its full identity, scoped to this plan
    ''' and its template id, so limits that Limits drops cannot be found here even if GetLimit would
    ''' find them.
    ''' </summary>
    Default Public ReadOnly Property Limit(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer) As PlanLimit
        Get
            Return Me.Limits.Entry(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, _planId, Me.ParentTemplate.PlanTemplateId)
        End Get
    End Property

    ''' <summary>
    ''' Finds a limit when only the name and provider guid are known by resolving the provider type
    ''' first: a template resource with that guid, then a service extension with that guid, then
    ''' ProviderTypeEngine, and finally ProviderType.None. The resolved type's Code and
    ''' OnlineServiceTypeCode complete the key for Limits.Entry.
    ''' </summary>
    Default Public ReadOnly Property Limit(ByVal LimitName As String, ByVal ProviderGuid As Guid) As PlanLimit
        Get
            Dim lnProviderType As ProviderType = Nothing

            ' For the all-zero guid the search is skipped and the type falls straight through to
            ' ProviderType.None.
            If String.Compare(ProviderGuid.ToString, "00000000-0000-0000-0000-000000000000", True, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                For Each lnResource As PlanTemplateResource In ParentTemplate.Resources
                    If lnResource.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                        lnProviderType = lnResource.Type
                    Else
                        ' Reached only for resources whose own guid differs; their services'
                        ' extensions are scanned. Exit For leaves just the extension loop, and the
                        ' outer check ends the resource loop once a type has been found.
                        For Each lnService As Service In lnResource.Services
                            For Each lnExtension As ServiceExtension In lnService.Extensions
                                If lnExtension.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                                    lnProviderType = lnExtension.Type
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                    If Not lnProviderType Is Nothing Then Exit For
                Next

                ' Used only when no resource or extension of the parent template carries the guid.
                If lnProviderType Is Nothing Then lnProviderType = ProviderTypeEngine.GetProviderType(ProviderGuid)
            End If

            ' Guarantees a non-Nothing type, so the Code and OnlineServiceTypeCode reads below
            ' cannot fail for want of a type.
            If lnProviderType Is Nothing Then lnProviderType = ProviderType.None

            Return Me.Limits.Entry(LimitName, ProviderGuid, lnProviderType.Code, lnProviderType.OnlineServiceTypeCode, _planId, Me.ParentTemplate.PlanTemplateId)
        End Get
    End Property

    ''' <summary>
    ''' Returns a new collection of the plan's extra features that the parent account can take now,
    ''' optionally followed by the template's features that pass the same test. A feature qualifies
    ''' when it is available, the current UTC time lies within its start and end window, its roles
    ''' admit the account's role (or it is open to all roles, or the account has no role), and, when
    ''' billing is enabled, it has at least one cost.
    ''' </summary>
    Public ReadOnly Property AvailableExtraFeatures(ByVal IncludeTemplateExtraFeatures As Boolean) As ExtraFeatureCollection
        Get
            ' Defaults
            Dim lnExtraFeatureCollection As New ExtraFeatureCollection
            Dim lnRole As AccountRole = Nothing

            For Each lnExtraFeature As ExtraFeature In ExtraFeatures
                ' Roles.Contains receives lnRole ByRef as an output slot; its result is not used
                ' afterwards, only the Boolean return.
                If lnExtraFeature.IsAvailable AndAlso ((Date.Now.ToUniversalTime.Ticks >= lnExtraFeature.StartDateUTC.Ticks) AndAlso (lnExtraFeature.EndDateTicks = Structures.VoidValue.VoidInteger OrElse Date.Now.ToUniversalTime.Ticks <= lnExtraFeature.EndDateTicks)) AndAlso (lnExtraFeature.IsAvailableToAllRoles OrElse ParentAccount.Role Is Nothing OrElse lnExtraFeature.Roles.Contains(ParentAccount.Role.AccountRoleId, lnRole)) AndAlso (Not ParentAccount.Billing.IsBillingEnabled OrElse lnExtraFeature.Billing.ExtraFeatureCosts.Count > 0) Then lnExtraFeatureCollection.Add(lnExtraFeature)
            Next

            If IncludeTemplateExtraFeatures Then
                ' Template features pass through the same filter and are appended after the plan's
                ' own, so a name present in both can appear twice.
                For Each lnExtraFeature As ExtraFeature In Me.ParentTemplate.ExtraFeatures
                    If lnExtraFeature.IsAvailable AndAlso ((Date.Now.ToUniversalTime.Ticks >= lnExtraFeature.StartDateUTC.Ticks) AndAlso (lnExtraFeature.EndDateTicks = Structures.VoidValue.VoidInteger OrElse Date.Now.ToUniversalTime.Ticks <= lnExtraFeature.EndDateTicks)) AndAlso (lnExtraFeature.IsAvailableToAllRoles OrElse ParentAccount.Role Is Nothing OrElse lnExtraFeature.Roles.Contains(ParentAccount.Role.AccountRoleId, lnRole)) AndAlso (Not ParentAccount.Billing.IsBillingEnabled OrElse lnExtraFeature.Billing.ExtraFeatureCosts.Count > 0) Then lnExtraFeatureCollection.Add(lnExtraFeature)
                Next
            End If

            Return lnExtraFeatureCollection
        End Get
    End Property

    ''' <summary>
    ''' Fetched by plan id with VoidInteger as the second argument; Delete, Copy, RefreshUsage and
    ''' both CreateExtraFeature overloads go through this cache.
    ''' </summary>
    Public ReadOnly Property ExtraFeatures() As ExtraFeatureCollection
        Get
            If _extraFeatures Is Nothing Then
                _extraFeatures = New ExtraFeatureCollection
                ExtraFeatureEngine.GetExtraFeatures(_planId, Structures.VoidValue.VoidInteger, _extraFeatures)
            Else
                _extraFeatures.Clean()
            End If

            Return _extraFeatures
        End Get
    End Property

    ''' <summary>
    ''' Loaded once by _accountId through the AccountEngine instance; Availability,
    ''' AvailableExtraFeatures, Copy and Save read the billing and plans of this account.
    ''' </summary>
    Public ReadOnly Property ParentAccount() As Account
        Get
            If _account Is Nothing Then AccountEngine.GetInstance.GetAccount(_accountId, _account)

            Return _account
        End Get
    End Property

    ''' <summary>
    ''' Holds the roles explicitly granted to the plan; AllowAccountRole and DenyAccountRole add to
    ''' or remove from it after the engine succeeds, so it stays in step without a reload.
    ''' </summary>
    Public ReadOnly Property Roles() As AccountRoleCollection
        Get
            If _accountRoles Is Nothing Then
                _accountRoles = New AccountRoleCollection
                PlanEngine.GetAccountRoles(_planId, _accountRoles)
            Else
                _accountRoles.Clean()
            End If

            Return _accountRoles
        End Get
    End Property

    ''' <summary>
    ''' Created on first read with the plan id current at that moment.
    ''' </summary>
    Public ReadOnly Property Billing() As Billing.PlanBilling
        Get
            If _planBilling Is Nothing Then _planBilling = New Billing.PlanBilling(_planId)

            Return _planBilling
        End Get
    End Property
#End Region

#Region "Internal Property Procedures"
    ''' <summary>
    ''' The plan id as text; the role, package and collection keys elsewhere and the log messages
    ''' use this form.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _planId.ToString
        End Get
    End Property
#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' Removes a service from the plan: it first asks each package to delete it, and only if every
    ''' package succeeds, and the resource belongs to this plan's template, does it delete the
    ''' plan's limits for that provider guid and type that are not installed, followed by the extra
    ''' feature limits matching those deleted limits. ResourcesRef is passed on ByRef to each
    ''' package.
    ''' </summary>
    Friend Function DeleteService(ByRef ResourcesRef As ResourceCollection, ByVal ServiceId As Integer, ByVal ProviderGuid As Guid, ByVal Type As ProviderType) As Result
        ' Defaults
        Dim lnResult As New Result
        Dim lnChildResult As Result = Nothing
        Dim lnPos As Integer = 0
        Dim lnItem As PlanLimit = Nothing
        Dim lnCol As HelmObjectList(Of PlanLimit) = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", String.Format("Attempting to delete Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) for Plan {3}.", ServiceId, ProviderGuid.ToString, Type.Code, Key))

        Try
            ' Package failures are collected, not acted on at once; the loop continues through
            ' every package so that all failures are reported together.
            For Each lnpackage As Package In Packages
                lnChildResult = lnpackage.DeleteService(ResourcesRef, ServiceId, ProviderGuid, Type)
                If lnChildResult.Status = ResponseStatus.Failure Then lnResult.AppendChild(lnChildResult)
            Next

            ' AllStatus covers the child Results appended above, so a single failed package skips
            ' all limit and extra-feature deletion.
            If lnResult.AllStatus = ResponseStatus.Success Then
                If ParentTemplate.Resources.Contains(ResourcesRef) Then
                    lnCol = New HelmObjectList(Of PlanLimit)

                    ' Delete the PlanLimits associated with the ProviderGuid/ProviderType
                    Do While lnPos < Me.GetLimits.Count
                        lnItem = (Me.GetLimits(lnPos))
                        ' Installed limits are never deleted here, even when the guid and type
                        ' match.
                        If (lnItem.ProviderGuid.CompareTo(ProviderGuid) = 0) AndAlso (lnItem.ProviderType.Code = Type.Code) AndAlso (Not lnItem.IsInstalled) Then
                            lnChildResult = lnItem.Delete
                            If lnChildResult.Status = ResponseStatus.Success Then
                                lnCol.Add(lnItem)
                            Else
                                lnResult.AppendChild(lnChildResult)
                                Exit Do
                            End If
                        Else
                            lnPos += 1
                        End If
                    Loop

                    ' Delete the ExtraFeatureLimits associated with the ProviderGuid/ProviderType
                    If lnResult.AllStatus = ResponseStatus.Success AndAlso lnCol.Count <> 0 Then
                        Dim lnExtraFeatureLimit As ExtraFeatureLimit = Nothing
                        For Each lnExtraFeature As ExtraFeature In ExtraFeatures
                            lnPos = 0
                            Do While lnPos < lnExtraFeature.GetLimits.Count
                                lnExtraFeatureLimit = lnExtraFeature.GetLimits(lnPos)

                                ' The membership key joins the feature limit's name, the feature's
                                ' PlanId, the upper-case provider guid and the type code with "|";
                                ' a feature limit is deleted only when a plan limit with that key
                                ' was deleted above. Exit For on failure abandons the remaining
                                ' extra features too.
                                If lnCol.Contains(lnExtraFeatureLimit.Name & "|" & lnExtraFeature.PlanId & "|" & ProviderGuid.ToString.ToUpper & "|" & Type.Code) Then
                                    lnChildResult = lnExtraFeatureLimit.Delete
                                    If lnChildResult.Status = ResponseStatus.Failure Then
                                        lnResult.AppendChild(lnChildResult)

                                        Exit For
                                    End If
                                Else
                                    lnPos += 1
                                End If
                            Loop
                        Next
                    End If
                End If
            End If

            ' The overall status is decided by whether any child failure was appended; the
            ' response carries the provider guid and type code.
            If lnResult.AllStatus = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", String.Format("Successfully deleted Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) from Plan {3}.", ServiceId, ProviderGuid.ToString, Type.Code, Key))
                lnResult.SetResponse(ResponseStatus.Success, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("providerguid={0}|providertypecode={1}", ProviderGuid.ToString, Type.Code))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", String.Format("Failed to delete Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) from Plan {3}.", ServiceId, ProviderGuid.ToString, Type.Code, Key))
                lnResult.SetResponse(ResponseStatus.Failure, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("providerguid={0}|providertypecode={1}", ProviderGuid.ToString, Type.Code))
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", String.Format("The exception {0} occurred while attempting to delete the Service (Service Id: {1}, Provider Guid: {2},  Provider Type Code: {3}) for Plan {4}.", ex.Message, ServiceId, ProviderGuid.ToString, Type.Code, Key))
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Service (Service Id: {0}, Provider Guid: {1},  Provider Type Code: {2}) for Plan {3}: {4}.", ServiceId, ProviderGuid.ToString, Type.Code, Key, ex.StackTrace)
        End Try

        Return lnResult
    End Function

    ''' <summary>
    ''' Unlike the default Limit property, this searches the unfiltered GetLimits collection, so
    ''' limits dropped by Limits can still be returned.
    ''' </summary>
    Friend Function GetLimit(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer) As PlanLimit
        Return Me.GetLimits().Entry(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, _planId, Me.ParentTemplate.PlanTemplateId)
    End Function

    ''' <summary>
    ''' Fetches the plan's limits once and caches them in _limits; later calls return the cached
    ''' collection after calling Clean on it. The template id passed to PlanLimitEngine depends on
    ''' whether this plan's template inherits its resources.
    ''' </summary>
    Friend Function GetLimits() As PlanLimitCollection
        Dim lnPlanTemplate As PlanTemplate

        If _limits Is Nothing Then
            _limits = New PlanLimitCollection

            ' Lineage searching is required for Inherited Resources of Packages.
            If ParentTemplate.ResourcesInherited Then
                lnPlanTemplate = ParentPackage.ParentPlan.ParentTemplate

                Do While lnPlanTemplate.ResourcesInherited
                    lnPlanTemplate = lnPlanTemplate.ParentPackage.ParentPlan.ParentTemplate
                Loop

                PlanLimitEngine.GetLimits(_planId, lnPlanTemplate.PlanTemplateId, _limits)
            Else
                PlanLimitEngine.GetLimits(_planId, _planTemplateId, _limits)
            End If
        Else
            _limits.Clean()
        End If

        Return _limits
    End Function

    ''' <summary>
    ''' Grants an account role access to this plan. Demo logins are refused before any permission
    ''' check; otherwise the UpdatePlan permission and an ownership test must pass. A role already
    ''' present counts as a success without an engine call.
    ''' </summary>
    Public Function AllowAccountRole(ByRef AccountRoleRef As AccountRole) As Result
        ' Defaults
        Dim lnResult As New Result
        Dim lnChildResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", String.Format("Attempting to permit Account Role Id {0} to access Plan Id {1}.", AccountRoleRef.AccountRoleId, _planId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", "The current Login is for Demonstration only. An Account Role cannot be granted access to a Plan.")
            lnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("UpdatePlan") AndAlso ((Not SystemSetting.CurrentLogin.ParentAccount.HasParent OrElse SystemSetting.CurrentLogin.AccountId = _accountId) OrElse SystemSetting.CurrentLogin.ParentAccount.Customers.Contains(_accountId.ToString)) Then
            Try
                ' Matched by the role's Key; reading Roles here loads the collection if it has not
                ' been loaded yet.
                If Roles.Contains(AccountRoleRef.Key) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", String.Format("The Account Role Id {0} is already permitted to access Plan Id {1}.", AccountRoleRef.AccountRoleId, _planId))
                    lnResult.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("accountrolename={0}", AccountRoleRef.Name))
                Else
                    lnChildResult = PlanEngine.AddAccountRole(_planId, AccountRoleRef.AccountRoleId)

                    If lnChildResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", String.Format("The Account Role Id {0} has been permitted to access Plan Id {1}.", AccountRoleRef.AccountRoleId, _planId))
                        lnResult.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("accountrolename={0}", AccountRoleRef.Name))
                        ' The cache is updated only after the engine reports success, so a failed
                        ' grant leaves Roles unchanged.
                        Roles.Add(AccountRoleRef)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", String.Format("Failed to grant Account Role Id {0} permission to access Plan Id {1}.", AccountRoleRef.AccountRoleId, _planId))
                        lnResult.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("accountrolename={0}", AccountRoleRef.Name))
                        lnResult.AppendChild(lnChildResult)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", String.Format("The exception {0} occurred while attempting to permit an Account Role access to a Plan.", ex.Message))
                lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to permit an Account Role access to a Plan: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", String.Format("The Account Id: {0} has insufficient permissions to allow access to an Account Role to the Plan.", SystemSetting.CurrentLogin.AccountId))
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return lnResult
    End Function

    ''' <summary>
    ''' Revokes an explicit role grant under the same demo, permission and ownership rules as
    ''' AllowAccountRole. It fails when the plan is open to all roles or the role was never granted,
    ''' and drops the role from Roles only after the engine removal succeeds.
    ''' </summary>
    Public Function DenyAccountRole(ByRef AccountRoleRef As AccountRole) As Result
        ' Defaults
        Dim lnResult As New Result
        Dim lnChildResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", String.Format("Attempting to deny Account Role Id {0} to access Plan Id {1}.", AccountRoleRef.AccountRoleId, _planId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", "The current Login is for Demonstration only. An Account Role cannot be revoked access to a Plan.")
            lnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("UpdatePlan") AndAlso ((Not SystemSetting.CurrentLogin.ParentAccount.HasParent OrElse SystemSetting.CurrentLogin.AccountId = _accountId) OrElse SystemSetting.CurrentLogin.ParentAccount.Customers.Contains(_accountId.ToString)) Then
            Try
                ' Checked before the Roles lookup: a plan open to all roles has no explicit grants
                ' to remove, so this is reported as a failure rather than ignored.
                If _isAvailableToAllRoles Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", String.Format("The Account Role Id {0} cannot be denied access to Plan Id {1} as the Plan is available to all Account Roles.", AccountRoleRef.AccountRoleId, _planId))
                    lnResult.SetResponse(ResponseStatus.Failure, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("accountrolename={0}", AccountRoleRef.Name))
                ElseIf Roles.Contains(AccountRoleRef.Key) Then
                    lnChildResult = PlanEngine.RemoveAccountRole(_planId, AccountRoleRef.AccountRoleId)

                    If lnChildResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", String.Format("Successfully removed Account Role Id {0} from Plan Id {1}.", AccountRoleRef.AccountRoleId, _planId))
                        lnResult.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("accountrolename={0}", AccountRoleRef.Name))
                        Roles.Remove(AccountRoleRef)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", String.Format("Failed to remove Account Role Id {0} from Plan Id {1}.", AccountRoleRef.AccountRoleId, _planId))
                        lnResult.SetResponse(ResponseStatus.Failure, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("accountrolename={0}", AccountRoleRef.Name))
                        lnResult.AppendChild(lnChildResult)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", String.Format("The Account Role Id {0} is not assigned to Plan Id {1}.", AccountRoleRef.AccountRoleId, _planId))
                    lnResult.SetResponse(ResponseStatus.Failure, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("accountrolename={0}", AccountRoleRef.Name))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", String.Format("The exception {0} occurred while attempting to deny an Account Role access to a Plan.", ex.Message))
                lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to deny an Account Role access to a Plan: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", String.Format("The Account Id: {0} has insufficient permissions to deny access to an Account Role to the Plan.", SystemSetting.CurrentLogin.AccountId))
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return lnResult
    End Function

    ''' <summary>
    ''' Shortcut for RefreshUsage with IsRealTime False.
    ''' </summary>
    Public Function RefreshUsage() As Result
        Return RefreshUsage(False)
    End Function

    ''' <summary>
    ''' Refreshes every package's usage first, then sets each plan limit's usage from the matching
    ''' package limits, then prunes bandwidth and diskspace limits on linked extra features
    ''' according to whether the template resources collect those measures. The order matters: plan
    ''' totals are read from the packages just refreshed.
    ''' </summary>
    Public Function RefreshUsage(ByVal IsRealTime As Boolean) As Result
        ' Defaults
        Dim lnResult As New Result
        Dim lnChildResult As Result = Nothing
        Dim lnPackage As Package = Nothing
        Dim lnTotalUsage As Long = 0
        Dim lnLimitPosition As Integer = 0
        Dim lnExtraFeatureLimit As ExtraFeatureLimit = Nothing
        Dim lnIsTotalBandwidthRequired As Boolean = False
        Dim lnIsTotalDiskspaceRequired As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", String.Format("Attempting to refresh the usage figures for the Plan {0}.", Key))

        Try
            ' Refresh the usage for the Packages.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", String.Format("Attempting to refresh the usage figures for the Plan {0} Package(s).", Key))
            ' A package counts as failed only when its whole result tree (AllStatus) is Failure;
            ' the loop carries on through the other packages either way.
            For Each lnPackage In Packages
                lnChildResult = lnPackage.RefreshUsage(IsRealTime)
                If lnChildResult.AllStatus = ResponseStatus.Failure Then lnResult.AppendChild(lnChildResult)
            Next
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", String.Format("Completed the refresh of the usage figures for the Plan {0} Package(s).", Key))

            ' Iterate through the Limit Collection and Total the Packages and Extra Features.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", String.Format("Recalculating usage figures for the Plan {0}.", Key))
            For Each lnplanLimit As PlanLimit In GetLimits()
                ' Package limits are matched by name, provider guid and provider type code; their
                ' TotalUsage is passed to SetUsage with LimitActionType.Add and False.
                lnChildResult = lnplanLimit.SetUsage(Me.Packages.GetLimits(lnplanLimit.Name, lnplanLimit.ProviderGuid, lnplanLimit.ProviderType.Code).TotalUsage, LimitActionType.Add, False)
                If lnChildResult.Status = ResponseStatus.Failure Then lnResult.AppendChild(lnChildResult)

                ' Total the Bandwidth and / or Diskspace Limits for the linked Extra Features.
                If (String.Compare(lnplanLimit.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0) OrElse (String.Compare(lnplanLimit.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                    ' Every extra feature is checked for a limit of the same name and provider;
                    ' the lookup key joins the name, the feature's ExtraFeatureId, the upper-case
                    ' guid and the type code with "|".
                    For Each lnExtraFeature As ExtraFeature In ExtraFeatures
                        lnExtraFeatureLimit = lnExtraFeature.GetLimits(lnplanLimit.Name & "|" & lnExtraFeature.ExtraFeatureId & "|" & lnplanLimit.ProviderGuid.ToString.ToUpper & "|" & lnplanLimit.ProviderType.Code)

                        If Not lnExtraFeatureLimit Is Nothing Then
                            For Each lnResource As PlanTemplateResource In ParentTemplate.Resources
                                ' The template resource is matched on provider guid alone. A
                                ' collecting resource marks the total as required; a
                                ' non-collecting one causes the extra feature's limit to be
                                ' deleted, with failures recorded and the loop continuing.
                                If lnResource.ProviderGuid.CompareTo(lnExtraFeatureLimit.ParentResource.ProviderGuid) = 0 Then
                                    If (String.Compare(lnplanLimit.Name, "MaxBandwidth", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                                        If lnResource.IsBandwidthCollected Then
                                            lnIsTotalBandwidthRequired = True
                                        Else
                                            lnChildResult = lnExtraFeatureLimit.Delete

                                            If lnChildResult.Status = ResponseStatus.Failure Then lnResult.AppendChild(lnChildResult)
                                        End If
                                    ElseIf (String.Compare(lnplanLimit.Name, "MaxDiskspace", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                                        If lnResource.IsDiskspaceCollected Then
                                            lnIsTotalDiskspaceRequired = True
                                        Else
                                            lnChildResult = lnExtraFeatureLimit.Delete

                                            If lnChildResult.Status = ResponseStatus.Failure Then lnResult.AppendChild(lnChildResult)
                                        End If
                                    End If

                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' Remove the Total Bandwidth / Diskspace Limits from the linked Extra Features where they are not required.
            For Each lnExtraFeature As ExtraFeature In ExtraFeatures
                ' The two required flags were set across all plan limits and features above, so
                ' when any single resource collects a measure, the total for that measure is kept
                ' on every extra feature.
                lnExtraFeatureLimit = Nothing

                ' The MaxTotalBandwidth entry is looked up with the ExtraFeatureId, the all-zero
                ' guid text and code 0, and deleted when present; lnExtraFeatureLimit is reset
                ' afterwards so the diskspace step below does not act on it.
                If Not lnIsTotalBandwidthRequired Then
                    lnExtraFeatureLimit = lnExtraFeature.GetLimits("MaxTotalBandwidth" & "|" & lnExtraFeature.ExtraFeatureId & "|" & "00000000-0000-0000-0000-000000000000" & "|" & 0)

                    If Not lnExtraFeatureLimit Is Nothing Then
                        lnChildResult = lnExtraFeatureLimit.Delete

                        If lnChildResult.Status = ResponseStatus.Failure Then lnResult.AppendChild(lnChildResult)
                    End If

                    lnExtraFeatureLimit = Nothing
                End If

                ' When diskspace totals are required the variable stays Nothing, so the Delete
                ' below is skipped.
                If Not lnIsTotalDiskspaceRequired Then
                    lnExtraFeatureLimit = lnExtraFeature.GetLimits("MaxTotalDiskspace" & "|" & lnExtraFeature.ExtraFeatureId & "|" & "00000000-0000-0000-0000-000000000000" & "|" & 0)
                End If

                If Not lnExtraFeatureLimit Is Nothing Then
                    lnChildResult = lnExtraFeatureLimit.Delete

                    If lnChildResult.Status = ResponseStatus.Failure Then lnResult.AppendChild(lnChildResult)
                End If
            Next

            ' Overall success requires that no child failure was appended anywhere above; the
            ' response carries the plan name.
            If lnResult.AllStatus = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", String.Format("Successfully refreshed usage figures for the Plan {0}.", Key))
                lnResult.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("planname={0}", Me.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", String.Format("Failed to refresh the usage figures for the Plan {0}.", Key))
                lnResult.SetResponse(ResponseStatus.Failure, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("planname={0}", Me.Name))
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", String.Format("The exception {0} occurred while attempting to refresh the Limit Usage figures for the Plan {1}.", ex.Message, Key))
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to refresh Limit Usage figures for the Plan {0}: {1}.", Key, ex.StackTrace)
        End Try

        Return lnResult
    End Function

    ''' <summary>
    ''' Convenience overload: resolves the account by id and delegates; when the lookup fails, the
    ''' lookup's Result is returned unchanged.
    ''' </summary>
    Public Function CreatePackage(ByVal AccountId As Integer, ByVal PackageName As String, ByRef PackageRef As Package) As Result
        ' Defaults
        Dim lnResult As Result = Nothing
        Dim lnAccount As Account = Nothing

        lnResult = AccountEngine.GetInstance.GetAccount(AccountId, lnAccount)
        If lnResult.Status = ResponseStatus.Success Then lnResult = CreatePackage(lnAccount, PackageName, PackageRef)

        Return lnResult
    End Function

    ''' <summary>
    ''' Creates a package for the given account from this plan and then creates one package limit
    ''' per Initialised plan limit. Refused for demo logins, without the CreatePackage permission,
    ''' when the account already has a package of that name, or when the plan has no initialised
    ''' limits. On success the new id is set on the Result and PackageRef holds the package.
    ''' </summary>
    Public Function CreatePackage(ByRef AccountRef As Account, ByVal PackageName As String, ByRef PackageRef As Package) As Result
        ' Defaults
        Dim lnResult As New Result
        Dim lnChildResult As Result = Nothing
        Dim lnPackageLimit As PackageLimit = Nothing
        Dim lnProviderTypeCode As Integer
        Dim lnSuccess As Boolean = True
        Dim lnStartDate As Date = Date.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("Attempting to create a Package for Account Id {0}.", AccountRef.AccountId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", "The current Login is for Demonstration only. A Package cannot be created.")
            lnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("CreatePackage") Then
            Try
                If AccountRef.Packages.ContainsName(PackageName) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("Unable to create the Package {0} as a Package of this name already exists.", PackageName))
                    lnResult.SetResponse(ResponseStatus.Failure, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                Else
                    ' Create a Package using the Plan Id.
                    If GetLimits.Initialised.Count Then
                        ' The package takes the plan's shared flag; the implicit
                        ' Integer-to-Boolean test above lets any non-zero count of initialised
                        ' limits through.
                        lnChildResult = PackageEngine.Create(AccountRef.AccountId, _planId, PackageName, _isShared, PackageRef)

                        ' Reset the Packages so that they refresh when next called upon. This is required as many actions can effect the Collection (e.g. RefreshUsage()).
                        AccountRef.InvalidatePackages()

                        If lnChildResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("Attempting to create Package Limits based upon the Limits of Plan Id {0}.", _planId))

                            ' Stops at the first limit that fails to be created; the package
                            ' created above stays in place, and lnSuccess decides the response.
                            For Each lnPlanLimit As PlanLimit In GetLimits.Initialised
                                If lnPlanLimit.ProviderType Is Nothing Then
                                    lnProviderTypeCode = Structures.VoidValue.VoidInteger
                                Else
                                    lnProviderTypeCode = lnPlanLimit.ProviderType.Code
                                End If

                                ' Each plan limit is passed as its base Limit type together with
                                ' the new package id, its Value, a 0 and its IsUnlimited flag.
                                lnChildResult = PackageLimitEngine.Create(CType(lnPlanLimit, Limit), PackageRef.PackageId, lnPlanLimit.Value, 0, lnPlanLimit.IsUnlimited, lnPackageLimit)

                                If lnChildResult.Status = ResponseStatus.Failure Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("Failed to create Limit {0} for Package Id {1}.", lnPlanLimit.Name, PackageRef.PackageId))
                                    ' Flag a failure for the successful creation of the Account Limits.
                                    lnSuccess = False

                                    Exit For
                                End If
                            Next
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("Failed to create Package based upon Plan Id {0}.", _planId))
                            lnSuccess = False
                        End If

                        If lnSuccess Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("Successfully create Package Id {0} based upon Plan Id {1}.", PackageRef.PackageId, _planId))
                            lnResult.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess")
                            lnResult.SetInteger(PackageRef.PackageId)

                            ' Update the Local Package Collection if populated.
                            If Not _packages Is Nothing Then
                                ' Only an already-loaded cache is updated; an unloaded one will
                                ' include the new package when Packages is first read.
                                _packages.Add(PackageRef)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("Failed create Package based upon Plan Id {0}.", _planId))
                            lnResult.SetResponse(ResponseStatus.Failure, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError")
                            lnResult.AppendChild(lnChildResult)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("Unable to create Package based upon Plan Id {0} as none of the Limits have been configured for the Plan.", _planId))
                        lnResult.SetResponse(ResponseStatus.Failure, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("planname={0}", _name))
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("The exception {0} occurred while attempting to create a Package.", ex.Message))
                lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Package: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePackage", String.Format("The Account Id: {0} has insufficient permissions to create a Package.", SystemSetting.CurrentLogin.AccountId))
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return lnResult
    End Function

    ''' <summary>
    ''' Creates a new plan in the same account with the given name and this plan's settings, then
    ''' copies, in order, its explicit role grants, initialised limits, billing costs (when the
    ''' account has billing enabled) and extra features. Each stage runs only if lnChildResult from
    ''' the previous one is Success, and the final response is decided by the last child result.
    ''' </summary>
    Public Function Copy(ByVal [Name] As String) As Result
        ' Defaults
        Dim lnResult As New Result
        Dim lnChildResult As Result = Nothing
        Dim lnPlan As Plan = Nothing
        Dim lnPlanLimit As PlanLimit = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", String.Format("Attempting to copy Plan Id {0}.", _planId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", "The current Login is for Demonstration only. A Plan cannot be copied.")
            lnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("CreatePlan") Then
            Try
                ' Copies the raw tick values, so the end-date sentinel carries over unchanged.
                lnChildResult = PlanEngine.Create(_accountId, _planTemplateId, [Name], _isAvailable, _limitPerAccount, _startDateUTC, _endDateUTC, _isShared, _isAvailableToAllRoles, lnPlan)

                If lnChildResult.Status = ResponseStatus.Success Then
                    ' Grant access to those Roles already assigned to the Plan.
                    If Not _isAvailableToAllRoles Then
                        For Each lnRole As AccountRole In Roles
                            ' Grants go through the new plan's AllowAccountRole, so they are
                            ' subject to its demo, permission and ownership checks too. When the
                            ' plan is open to all roles, lnChildResult still holds the Create
                            ' result for the check below.
                            lnChildResult = lnPlan.AllowAccountRole(lnRole)
                            If lnChildResult.Status = ResponseStatus.Failure Then
                                lnResult.AppendChild(lnChildResult)

                                Exit For
                            End If
                        Next
                    End If

                    ' A failed role grant skips every later stage.
                    If lnChildResult.Status = ResponseStatus.Success Then
                        ' Copy Plan Limits
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", String.Format("Attempting to copy Plan Limits for Plan Id {0}.", lnPlan.PlanId))
                        ' Limits get the new plan's id with the source Value, a 0 and IsUnlimited,
                        ' the same arguments CreatePackage uses for package limits.
                        For Each libPlanLimit As PlanLimit In GetLimits.Initialised
                            lnChildResult = PlanLimitEngine.Create(CType(libPlanLimit, Limit), lnPlan.PlanId, libPlanLimit.Value, 0, libPlanLimit.IsUnlimited, lnPlanLimit)
                            If lnChildResult.Status = ResponseStatus.Failure Then
                                lnResult.AppendChild(lnChildResult)

                                Exit For
                            End If
                        Next

                        ' Copy Billing Rates
                        If lnChildResult.Status = ResponseStatus.Success AndAlso ParentAccount.Billing.IsBillingEnabled Then
                            ' Each cost is recreated with its recurrence, fees, availability
                            ' window ticks and availability flag.
                            For Each lnPlanCost As Billing.PlanCost In Billing.PlanCosts
                                lnChildResult = lnPlan.Billing.CreatePlanCost(lnPlanCost.Recurrence, lnPlanCost.RecurrenceType, lnPlanCost.SetupFee, lnPlanCost.RecurringFee, lnPlanCost.AvailableStartDateTicks, lnPlanCost.AvailableEndDateTicks, lnPlanCost.IsAvailable)
                                If lnChildResult.Status = ResponseStatus.Failure Then
                                    lnResult.AppendChild(lnChildResult)

                                    Exit For
                                End If
                            Next
                        End If

                        ' Copy the ExtraFeatures.
                        If lnChildResult.Status = ResponseStatus.Success Then
                            ' Each extra feature copies itself onto the new plan under its
                            ' existing name.
                            For Each lnExtraFeature As ExtraFeature In Me.ExtraFeatures
                                lnChildResult = lnExtraFeature.Copy(lnExtraFeature.Name, lnPlan)
                                If lnChildResult.Status = ResponseStatus.Failure Then
                                    lnResult.AppendChild(lnChildResult)

                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If

                ' lnPlan.PlanId is used here, so this success path assumes Create filled lnPlan;
                ' the new id is returned through SetInteger.
                If lnChildResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", String.Format("Successfully created a copy of Plan Id {0} as Plan Id {1}.", _planId, lnPlan.PlanId))
                    lnResult.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("planname={0}", _name))
                    lnResult.SetInteger(lnPlan.PlanId)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", String.Format("Failed to create a copy of Plan Id {0}.", _planId))
                    lnResult.SetResponse(ResponseStatus.Failure, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("planname={0}", _name))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", String.Format("The exception {0} occurred while attempting to create a copy of a Plan.", ex.Message))
                lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a copy of a Plan: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", String.Format("The Account Id: {0} has insufficient permissions to create a copy of a Plan.", SystemSetting.CurrentLogin.AccountId))
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return lnResult
    End Function

    ''' <summary>
    ''' Creates an open-to-selected-roles extra feature through the overload below, then grants each
    ''' role in AccountRolesRef. A role failure is recorded but does not stop the remaining grants;
    ''' the outcome checks both the last child result and every recorded failure.
    ''' </summary>
    Public Function CreateExtraFeature(ByVal Name As String, ByVal Description As String, ByVal IsAvailable As Boolean, ByVal StartDate As Date, ByVal EndDate As Nullable(Of Date), ByRef AccountRolesRef As AccountRoleCollection, ByRef ExtraFeatureRef As ExtraFeature) As Result
        ' Defaults
        Dim lnResult As New Result
        Dim lnChildResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("Attempting to create Extra Feature {0} for Plan Id {1}.", Name, _planId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", "The current Login is for Demonstration only. An Extra Feature cannot be created.")
            lnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("CreateExtraFeature") Then
            Try
                ' Passes AvailableToAllRoles False, since access is granted role by role
                ' afterwards; the overload repeats the demo and permission checks.
                lnChildResult = CreateExtraFeature(Name, Description, IsAvailable, StartDate, EndDate, False, ExtraFeatureRef)

                If lnChildResult.Status = ResponseStatus.Success Then
                    ' Update the Account Roles.
                    For Each lnAccountRole As AccountRole In AccountRolesRef
                        lnChildResult = ExtraFeatureRef.AllowAccountRole(lnAccountRole)

                        If lnChildResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("Successfully Assigned Account Role Id {0} to Extra Feature Id {1}.", lnAccountRole.AccountRoleId, ExtraFeatureRef.ExtraFeatureId))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("Failed To Assign Account Role Id {0} to Extra Feature Id {1}.", lnAccountRole.AccountRoleId, ExtraFeatureRef.ExtraFeatureId))
                            ' Forces the overall status to Failure so that a later successful
                            ' grant, which overwrites lnChildResult, cannot hide this one.
                            lnResult.Status = ResponseStatus.Failure
                            lnResult.AppendChild(lnChildResult)
                        End If
                    Next
                End If

                ' With an empty AccountRolesRef, lnChildResult is still the creation result, so
                ' the feature alone decides success.
                If lnChildResult.Status = ResponseStatus.Success AndAlso lnResult.AllStatus = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("Successfully created an Extra Feature Id {0} for Plan Id {1}.", ExtraFeatureRef.ExtraFeatureId, _planId))
                    lnResult.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("planname={0}", _name))
                    lnResult.SetInteger(ExtraFeatureRef.ExtraFeatureId)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("Failed to create an Extra Feature for Plan Id {0}.", _planId))
                    lnResult.SetResponse(ResponseStatus.Failure, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("planname={0}", _name))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("The exception {0} occurred while attempting to create an Extra Feature.", ex.Message))
                lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Extra Feature: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("The Account Id: {0} has insufficient permissions to create an Extra Feature.", SystemSetting.CurrentLogin.AccountId))
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return lnResult
    End Function

    ''' <summary>
    ''' Creates an extra feature for this plan after rejecting a name that already exists among the
    ''' plan's extra features (case-insensitive, invariant culture). Start and end dates are
    ''' converted to UTC ticks; a missing end date is passed as the VoidInteger64 sentinel.
    ''' </summary>
    Public Function CreateExtraFeature(ByVal Name As String, ByVal Description As String, ByVal IsAvailable As Boolean, ByVal StartDate As Date, ByVal EndDate As Nullable(Of Date), ByVal AvailableToAllRoles As Boolean, ByRef ExtraFeatureRef As ExtraFeature) As Result
        ' Defaults
        Dim lnResult As New Result
        Dim lnChildResult As Result = Nothing
        Dim lnUTCDate As Long = Structures.VoidValue.VoidInteger64
        Dim lnDuplicate As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("Attempting to create an Extra Feature for Plan Id {0}.", _planId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", "The current Login is for Demonstration only. An Extra Feature cannot be created.")
            lnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("CreateExtraFeature") Then
            Try
                ' Reading ExtraFeatures loads the cache, so the duplicate test sees the stored
                ' features plus any added to the cache earlier.
                If ExtraFeatures.Count > 0 Then
                    ' Check that there are no duplicate Extra Feature by Name against the Plan.
                    For Each lnExtraFeature As ExtraFeature In ExtraFeatures
                        If String.Compare(lnExtraFeature.Name, Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("An attempt was made to Create an Extra Feature against the Plan (Plan Id: {0} with a duplicate name of {1}.", _planId, Name))
                            lnResult.SetResponse(ResponseStatus.Failure, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError")
                            lnDuplicate = True

                            Exit For
                        End If
                    Next
                End If

                If Not lnDuplicate Then
                    ' ToUniversalTime treats a Date of unspecified Kind as local time before
                    ' converting.
                    If EndDate.HasValue Then lnUTCDate = EndDate.Value.ToUniversalTime.Ticks

                    ' The second, tenth and eleventh arguments are passed as VoidInteger; the plan
                    ' id ties the feature to this plan.
                    lnChildResult = ExtraFeatureEngine.Create(_planId, Structures.VoidValue.VoidInteger, Name, Description, IsAvailable, StartDate.ToUniversalTime.Ticks, lnUTCDate, AvailableToAllRoles, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, ExtraFeatureRef)

                    If lnChildResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("Successfully created Extra Feature Id {0} for Plan Id {1}.", ExtraFeatureRef.ExtraFeatureId, _planId))
                        lnResult.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("planname={0}", _name))
                        lnResult.SetInteger(ExtraFeatureRef.ExtraFeatureId)

                        ' May need to update the ExtraFeatures Collection as this could have already been refreshed earlier.
                        ExtraFeatures.Add(ExtraFeatureRef)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("Failed to create Extra Feature for Plan Id {0}.", _planId))
                        lnResult.SetResponse(ResponseStatus.Failure, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("planname={0}", _name))
                        lnResult.AppendChild(lnChildResult)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("The exception {0} occurred while attempting to create an Extra Feature.", ex.Message))
                lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Extra Feature: {0}", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeature", String.Format("The Account Id: {0} has insufficient permissions to create an Extra Feature.", SystemSetting.CurrentLogin.AccountId))
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return lnResult
    End Function

    ''' <summary>
    ''' Sets the plan's shared flag, saves the plan, and on a successful save optionally pushes the
    ''' same flag to every package, stopping at the first package failure. A failed UpdatePlan check
    ''' returns a SecurityError without saving.
    ''' </summary>
    Public Function SetShared(ByVal IsShared As Boolean, ByVal IsUpdateToPackages As Boolean) As Result
        ' Defaults
        Dim lnResult As Result = Nothing
        Dim lnChildResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to set the shared Status to {0} for Plan Id {1} (Update to Packages: {2}).", IsShared, _planId, IsUpdateToPackages))

        If PermissionEngine.GetInstance().CheckPermission("UpdatePlan") Then
            ' Inside this method the parameter IsShared hides the property, so Me.IsShared is
            ' needed to read the current value.
            If Not Me.IsShared = IsShared Then
                _isShared = IsShared
                IsDirty = True
            End If

            ' Save runs even when the flag was unchanged; in that case Save finds nothing dirty
            ' and reports success without writing.
            lnResult = Save()

            If lnResult.Status = ResponseStatus.Success AndAlso (IsUpdateToPackages) Then
                ' The packages are updated only after the plan itself has been saved.
                For Each lnPackage As Package In Packages
                    lnChildResult = lnPackage.SetShared(IsShared)

                    If lnChildResult.Status = ResponseStatus.Failure Then
                        lnResult.AppendChild(lnChildResult)

                        Exit For
                    End If
                Next
            End If
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to set a Plan's Shared Status.", SystemSetting.CurrentLogin.AccountId))
            lnResult = New Result
            lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return lnResult
    End Function

    ''' <summary>
    ''' Runs the base Save first and continues only if it succeeds. Then it needs the UpdatePlan
    ''' permission and a dirty or new plan; a clean plan reports success without writing. Before
    ''' writing it enforces a unique name within the account and an end date later than the start
    ''' date.
    ''' </summary>
    Public Overrides Function Save() As Result
        ' Defaults
        Dim lnResult As Result = Nothing
        Dim lnChildResult As Result = Nothing
        Dim lnPlan As Plan = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Plan Id {0}.", _planId))

        lnResult = MyBase.Save()

        If lnResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission("UpdatePlan") Then
                ' The name test ignores a match with this plan's own id, so renaming to the
                ' current name passes. ContainsName returns the matching plan through lnPlan.
                If IsDirty OrElse IsNew Then
                    Try
                        ' Check that there are no other Plans in the Account with the same name.
                        If ParentAccount.Plans.ContainsName(_name, lnPlan) AndAlso (lnPlan.PlanId <> _planId) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Unable to save the Plan {0} as a Plan of this name already exists.", _name))
                            lnResult.SetResponse(ResponseStatus.Failure, 24, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError")
                        ElseIf _endDateUTC <> Structures.VoidValue.VoidInteger64 AndAlso _startDateUTC >= _endDateUTC Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Unable to save the Plan Id {0} as the Start and End Dates are invalid.", _planId))
                            lnResult.SetResponse(ResponseStatus.Failure, 22, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError")
                        Else
                            ' Stamped before PlanEngine.Save so that the stored record carries the
                            ' new modification time.
                            LastModifiedDateUTC = Date.UtcNow
                            lnChildResult = PlanEngine.Save(Me)

                            If lnChildResult.Status = ResponseStatus.Success Then
                                ' For a new plan this replaces -1 with the id assigned by storage;
                                ' for an existing plan it is expected to return the same id.
                                _planId = lnChildResult.GetInteger
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Plan Id {0}.", _planId))
                                lnResult.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess")
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Plan Id {0}.", _planId))
                                lnResult.SetResponse(ResponseStatus.Failure, 19, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError")
                                lnResult.AppendChild(lnChildResult)
                            End If
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Plan.", ex.Message))
                        lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plan: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Plan Id {0}. A save is not required.", _planId))
                    lnResult.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Plan.", SystemSetting.CurrentLogin.AccountId))
                lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return lnResult
    End Function

    ''' <summary>
    ''' Deletes the plan after the base Delete succeeds and the DeletePlan permission passes.
    ''' Packages built on the plan block deletion; otherwise billing, extra features and initialised
    ''' limits are deleted in that order, and the plan record is removed only if all of them
    ''' succeeded, after which IsDeleted is set.
    ''' </summary>
    Public Overrides Function Delete() As Result
        ' Defaults
        Dim lnResult As Result = Nothing
        Dim lnChildResult As Result = Nothing
        Dim lnSuccess As Boolean = True
        Dim lnCol As PlanLimitCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Plan Id {0}.", _planId))

        lnResult = MyBase.Delete()

        If lnResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission("DeletePlan") Then
                ' Packages.Count is read again for the log and the response, giving the blocking
                ' package count.
                Try
                    ' Check for existing Packages.
                    If Me.Packages.Count > 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete the Plan Id {0} as there are {1} Packages based upon it.", _planId, Me.Packages.Count))
                        lnResult.SetResponse(ResponseStatus.Failure, 20, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("packagecount={0}", Me.Packages.Count))
                    Else
                        ' A billing failure sets lnSuccess False but does not stop the
                        ' extra-feature loop below; it does stop the limit deletion and the record
                        ' delete.
                        lnChildResult = Me.Billing.Delete

                        If lnChildResult.Status = ResponseStatus.Failure Then
                            lnResult.AppendChild(lnChildResult)
                            lnSuccess = False
                        End If

                        ' Always deletes the first item, so the loop ends only if each successful
                        ' Delete takes the feature out of the ExtraFeatures cache; a failure exits
                        ' at once.
                        Do While (ExtraFeatures.Count > 0)
                            lnChildResult = ExtraFeatures(0).Delete

                            If lnChildResult.Status = ResponseStatus.Failure Then
                                lnResult.AppendChild(lnChildResult)
                                lnSuccess = False

                                Exit Do
                            End If
                        Loop

                        ' Both branches delete the Initialised limits one by one, removing each
                        ' from the local collection after a successful Delete and stopping at the
                        ' first failure.
                        If lnSuccess Then
                            If ParentPackage Is Nothing Then
                                lnCol = GetLimits.Initialised

                                Do While lnCol.Count > 0
                                    lnChildResult = lnCol(0).Delete

                                    If lnChildResult.Status = ResponseStatus.Success Then
                                        lnCol.Remove(lnCol(0))
                                    Else
                                        lnResult.AppendChild(lnChildResult)
                                        lnSuccess = False

                                        Exit Do
                                    End If
                                Loop
                            Else
                                lnCol = GetLimits.Initialised

                                Do While lnCol.Count > 0
                                    lnChildResult = lnCol(0).Delete

                                    If lnChildResult.Status = ResponseStatus.Success Then
                                        lnCol.Remove(lnCol(0))
                                    Else
                                        lnResult.AppendChild(lnChildResult)
                                        lnSuccess = False

                                        Exit Do
                                    End If
                                Loop
                            End If
                        End If

                        ' The plan record is deleted only when every dependent delete above
                        ' succeeded.
                        If lnSuccess Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Plan Id {0} from the database.", _planId))

                            lnChildResult = PlanEngine.Delete(Me)

                            If lnChildResult.Status = ResponseStatus.Failure Then
                                lnResult.AppendChild(lnChildResult)
                                lnSuccess = False
                            End If
                        End If

                        If lnSuccess Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Plan Id {0}.", _planId))
                            lnResult.SetResponse(ResponseStatus.Success, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess")
                            ' Set only after the storage delete reports success, so a failed
                            ' attempt leaves the object flagged as not deleted.
                            Me.IsDeleted = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Plan Id {0}.", _planId))
                            lnResult.SetResponse(ResponseStatus.Failure, 21, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError")
                        End If
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Plan.", ex.Message))
                    lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    lnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Plan: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Plan.", SystemSetting.CurrentLogin.AccountId))
                lnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return lnResult
    End Function

#End Region

End Class
