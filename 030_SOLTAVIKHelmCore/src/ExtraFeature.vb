' Models one extra feature that belongs either to a plan or to a plan template. It holds the
' feature's dates, availability flags and notification template ids, and it routes every change
' through permission checks and engine calls that return Result objects. Related data (parent
' plan, template, limits, account roles, billing, notification templates) is loaded lazily on
' first access and cached in private fields. The mutating methods update those caches after a
' successful engine call. Property setters only mark the object dirty, and nothing is stored until
' Save runs. Role, limit, template, copy and delete operations write to the store immediately.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Notification.Parameters
Imports SOLTAVIK.Notification

''' -----------------------------------------------------------------------------
''' Project	 : SOLTAVIK.Helm.Core
''' Class	 : ExtraFeature
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Represents an Extra Feature object.
''' </summary>
''' <remarks>
''' </remarks>
Public Class ExtraFeature
    Inherits HelmDataObject

#Region " Constants "

    ''' <summary>
    ''' Passed as the class argument of every Log call in this class.
    ''' </summary>
    Private Const ClassName As String = "ExtraFeature"

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Store id of this feature. The constructor treats -1 as an unsaved instance, and Save
    ''' overwrites the field with the id returned by the engine.
    ''' </summary>
    Private _extraFeatureId As Int32
    ''' <summary>
    ''' _planId and _planTemplateId decide where the feature hangs. When _planId equals the
    ''' VoidInteger sentinel, ParentAccount is reached through the plan template. When
    ''' _planTemplateId equals it, ParentPlanTemplate falls back to the parent plan's own template.
    ''' </summary>
    Private _planId As Int32
    Private _planTemplateId As Int32
    Private _name As String
    Private _description As String
    Private _isAvailable As Boolean
    ''' <summary>
    ''' Start and end are kept as raw UTC tick counts rather than Date values. Availability compares
    ''' them directly with DateTime.UtcNow.Ticks, and Save compares them with each other as plain
    ''' Int64 values. An end equal to VoidInteger means the feature has no end date; the start has
    ''' no such sentinel.
    ''' </summary>
    Private _startDateUTC As Int64
    Private _endDateUTC As Int64
    Private _isAvailableToAllRoles As Boolean
    Private _additionTemplateId As Int32
    Private _deletionTemplateId As Int32
    ''' <summary>
    ''' Lazy caches, each filled on first use by its property or by GetLimits and reused afterwards.
    ''' _limits holds every limit of the feature, installed or not, while the Limits property hands
    ''' out a filtered copy.
    ''' </summary>
    Private _limits As ExtraFeatureLimitCollection = Nothing
    Private _plan As Plan = Nothing
    Private _planTemplate As PlanTemplate = Nothing
    Private _additionTemplate As NotificationTemplate = Nothing
    Private _deletionTemplate As NotificationTemplate = Nothing
    Private _extraFeatureBilling As Billing.ExtraFeatureBilling = Nothing
    Private _accountRoles As AccountRoleCollection = Nothing

#End Region

#Region " Constructors / Finalizers "

    ''' <summary>
    ''' Initialises a new instance of the ExtraFeature class.
    ''' </summary>
    ''' <param name="ExtraFeatureId">Extra Feature Id</param>
    ''' <param name="PlanId">Plan Id</param>
    ''' <param name="PlanTemplateId">Plan Template Id</param>
    ''' <param name="ExtraFeatureName">Extra Feature name</param>
    ''' <param name="ExtraFeatureDescription">Extra Feature description</param>
    ''' <param name="Available">Is the Extra Feature installed?</param>
    ''' <param name="StartDate">Start date</param>
    ''' <param name="EndDate">End date</param>
    ''' <param name="IsAvailableToAllRoles">Is the Extra Feature available to all Roles?</param>
    ''' <param name="AdditionTemplateId">Addition Template Id</param>
    ''' <param name="DeletionTemplateId">Deletion Template Id</param>
    ''' <param name="CreationDate">Creation Date</param>
    ''' <param name="LastModifiedDate">Last Modified Date</param>
    ''' <remarks>
    ''' </remarks>
    Friend Sub New(ByVal ExtraFeatureId As Int32, _
                   ByVal PlanId As Int32, _
                   ByVal PlanTemplateId As Int32, _
                   ByVal ExtraFeatureName As String, _
                   ByVal ExtraFeatureDescription As String, _
                   ByVal Available As Boolean, _
                   ByVal StartDate As Int64, _
                   ByVal EndDate As Int64, _
                   ByVal IsAvailableToAllRoles As Boolean, _
                   ByVal AdditionTemplateId As Int32, _
                   ByVal DeletionTemplateId As Int32, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)

        ' Creation and modification dates go to the base class. All other arguments are copied as
        ' given with no validation, so an end date before the start is only rejected when Save
        ' runs.
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
                  "Creating a new object instance.")
        Me._extraFeatureId = ExtraFeatureId
        Me._planId = PlanId
        Me._planTemplateId = PlanTemplateId
        Me._name = ExtraFeatureName
        Me._description = ExtraFeatureDescription
        Me._isAvailable = Available
        Me._startDateUTC = StartDate
        Me._endDateUTC = EndDate
        Me._isAvailableToAllRoles = IsAvailableToAllRoles
        Me._additionTemplateId = AdditionTemplateId
        Me._deletionTemplateId = DeletionTemplateId
        ' An id of -1 marks an object built in memory and not yet stored; any other id, including
        ' 0, counts as existing. IsNew and IsDirty together decide whether Save writes anything.
        Me.IsNew = (Me._extraFeatureId = -1)

    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Built on first access with the id this feature holds at that moment, and never rebuilt
    ''' afterwards. A billing object obtained from an unsaved feature therefore carries -1 even
    ''' after Save assigns the real id.
    ''' </summary>
    Public ReadOnly Property Billing() As Billing.ExtraFeatureBilling
        Get
            If _extraFeatureBilling Is Nothing Then
                _extraFeatureBilling = New Billing.ExtraFeatureBilling(Me._extraFeatureId)
            End If

            Return Me._extraFeatureBilling
        End Get
    End Property

    Public ReadOnly Property ExtraFeatureId() As Int32
        Get
            Return Me._extraFeatureId
        End Get
    End Property

    Public ReadOnly Property PlanId() As Int32
        Get
            Return Me._planId
        End Get
    End Property

    Public ReadOnly Property PlanTemplateId() As Int32
        Get
            Return Me._planTemplateId
        End Get
    End Property

    ''' <summary>
    ''' The setters here share one pattern. The new value is compared first, and only when it
    ''' differs is the UpdateExtraFeature permission consulted. A refusal leaves the field unchanged
    ''' silently, with no exception and no Result. String.Compare is case-sensitive, so changing
    ''' only the letter case counts as a change and marks the object dirty.
    ''' </summary>
    Public Property Name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal Value As String)
            If Not String.Compare(Value, Me._name) = 0 AndAlso _
               PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                Me._name = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same compare-then-permission rule as Name. Assigning the current text again neither checks
    ''' permission nor marks the object dirty.
    ''' </summary>
    Public Property Description() As String
        Get
            Return Me._description
        End Get
        Set(ByVal Value As String)
            If Not String.Compare(Value, Me._description) = 0 AndAlso _
                PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                Me._description = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the in-memory flag changes; it is persisted on the next Save. When False, it produces
    ''' the first reason Availability reports.
    ''' </summary>
    Public Property IsAvailable() As Boolean
        Get
            Return Me._isAvailable
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = Me._isAvailable AndAlso _
                PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                Me._isAvailable = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a status string by testing six conditions in a fixed order: not available, billing
    ''' enabled with no available cost, no initialised installed limit, start in the future, end in
    ''' the past, and restricted to roles with none assigned. Each match appends a translated
    ''' message, separated from the previous one by a comma and space. Example: a feature that is
    ''' switched off and already expired yields message 35, then ", ", then message 40. If nothing
    ''' matched, message 38 is returned on its own.
    ''' </summary>
    Public ReadOnly Property Availability() As String
        Get
            Dim sb As New System.Text.StringBuilder

            If Not Me.IsAvailable Then
                sb.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 35))
            End If

            ' Reading ParentAccount may load the parent plan or template, and reading Billing may
            ' create the billing object. The first read of this property can therefore trigger
            ' several engine loads.
            If Me.ParentAccount.Billing.IsBillingEnabled AndAlso Me.Billing.ExtraFeatureCosts.Available.Count = 0 Then
                If sb.Length = 0 Then
                    sb.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 36))
                Else
                    sb.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 36))
                End If
            End If

            ' Limits already drops uninstalled limits and Initialised narrows the set further. A
            ' feature whose limits are all uninstalled or uninitialised is reported here.
            If Me.Limits.Initialised.Count = 0 Then
                If sb.Length = 0 Then
                    sb.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 37))
                Else
                    sb.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 37))
                End If
            End If

            ' Plain tick comparison against the current UTC time. When the stored start lies later
            ' than now, the start-date message is added with StartDateLocal, expressed in the
            ' local time zone of the running process.
            If DateTime.UtcNow.Ticks < Me._startDateUTC Then
                If sb.Length = 0 Then
                    sb.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 39, String.Format("startdate={0}", Me.StartDateLocal)))
                Else
                    sb.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 39, String.Format("startdate={0}", Me.StartDateLocal)))
                End If
            End If

            ' The sentinel test runs first, so an open-ended feature is never reported as expired.
            ' Inside this branch EndDateLocal is never Nothing, because it tests the same
            ' sentinel.
            If Me._endDateUTC <> Structures.VoidValue.VoidInteger AndAlso DateTime.UtcNow.Ticks > Me._endDateUTC Then
                If sb.Length = 0 Then
                    sb.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 40, String.Format("expirydate={0}", Me.EndDateLocal)))
                Else
                    sb.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 40, String.Format("expirydate={0}", Me.EndDateLocal)))
                End If
            End If

            ' Applies only to a feature restricted to specific roles. Reading Roles here loads the
            ' role collection if it has not been loaded yet.
            If Not Me._isAvailableToAllRoles AndAlso Me.Roles.Count = 0 Then
                If sb.Length = 0 Then
                    sb.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 41))
                Else
                    sb.AppendFormat(", {0}", TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 41))
                End If
            End If

            ' sb is still empty only when none of the checks above appended text.
            If sb.Length = 0 Then
                sb.Append(TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 38))
            End If

            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Switching on writes to the store immediately. The engine is asked to remove this feature's
    ''' role links, with the VoidInteger sentinel as the role id. Only if that succeeds are the
    ''' flag, the dirty marker and the cached Roles updated; on failure nothing changes and the
    ''' Result is discarded. Switching off only flips the flag, so the feature is then restricted
    ''' with no roles until AllowAccountRole grants some.
    ''' </summary>
    Public Property IsAvailableToAllRoles() As Boolean
        Get
            Return Me._isAvailableToAllRoles
        End Get
        Set(ByVal value As Boolean)
            If Not value = Me._isAvailableToAllRoles AndAlso _
                PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                Dim Result As Result = Nothing

                If value Then
                    Result = ExtraFeatureEngine.RemoveAccountRole(Me._extraFeatureId, Structures.VoidValue.VoidInteger)

                    If Result.Status = ResponseStatus.Success Then
                        Me._isAvailableToAllRoles = value
                        Me.IsDirty = True
                        ' Emptying the cache keeps Roles in step with the store without another
                        ' load. The next read of Roles finds the collection non-null and does not
                        ' reload it.
                        Me.Roles.Clear()
                    End If
                Else
                    Me._isAvailableToAllRoles = value
                    Me.IsDirty = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the start date for the Extra Feature in UTC format.
    ''' </summary>
    ''' <value>A <see cref="Date">Date</see> value.</value>
    ''' <remarks>
    ''' </remarks>
    Public Property StartDateUTC() As Date
        Get
            ' Rebuilds a UTC Date from the stored ticks on each read. The setter stores
            ' Value.Ticks as given, so a Local or Unspecified Date is stored without conversion
            ' and read back as if it were UTC.
            Return New Date(Me._startDateUTC, DateTimeKind.Utc)
        End Get
        Set(ByVal Value As Date)
            If Not Value.Ticks = Me._startDateUTC AndAlso _
                PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                Me._startDateUTC = Value.Ticks
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    '''     get the end date for the extra feature as a plain tick count
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property EndDateTicks() As Int64
        Get
            ' Returns the stored value unchanged, including the VoidInteger sentinel for an
            ' open-ended feature. Copy uses this to carry the sentinel across; EndDateUTC would
            ' turn it into Nothing instead.
            Return Me._endDateUTC
        End Get
    End Property

    ''' <summary>
    '''     get or set the end date in UTC
    ''' </summary>
    ''' <value>
    ''' null if the extra feature is indefinite 
    ''' </value>
    ''' <remarks></remarks>
    Public Property EndDateUTC() As Date?
        Get
            ' Maps the sentinel to Nothing and any other tick count to a Date of kind Utc.
            Dim result As Date? = Nothing

            If Me._endDateUTC <> Structures.VoidValue.VoidInteger Then
                result = New Date(Me._endDateUTC, DateTimeKind.Utc)
            End If

            Return result
        End Get
        Set(ByVal Value As Date?)
            ' Unlike the other setters, permission is checked before comparing, so a caller
            ' without permission is refused even when nothing would change. A value replaces the
            ' ticks only if they differ. Nothing resets the field to the sentinel only when an end
            ' date was set; on an already open-ended feature it changes nothing.
            If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                If Value.HasValue AndAlso Not Value.Value.Ticks = Me._endDateUTC Then
                    Me._endDateUTC = Value.Value.Ticks
                    Me.IsDirty = True

                ElseIf (Not Value.HasValue AndAlso Not Me._endDateUTC = Structures.VoidValue.VoidInteger) Then
                    Me._endDateUTC = Structures.VoidValue.VoidInteger
                    Me.IsDirty = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    '''     get the start time in local time, based upon the current time zone
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StartDateLocal() As DateTime
        Get
            ' The conversion uses the time zone of the machine running this code, not one tied to
            ' the account or user.
            Dim utcTime As New DateTime(Me._startDateUTC, DateTimeKind.Utc)
            Return utcTime.ToLocalTime()
        End Get
    End Property

    ''' <summary>
    '''     Get the end date in local time, based upon the current time zone.
    '''     Null if the extrafeature is for an indefinate period
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EndDateLocal() As DateTime?
        Get
            ' Nothing for an open-ended feature, matching EndDateUTC; otherwise the stored UTC
            ' ticks are converted with the machine's local time zone.
            Dim localtime As DateTime? = Nothing
            If Me._endDateUTC <> Structures.VoidValue.VoidInteger Then
                Dim utcTime As New DateTime(Me._endDateUTC, DateTimeKind.Utc)
                localtime = utcTime.ToLocalTime()
            End If

            Return localtime
        End Get
    End Property

    ''' <summary>
    ''' Changing this id does not clear _additionTemplate. Once AdditionTemplate has been read, it
    ''' keeps returning the template loaded for the earlier id.
    ''' </summary>
    Public Property AdditionTemplateId() As Int32
        Get
            Return Me._additionTemplateId
        End Get
        Set(ByVal Value As Int32)
            If Not Value = Me._additionTemplateId AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                Me._additionTemplateId = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same as AdditionTemplateId: the cached DeletionTemplate is not cleared when this id changes.
    ''' </summary>
    Public Property DeletionTemplateId() As Int32
        Get
            Return Me._deletionTemplateId
        End Get
        Set(ByVal Value As Int32)
            If Not Value = Me._deletionTemplateId AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                Me._deletionTemplateId = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets a collection of Account Roles that are allowed to access the Extra Feature.
    ''' </summary>
    ''' <value>An <see cref="AccountRoleCollection">AccountRoleCollection</see> object.</value>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property Roles() As AccountRoleCollection
        Get
            ' The first access creates the collection and has the engine fill it for this feature
            ' id. Later accesses call Clean on the cached collection instead of reloading.
            ' AllowAccountRole, DenyAccountRole and the IsAvailableToAllRoles setter update this
            ' cached collection after their engine calls succeed.
            If Me._accountRoles Is Nothing Then
                Me._accountRoles = New AccountRoleCollection
                ExtraFeatureEngine.GetAccountRoles(Me._extraFeatureId, Me._accountRoles)
            Else
                Me._accountRoles.Clean()
            End If

            Return Me._accountRoles
        End Get
    End Property

#End Region

#Region " Property Overrides "

    ''' <summary>
    ''' The id as text, so an unsaved instance has the key "-1" until Save assigns the stored id.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return Me._extraFeatureId.ToString
        End Get
    End Property

#End Region

#Region " Logical Properties "

    ''' <summary>
    ''' Returns a new collection on each call, holding only the installed limits from GetLimits.
    ''' Adding to or removing from it leaves the cached _limits untouched, although the limit
    ''' objects themselves are shared.
    ''' </summary>
    Public ReadOnly Property Limits() As ExtraFeatureLimitCollection
        Get
            Dim r As New ExtraFeatureLimitCollection

            For Each l As ExtraFeatureLimit In Me.GetLimits
                If l.IsInstalled Then
                    r.Add(l)
                End If
            Next

            Return r
        End Get
    End Property

    ''' <summary>
    ''' Gets the assigned Master Plan.
    ''' </summary>
    ''' <value>A <see cref="Plan">Plan</see> object.</value>
    ''' <remarks>
    ''' </remarks>
    Friend ReadOnly Property ParentPlan() As Plan
        Get
            ' The cache is tested for Nothing. If the engine call leaves _plan as Nothing, every
            ' later read repeats the call.
            If Me._plan Is Nothing Then
                PlanEngine.GetPlan(Me._planId, Me._plan)
            End If

            Return Me._plan
        End Get
    End Property

    ''' <summary>
    ''' Gets the parent instance of a <see cref="PlanTemplate">PlanTemplate</see> object.
    ''' </summary>
    ''' <value>A <see cref="PlanTemplate">PlanTemplate</see> object reference.</value>
    ''' <remarks>
    ''' If the Extra Feature was instantiated from a Master Plan Template, the parent would be a 
    ''' Master Plan Template. If it was instantiated from a Customer Plan Template, the parent
    ''' would be a Customer Plan Template.
    ''' </remarks>
    Friend ReadOnly Property ParentPlanTemplate() As PlanTemplate
        Get
            ' A feature with no template id of its own borrows its plan's template, which needs
            ' ParentPlan to resolve. Otherwise the template is loaded by id. The result is reused
            ' once it is not Nothing.
            If Me._planTemplate Is Nothing Then
                If Me._planTemplateId = Structures.VoidValue.VoidInteger Then
                    Me._planTemplate = Me.ParentPlan.ParentTemplate
                Else
                    PlanTemplateEngine.GetPlanTemplate(Me._planTemplateId, Me._planTemplate)
                End If
            End If

            Return Me._planTemplate
        End Get
    End Property

    Public ReadOnly Property AdditionTemplate() As NotificationTemplate
        Get
            ' Loaded on first read through the notification template engine singleton, using the
            ' template id held at that moment.
            If Me._additionTemplate Is Nothing Then
                NotificationTemplateEngine.GetInstance.GetNotificationTemplate(Me._additionTemplateId, Me._additionTemplate)
            End If

            Return Me._additionTemplate
        End Get
    End Property

    ''' <summary>
    ''' Not cached itself; each read goes through ParentPlanTemplate or ParentPlan, which are
    ''' cached. Availability, CreateTemplate and Copy use it, as do the ownership checks in
    ''' AllowAccountRole and DenyAccountRole.
    ''' </summary>
    Public ReadOnly Property ParentAccount() As Account
        Get
            Dim result As Account = Nothing
            'If the Extra Feature was instantiated from a Master Plan Template, the parent would be a 
            '      Master Plan Template. If it was instantiated from a Customer Plan Template, the parent 
            '      would be a Customer Plan Template.
            If Me._planId = Structures.VoidValue.VoidInteger Then
                'Extra Feature was instantiated from a Plan Template
                result = Me.ParentPlanTemplate.ParentAccount
            Else
                'Extra Feature was instantiated from a Plan
                result = Me.ParentPlan.ParentAccount
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property DeletionTemplate() As NotificationTemplate
        Get
            ' Loaded on first read by the deletion template id held at that moment, like
            ' AdditionTemplate.
            If Me._deletionTemplate Is Nothing Then
                NotificationTemplateEngine.GetInstance.GetNotificationTemplate(Me._deletionTemplateId, Me._deletionTemplate)
            End If

            Return Me._deletionTemplate
        End Get
    End Property

    ''' <summary>
    ''' On first call, loads every limit of this feature together with the master template id of the
    ''' parent plan template. ParentPlanTemplate and its MasterTemplate must therefore resolve.
    ''' Later calls call Clean on the cache instead of reloading. AddLimit appends to this instance
    ''' and Delete drains it, so all limit changes in this class go through one shared collection.
    ''' </summary>
    Friend Function GetLimits() As ExtraFeatureLimitCollection
        If Me._limits Is Nothing Then
            Me._limits = New ExtraFeatureLimitCollection
            ExtraFeatureLimitEngine.GetLimits(Me._extraFeatureId, Me.ParentPlanTemplate.MasterTemplate.PlanTemplateId, Me._limits)
        Else
            Me._limits.Clean()
        End If

        Return Me._limits
    End Function

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Grants one account role access to the feature and always answers with a Result. Exceptions
    ''' inside the try block are logged and turned into a Generic failure, with the stack trace in
    ''' AdvancedErrors. Demo logins are refused before any permission check.
    ''' </summary>
    Public Function AllowAccountRole(ByRef AccountRoleRef As AccountRole) As Result
        Dim r As New Result
        Dim InnerResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", _
                  String.Format("Attempting to permit Account Role Id {0} to access Extra Feature Id {1}.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", _
                      "The current Login is for Demonstration only. An Account Role cannot be granted access to " & _
                      "an Extra Feature")
            ' Every demo refusal in this class uses response code 5 in the Generic group.
            r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            ' Access needs UpdateExtraFeature plus one of three conditions. The current login's
            ' account has no parent, or the login belongs to the account owning this feature, or
            ' the owning account's id appears among the customers of the login's parent account.
            ' OrElse stops at the first true clause, so ParentAccount is resolved only for logins
            ' whose account has a parent. This check runs outside the try block, so an exception
            ' while resolving the parent reaches the caller.
            If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") AndAlso _
                (Not SystemSetting.CurrentLogin.ParentAccount.HasParent OrElse _
                 SystemSetting.CurrentLogin.AccountId = Me.ParentAccount.AccountId OrElse _
                 SystemSetting.CurrentLogin.ParentAccount.Customers.Contains(Me.ParentAccount.AccountId.ToString)) Then

                Try
                    ' A role already in the cached Roles, matched by name, yields success without
                    ' an engine call. Granting the same role twice returns the same success and
                    ' makes no second store write.
                    If Me.Roles.Contains(AccountRoleRef.Name) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", _
                                  String.Format("The Account Role Id {0} is already permitted to access Extra Feature Id {1}.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))
                        r.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", _
                                      String.Format("accountrolename={0}|extrafeaturename={1}", AccountRoleRef.Name, Me._name))
                    Else
                        ' The store is written first, and the cached Roles is extended only after
                        ' the engine reports success. A failed grant therefore leaves cache and
                        ' store unchanged.
                        InnerResult = ExtraFeatureEngine.AddAccountRole(Me._extraFeatureId, AccountRoleRef.AccountRoleId)

                        If InnerResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", _
                                      String.Format("The Account Role Id {0} has been permitted to access Extra Feature Id {1}.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))
                            r.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", _
                                          String.Format("accountrolename={0}|extrafeaturename={1}", AccountRoleRef.Name, Me._name))
                            Me.Roles.Add(AccountRoleRef)
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", _
                                      String.Format("Failed to grant Account Role Id {0} permission to access Extra Feature Id {1}.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))
                            ' The engine's own Result is attached as a child so the caller can see
                            ' the underlying reason alongside this method's message.
                            r.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                          String.Format("accountrolename={0}|extrafeaturename={1}", AccountRoleRef.Name, Me._name))
                            r.AppendChild(InnerResult)
                        End If
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", _
                              String.Format("The exception {0} occurred while attempting to permit an Account Role access to an Extra Feature.", ex.Message))
                    r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ' Only the stack trace goes into AdvancedErrors; the exception message reaches
                    ' the log alone.
                    r.AdvancedErrors = String.Format("The following exception occurred while attempting to permit an Account Role access to an Extra Feature: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AllowAccountRole", _
                          String.Format("The Account Id: {0} has insufficient permissions to allow access to an Account Role to the Extra Feature.", SystemSetting.CurrentLogin.AccountId))
                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return r
    End Function

    ''' <summary>
    ''' Counterpart of AllowAccountRole, with the same demo gate, permission gate and ownership
    ''' rule. It refuses outright when the feature is open to all roles, because the
    ''' IsAvailableToAllRoles setter has already removed the per-role links in that state. A role
    ''' that is not assigned counts as already denied.
    ''' </summary>
    Public Function DenyAccountRole(ByRef AccountRoleRef As AccountRole) As Result
        Dim r As New Result
        Dim InnerResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", _
                  String.Format("Attempting to deny Account Role Id {0} to access Extra Feature Id {1}.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", _
                      "The current Login is for Demonstration only. An Account Role cannot be granted access to " & _
                      "an Extra Feature.")
            r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") AndAlso _
                (Not SystemSetting.CurrentLogin.ParentAccount.HasParent OrElse _
                 SystemSetting.CurrentLogin.AccountId = Me.ParentAccount.AccountId OrElse _
            SystemSetting.CurrentLogin.ParentAccount.Customers.Contains(Me.ParentAccount.AccountId.ToString)) Then

                Try
                    If Me._isAvailableToAllRoles Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", _
                                  String.Format("The Account Role Id {0} cannot be denied access to Extra Feature Id {1} as the Extra Feature is available to all Account Roles.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))
                        r.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                      String.Format("accountrolename={0}|extrafeaturename={1}", AccountRoleRef.Name, Me._name))
                    Else
                        ' The engine is called only for a role present in the cached collection,
                        ' looked up by the role's Key. The cache entry is removed only after the
                        ' engine succeeds.
                        If Me.Roles.Contains(AccountRoleRef.Key) Then
                            InnerResult = ExtraFeatureEngine.RemoveAccountRole(Me._extraFeatureId, AccountRoleRef.AccountRoleId)

                            If InnerResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", _
                                          String.Format("Successfully removed Account Role Id {0} from Extra Feature Id {1}.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))
                                r.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", _
                                              String.Format("accountrolename={0}|extrafeaturename={1}", AccountRoleRef.Name, Me._name))
                                Me.Roles.Remove(AccountRoleRef)
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", _
                                          String.Format("Failed to remove Account Role Id {0} from Extra Feature Id {1}.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))
                                r.SetResponse(ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                              String.Format("accountrolename={0}|extrafeaturename={1}", AccountRoleRef.Name, Me._name))
                                r.AppendChild(InnerResult)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", _
                                      String.Format("The Account Role Id {0} is not assigned to Extra Feature Id {1}.", AccountRoleRef.AccountRoleId, Me._extraFeatureId))
                            ' A role that was never assigned returns the same success code and
                            ' message as an actual removal. The status alone does not tell the two
                            ' apart.
                            r.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", _
                                          String.Format("accountrolename={0}|extrafeaturename={1}", AccountRoleRef.Name, Me._name))
                        End If

                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", _
                              String.Format("The exception {0} occurred while attempting to deny an Account Role access to an Extra Feature.", ex.Message))
                    r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    r.AdvancedErrors = String.Format("The following exception occurred while attempting to permit an Account Role access to an Extra Feature: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DenyAccountRole", _
                          String.Format("The Account Id: {0} has insufficient permissions to deny access to an Account Role to the Extra Feature.", SystemSetting.CurrentLogin.AccountId))
                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return r
    End Function

    ''' <summary>
    ''' Adds a Limit to the Extra Feature.
    ''' </summary>
    ''' <param name="LimitRef">A <see cref="Limit">Limit</see> object.</param>
    ''' <param name="Quantity">The maximum number of times the Limit can be utilised.</param>
    ''' <returns>A <see cref="Result">Result</see> object.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function AddLimit(ByRef LimitRef As Limit, ByVal Quantity As Int64) As Result
        ' Bounded form: IsUnlimited is False and the quantity passes through unchanged. Zero and
        ' negative values are not checked here.
        Return Me.AddLimit(LimitRef, False, Quantity)
    End Function

    ''' <summary>
    ''' Adds a Limit to the Extra Feature.
    ''' </summary>
    ''' <param name="LimitRef">A <see cref="Limit">Limit</see> object.</param>
    ''' <param name="IsUnlimited">Has the Limit been set to unlimited?</param>
    ''' <returns>A <see cref="Result">Result</see> object.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function AddLimit(ByRef LimitRef As Limit, ByVal IsUnlimited As Boolean) As Result
        ' Unlimited form: the quantity slot receives the VoidInteger sentinel instead of a count.
        ' Passing False therefore creates a bounded limit whose quantity is the sentinel.
        Return Me.AddLimit(LimitRef, IsUnlimited, Structures.VoidValue.VoidInteger)
    End Function

    ''' <summary>
    ''' Shared body of both public AddLimit overloads. Only the demo gate applies before the work
    ''' starts. Duplicates are detected against the full cached limit list, installed or not. On
    ''' success, the new ExtraFeatureLimit produced by the engine through elim is appended to that
    ''' cache. Exceptions become a Generic failure Result.
    ''' </summary>
    Private Function AddLimit(ByRef LimitRef As Limit, ByVal IsUnlimited As Boolean, ByVal Quantity As Long) As Result
        Dim r As New Result
        Dim InnerResult As Result = Nothing
        Dim elim As ExtraFeatureLimit = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddLimit", _
                  String.Format("Attempting to add the Limit {0} to the Extra Feature Id {1}.", LimitRef.Name, Me.ExtraFeatureId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddLimit", _
                      "The current Login is for Demonstration only. An Extra Feature Limit cannot be added.")
            r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else

            Try
                With Me.GetLimits()
                    ' The lookup string joins five parts with "|": limit name, upper-cased
                    ' provider GUID, provider type code, online service type code and this
                    ' feature's id. For a limit named Disk on feature 12 it starts "Disk|" and
                    ' ends "|12". A limit with the same name under a different provider or service
                    ' type is therefore not a duplicate.
                    If .Contains(LimitRef.Name & "|" & LimitRef.ProviderGuid.ToString.ToUpper & "|" & LimitRef.ProviderType.Code & "|" & LimitRef.OnlineServiceType.Code & "|" & Me.ExtraFeatureId) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddLimit", _
                                  String.Format("An attempt was made to add a duplicate Limit to Extra Feature (Extra Feature Id: {0})", Me._extraFeatureId))
                        r.SetResponse(ResponseStatus.Failure, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                      String.Format("limitname={0}|extrafeaturename={1}", LimitRef.Name, Me.Name))
                    Else
                        InnerResult = ExtraFeatureLimitEngine.Create(Me._extraFeatureId, IsUnlimited, Quantity, LimitRef, elim)

                        If InnerResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddLimit", _
                                      String.Format("Successfully added Limit {0} to Extra Feature Id {1}.", LimitRef.Name, Me._extraFeatureId))
                            r.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", _
                                          String.Format("limitname={0}|extrafeaturename={1}", LimitRef.Name, Me.Name))
                            ' Me.GetLimits returns the same cached instance used by the With
                            ' block. The new limit is visible to later duplicate checks, to Limits
                            ' when installed, and to Delete, all without a reload.
                            Me.GetLimits.Add(elim)
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddLimit", _
                                      String.Format("Failed to add Limit {0} to Extra Feature Id {1}.", LimitRef.Name, Me._extraFeatureId))
                            r.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                          String.Format("limitname={0}|extrafeaturename={1}", LimitRef.Name, Me.Name))
                            r.AppendChild(InnerResult)
                        End If
                    End If

                End With

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddLimit", _
                          String.Format("The exception {0} occurred while attempting to add a Limit to the Extra Feature.", ex.Message))
                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                r.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Limit to the Extra Feature: {0}.", ex.StackTrace)
            End Try

        End If

        Return r
    End Function

    ''' <summary>
    ''' Creates a Notification Template for the Extra Feature.
    ''' </summary>
    ''' <param name="NotifyOnAddition">Should a notification be sent when the item is added?</param>
    ''' <param name="InternalMessage">Internal notification message.</param>
    ''' <param name="InternalSubject">Internal subject line.</param>
    ''' <param name="SendInternal">Should the internal message be sent?</param>
    ''' <param name="Enabled">Is the Notification Template enabled?</param>
    ''' <param name="PluginGuid">Plugin Guid.</param>
    ''' <param name="DeliveryParametersRef">A reference to a
    '''     <see cref="InitializationParameterCollection">InitializationParameterCollection</see> object.</param>
    ''' <returns>A <see cref="Result">Result</see> object.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function CreateTemplate(ByVal NotifyOnAddition As Boolean, _
                                   ByVal InternalMessage As String, _
                                   ByVal InternalSubject As String, _
                                   ByVal SendInternal As Boolean, _
                                   ByVal Enabled As Boolean, _
                                   ByVal PluginGuid As Guid, _
                                   ByRef DeliveryParametersRef As InitializationParameterCollection) As Result
        ' Creates a notification template, then attaches the plugin's delivery parameters to it as
        ' message properties. On full success it returns the new template id through SetInteger.
        ' It does not assign that id to AdditionTemplateId or DeletionTemplateId; the caller does
        ' that.
        Dim r As New Result
        Dim InnerResult As Result = Nothing
        Dim Good As Boolean = True
        Dim CurrentPlugin As NotificationPlugin = Nothing
        Dim Template As NotificationTemplate = Nothing
        Dim Parameter As InitializationParameter = Nothing
        Dim Property_ As MessageProperty = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                  String.Format("Attempting to create a Notification Template for Extra Feature Id {0}.", Me._extraFeatureId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                      "The current Login is for Demonstration only. An Extra Feature Template cannot be created.")
            r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then

                Try
                    ' Resolved from the system-wide plugin list. The check that follows only tests
                    ' whether the owning account has a plugin configured for the same GUID.
                    CurrentPlugin = SystemSetting.AvailablePlugins.Item(PluginGuid)

                    If Me.ParentAccount.MessagePlugin(PluginGuid) Is Nothing Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                                  String.Format("The Notification Plugin Guid {0} has not been configured for the Account Id {1}.", PluginGuid, Me.ParentAccount.AccountId))
                        r.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                    String.Format("accountname={0}", Me.ParentAccount.Name))
                    Else
                        'Create Notification Template.
                        InnerResult = NotificationTemplateEngine.GetInstance.Create(InternalSubject, InternalMessage, SendInternal, Enabled, Template)

                        ' The parameter loop runs only after the template exists, because each
                        ' message property needs Template.TemplateId.
                        If InnerResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                                      "Successfully created Notification Template. Assigning delivery parameters.")

                            'Assign delivery parameters, provided the above command is successful.
                            For Each InitialisationParamater As InitializationParameter In CurrentPlugin.Notification.DeliveryParameters
                                ' The loop walks the plugin's declared delivery parameters, not
                                ' the caller's collection, so extra entries from the caller are
                                ' ignored. A required parameter missing from the caller fails the
                                ' whole call and stops the loop. A missing optional one is
                                ' skipped. A supplied one becomes a message property tied to the
                                ' new template and the plugin.
                                Parameter = DeliveryParametersRef.Entry(InitialisationParamater.Name)

                                If InitialisationParamater.IsRequired And Parameter Is Nothing Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                                              String.Format("The required delivery parameter {0} was not provided.", InitialisationParamater.Name))
                                    r.SetResponse(ResponseStatus.Failure, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                                  String.Format("extrafeaturename={0}|parametername={1}", Me._name, InitialisationParamater.Name))
                                    Good = False
                                    Exit For
                                ElseIf Parameter IsNot Nothing Then
                                    ' Property_ is reused on each pass; the engine fills it for
                                    ' the current parameter before it is added to the template's
                                    ' MessageProperties.
                                    InnerResult = MessagePropertyEngine.GetInstance.Create(Parameter.Name, PluginGuid, Template.TemplateId, Parameter.Value, Property_)

                                    If InnerResult.Status = ResponseStatus.Success Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                                                  String.Format("The delivery parameter {0} has been successfully created.", InitialisationParamater.Name))
                                        Template.MessageProperties.Add(Property_)
                                    Else
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                                                  String.Format("Failed to create the delivery parameter {0}.", InitialisationParamater.Name))
                                        r.AppendChild(InnerResult)
                                        Good = False
                                        Exit For
                                    End If
                                End If
                            Next

                            ' Good stays True only when the loop ends with no missing required
                            ' parameter and no failed property. A plugin that declares no delivery
                            ' parameters goes straight to success.
                            If Good Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                                          String.Format("Successfully created Notification Template Id {0} for Extra Feature Id {1}.", Template.TemplateId, Me._extraFeatureId))
                                r.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", String.Format("extrafeaturename={0}", Me._name))
                                r.SetInteger(Template.TemplateId)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                                      String.Format("Failed to create the Notification Template for Extra Feature Id {0}.", Me._extraFeatureId))
                            ' Template creation failures use code 13 and attach the engine's
                            ' Result. Plugin configuration failures use code 6 and missing
                            ' parameters use code 12, without a child Result.
                            r.SetResponse(ResponseStatus.Failure, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                          String.Format("extrafeaturename={0}", Me._name))
                            r.AppendChild(InnerResult)
                        End If
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                              String.Format("The exception {0} occurred while attempting to create a Notification Template for an Extra Feature.", ex.Message))
                    r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    r.AdvancedErrors = String.Format("The following exception occurred while attempting to remove a create a Notification Template for an Extra Feature: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTemplate", _
                          String.Format("The Account Id: {0} has insufficient permissions to create a Notification Template for an Extra Feature.", SystemSetting.CurrentLogin.AccountId))
                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return r
    End Function

    ''' <summary>
    ''' Copy into a plan template; the plan argument is passed as Nothing.
    ''' </summary>
    Public Overloads Function Copy(ByVal Name As String, ByRef PlanTemplateRef As PlanTemplate) As Result
        Return Me.Copy(Name, PlanTemplateRef, Nothing)
    End Function

    ''' <summary>
    ''' Copy into a plan; the plan template argument is passed as Nothing.
    ''' </summary>
    Public Overloads Function Copy(ByVal Name As String, ByRef PlanRef As Plan) As Result
        Return Me.Copy(Name, Nothing, PlanRef)
    End Function

    ''' <summary>
    ''' Creates a new extra feature under the target, with the given name and this feature's other
    ''' settings. It then copies role grants, all limits and, when billing is enabled for this
    ''' feature's account, all costs. Each stage runs only if the last Result of the previous stage
    ''' succeeded, and the first failure stops the chain. The PlanTemplateRef slot decides the
    ''' target: when it is Nothing, PlanRef is used.
    ''' </summary>
    Public Overloads Function Copy(ByVal Name As String, ByRef PlanTemplateRef As PlanTemplate, ByRef PlanRef As Plan) As Result
        Dim r As New Result
        Dim InnerResult As Result = Nothing
        Dim ef As ExtraFeature = Nothing
        Dim PlanTemplateId As Int32 = Structures.VoidValue.VoidInteger
        Dim PlanId As Int32 = Structures.VoidValue.VoidInteger
        Dim AccountRole As AccountRole = Nothing
        Dim limit As ExtraFeatureLimit = Nothing
        Dim limitObj As ExtraFeatureLimit = Nothing
        Dim cost As SOLTAVIK.Helm.Core.Billing.ExtraFeatureCost = Nothing

        ' Exactly one of the two ids moves off the sentinel. A plan target leaves PlanTemplateId
        ' at VoidInteger and a template target leaves PlanId there, which later decides how the
        ' new feature resolves ParentAccount and ParentPlanTemplate.
        If PlanTemplateRef Is Nothing Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                      String.Format("Attempting to copy Extra Feature Id {0} to Plan Id {1}.", Me.Key, PlanRef.PlanId))
            PlanId = PlanRef.PlanId
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                      String.Format("Attempting to copy Extra Feature Id {0} to Plan Template Id {1}.", Me.Key, PlanTemplateRef.PlanTemplateId))
            PlanTemplateId = PlanTemplateRef.PlanTemplateId
        End If

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                        "The current Login is for Demonstration only. An Extra Feature cannot be copied.")
            r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            ' Copy checks CreateExtraFeature rather than UpdateExtraFeature. The role grants made
            ' later still need UpdateExtraFeature.
            If PermissionEngine.GetInstance.CheckPermission("CreateExtraFeature") Then

                Try
                    ' StartDateUTC.Ticks and EndDateTicks pass raw ticks, so an open-ended source
                    ' stays open-ended. Description, availability flags and both notification
                    ' template ids are reused from the source; only the name comes from the
                    ' caller.
                    InnerResult = ExtraFeatureEngine.Create(PlanId, PlanTemplateId, Name, Me.Description, Me.IsAvailable, Me.StartDateUTC.Ticks, Me.EndDateTicks, Me.IsAvailableToAllRoles, Me.AdditionTemplateId, Me.DeletionTemplateId, ef)

                    If InnerResult.Status = ResponseStatus.Success Then
                        ' Roles are copied only from a restricted source. Each grant goes through
                        ' ef.AllowAccountRole, so the demo, permission and ownership checks run
                        ' again against the new feature's parent account.
                        If Not Me.IsAvailableToAllRoles Then
                            For Each AccountRole In Me.Roles
                                InnerResult = ef.AllowAccountRole(AccountRole)

                                If InnerResult.Status = ResponseStatus.Failure Then
                                    r.AppendChild(InnerResult)
                                    Exit For
                                End If
                            Next
                        End If

                        ' When no role was copied, InnerResult still holds the Create success, so
                        ' an empty role list does not block the limit stage. After a finished loop
                        ' it holds the last grant's Result. Example: if the second of three grants
                        ' fails, the loop exits with a Failure, limits and costs are skipped, and
                        ' the method returns failure 18.
                        If InnerResult.Status = ResponseStatus.Success Then
                            ' GetLimits includes uninstalled limits, so every limit is copied, not
                            ' only those Limits shows. Each source limit is passed as the Limit
                            ' argument together with its own IsUnlimited and Quantity. limitObj is
                            ' overwritten on each pass and not kept.
                            For Each limit In Me.GetLimits
                                InnerResult = ExtraFeatureLimitEngine.Create(ef.ExtraFeatureId, limit.IsUnlimited, limit.Quantity, limit, limitObj)

                                If InnerResult.Status = ResponseStatus.Failure Then
                                    r.AppendChild(InnerResult)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Billing is tested on the source's parent account. Costs are recreated
                        ' one field at a time on the new feature's billing object, including
                        ' recurrence, fees, availability dates and the availability flag.
                        If InnerResult.Status = ResponseStatus.Success AndAlso Me.ParentAccount.Billing.IsBillingEnabled Then
                            For Each cost In Me.Billing.ExtraFeatureCosts
                                InnerResult = ef.Billing.CreateExtraFeatureCost(cost.Recurrence, cost.RecurrenceType, cost.SetupFee, cost.RecurringFee, cost.AvailableStartDateTicks, cost.AvailableEndDateTicks, cost.IsAvailable)

                                If InnerResult.Status = ResponseStatus.Failure Then
                                    r.AppendChild(InnerResult)
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' A failure from the initial engine Create is reported as failure 18 without a
                    ' child Result. Failures in the later stages were already attached inside
                    ' their loops.
                    If InnerResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                                  String.Format("Successfully created a copy of Extra Feature Id {0} as Extra Feature Id {1}.", Me._extraFeatureId, ef.ExtraFeatureId))
                        r.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", _
                                      String.Format("extrafeaturename={0}", Me._name))
                        ' The new feature's id is returned in the Result's integer slot only when
                        ' every stage succeeded.
                        r.SetInteger(ef.ExtraFeatureId)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                                  String.Format("Failed to create a copy of Extra Feature Id {0}.", Me._extraFeatureId))
                        r.SetResponse(ResponseStatus.Failure, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                      String.Format("extrafeaturename={0}", Me._name))
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                              String.Format("The exception {0} occurred while attempting to create a copy of an Extra Feature.", ex.Message))
                    r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    r.AdvancedErrors = String.Format("The following exception occurred while attempting to create a copy of an Extra Feature: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Copy", _
                          String.Format("The Account Id: {0} has insufficient permissions to create a copy of an Extra Feature.", SystemSetting.CurrentLogin.AccountId))
                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return r
    End Function

    ''' <summary>
    ''' Saves the object.
    ''' </summary>
    ''' <returns>A <see cref="Result">Result</see> object.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Save() As Result
        ' The base save runs first, and its Result object is the one returned, overwritten with
        ' this class's response.
        Dim r As Result = Nothing
        Dim InnerResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                  String.Format("Attempting to save the Extra Feature Id {0}.", Me._extraFeatureId))
        r = MyBase.Save()

        ' The rest runs only when the runtime type is exactly ExtraFeature; a derived type gets
        ' the base Result back unchanged.
        If r.Status = ResponseStatus.Success AndAlso Me.GetType Is GetType(ExtraFeature) Then

            If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                ' An unchanged existing object returns success without a store call. A new object
                ' is saved even if no setter ran.
                If Me.IsDirty OrElse Me.IsNew Then

                    Try
                        ' When an end date is set, start must be strictly earlier than the stored
                        ' end ticks, so equal values are rejected as well. Raw tick counts are compared.
                        If Me._endDateUTC <> Structures.VoidValue.VoidInteger AndAlso Me._startDateUTC >= Me._endDateUTC Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                      String.Format("Unable to save the Extra Feature Id {0} as the Start and End Dates are invalid.", Me._extraFeatureId))
                            r.SetResponse(ResponseStatus.Failure, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError")
                        Else
                            ' The modification time is stamped before the engine save, so the
                            ' in-memory stamp is updated even if the save then fails.
                            Me.LastModifiedDateUTC = DateTime.UtcNow
                            InnerResult = ExtraFeatureEngine.Save(Me)

                            If InnerResult.Status = ResponseStatus.Success Then
                                ' The engine returns the stored id in the Result's integer slot.
                                ' For a new feature this replaces -1, which also changes Key and
                                ' the id used by lazy loads that have not run yet.
                                Me._extraFeatureId = InnerResult.GetInteger
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                          String.Format("Successfully saved Extra Feature Id {0}.", Me._extraFeatureId))
                                r.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess")
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                          String.Format("Failed to save Extra Feature Id {0}.", Me._extraFeatureId))
                                r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError")
                                r.AppendChild(InnerResult)
                            End If
                        End If

                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                  String.Format("The exception {0} occurred while attempting to save the Extra Feature.", ex.Message))
                        r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        r.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Extra Feature: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              String.Format("No data has changed for Extra Feature Id {0}. A save is not required.", Me._extraFeatureId))
                    ' No engine call is made, yet the same success code as a real save is
                    ' returned.
                    r.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          String.Format("The Account Id: {0} has insufficient permissions to save an Extra Feature.", SystemSetting.CurrentLogin.AccountId))
                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

        End If

        Return r
    End Function

    ''' <summary>
    ''' Deletes the object.
    ''' </summary>
    ''' <returns>A <see cref="Result">Result</see> object.</returns>
    ''' <remarks>
    ''' In order for an Extra Feature to be deleted, it must not be assigned to a Package.
    ''' </remarks>
    Public Overrides Function Delete() As Result
        ' Removes the feature only when no package in its plan or plan template refers to it.
        ' Dependants go first in a fixed order: billing, then limits, then role links, and the
        ' feature row last. The first failure stops the sequence, and the returned Result carries
        ' the failing inner Result.
        Dim r As Result = Nothing
        Dim InnerResult As Result = Nothing
        Dim [Continue] As Boolean = True

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                  String.Format("Attempting to delete the Extra Feature Id {0}.", Me._extraFeatureId))
        r = MyBase.Delete

        If r.Status = ResponseStatus.Success AndAlso Me.GetType Is GetType(ExtraFeature) Then

            ' Deletion checks DeleteExtraFeature. The role removals further down still pass
            ' through DenyAccountRole's UpdateExtraFeature check.
            If PermissionEngine.GetInstance.CheckPermission("DeleteExtraFeature") Then
                Dim efc As New PackageExtraFeatureCollection
                Dim hcf As New HelmCollectionFilter

                ' Matches package extra-feature entries whose ExtraFeatureId equals this feature's
                ' id as a string; efc receives the matches.
                hcf.Criteria.Add(New HelmCollectionFilterCriteria("ExtraFeatureId", FilterOperators.Equals, Me.ExtraFeatureId.ToString))

                ' The plan is tried first, and the template only when ParentPlan is Nothing. If
                ' both are Nothing, efc stays empty and deletion goes ahead.
                If Not Me.ParentPlan Is Nothing Then
                    Me.ParentPlan.Packages.ExtraFeatures.Filter(hcf, efc)
                ElseIf Not Me.ParentPlanTemplate Is Nothing Then
                    Me.ParentPlanTemplate.Packages.ExtraFeatures.Filter(hcf, efc)
                End If

                If efc.Count = 0 Then
                    ' Billing is removed before limits and roles. If it fails, none of the later
                    ' steps run and the feature row stays.
                    InnerResult = Me.Billing.Delete()

                    If InnerResult.Status = ResponseStatus.Failure Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                  String.Format("Failed to delete the Billing Settings for Extra Feature Id {0}.", Me._extraFeatureId))
                        [Continue] = False
                    End If

                    If [Continue] Then
                        ' Repeatedly deletes the first limit until GetLimits reports none. The
                        ' loop ends only if each successful Delete makes that limit drop out of
                        ' the collection GetLimits returns, which calls Clean on every access. A
                        ' failed delete clears Continue and leaves the loop.
                        While Not Me.GetLimits.Count = 0
                            InnerResult = Me.GetLimits.Item(0).Delete

                            If InnerResult.Status = ResponseStatus.Failure Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                          String.Format("Failed to remove the Limt {0} from Extra Feature Id {1}.", Me.GetLimits.Item(0).Name, Me._extraFeatureId))
                                [Continue] = False
                                Exit While
                            End If
                        End While
                    End If

                    If [Continue] Then
                        ' Role links are removed only for a restricted feature, because
                        ' DenyAccountRole refuses every role when the feature is open to all
                        ' roles. Each successful call removes the role from the cached Roles,
                        ' which shrinks the collection this loop tests.
                        If Not Me._isAvailableToAllRoles Then
                            While Not Me.Roles.Count = 0
                                InnerResult = Me.DenyAccountRole(Me.Roles.Item(0))

                                If InnerResult.Status = ResponseStatus.Failure Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                              String.Format("Failed to remove the Account Role Id {0} from Extra Feature Id {1}.", Me.Roles.Item(0).AccountRoleId, Me._extraFeatureId))
                                    [Continue] = False
                                    Exit While
                                End If
                            End While
                        End If
                    End If

                    If [Continue] Then
                        ' The feature row is deleted only after billing, limits and role links are
                        ' gone.
                        InnerResult = ExtraFeatureEngine.Delete(Me)

                        If InnerResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                      String.Format("Successfully deleted Extra Feature Id {0}.", Me._extraFeatureId))
                            r.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", String.Format("extrafeaturename={0}", Me._name))
                            ' IsDeleted is set only after the engine confirms the deletion. On any
                            ' earlier failure, dependants already removed stay removed.
                            Me.IsDeleted = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                      String.Format("Failed to delete Extra Feature Id {0}.", Me._extraFeatureId))
                            r.SetResponse(ResponseStatus.Failure, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", String.Format("extrafeaturename={0}", Me._name))
                            r.AppendChild(InnerResult)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                  String.Format("Failed to delete Extra Feature Id {0}.", Me._extraFeatureId))
                        r.SetResponse(ResponseStatus.Failure, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", String.Format("extrafeaturename={0}", Me._name))
                        ' InnerResult here is the Result of whichever step failed: billing, a
                        ' limit or a role removal.
                        r.AppendChild(InnerResult)
                    End If
                Else
                    ' Both branches give the same failure with the package count. efc can only be
                    ' non-empty after one of the parents resolved and its packages were filtered.
                    If Not Me.ParentPlan Is Nothing Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                  String.Format("Unable to delete Extra Feature Id {0} as it is assigned to {1} Packages.", Me._extraFeatureId, efc.Count))
                        r.SetResponse(ResponseStatus.Failure, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                      String.Format("extrafeaturename={0}|packagecount={1}", Me._name, efc.Count))
                    ElseIf Not Me.ParentPlanTemplate Is Nothing Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                  String.Format("Unable to delete Extra Feature Id {0} as it is assigned to {1} Packages.", Me._extraFeatureId, efc.Count))
                        r.SetResponse(ResponseStatus.Failure, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", _
                                      String.Format("extrafeaturename={0}|packagecount={1}", Me._name, efc.Count))
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                          String.Format("The Account Id: {0} has insufficient permissions to delete an Extra Feature.", SystemSetting.CurrentLogin.AccountId))
                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

        End If

        Return r
    End Function

#End Region

End Class
