' Represents one resource assigned to a plan template, keyed by plan template id and resource id,
' and extends the shared assigned-resource base with flags for static IPs, primary status and
' bandwidth and disk-space collection. Setters and operations check permissions through the
' permission engine before changing anything. Save and Delete run the base class step first and
' continue only if it succeeds. The parent template is loaded lazily and cached, and DnsTemplates,
' Limits and SetPrimaryResource all read from it. Install hands the real work to a Service chosen
' by the online service engine.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics


Public NotInheritable Class PlanTemplateResource
    Inherits SOLTAVIK.Helm.Core.AssignedResource

#Region "Private"
    ''' <summary>
    ''' Source name passed to every Log call so entries can be traced to this class.
    ''' </summary>
    Private Const ClassName As String = "PlanTemplateResource"
    ''' <summary>
    ''' Id of the owning plan template; it forms the first half of Key and is used to load
    ''' ParentTemplate.
    ''' </summary>
    Private _planTemplateId As Int32

    Private _allowStaticIps As Boolean
    Private _isPrimary As Boolean
    Private _isBandwidthCollected As Boolean
    Private _isDiskspaceCollected As Boolean

    ''' <summary>
    ''' Cache for ParentTemplate; stays Nothing until first read, then is reused for the life of the
    ''' object.
    ''' </summary>
    Private _template As PlanTemplate = Nothing
#End Region

#Region "Public"
    Public ReadOnly Property PlanTemplateId() As Int32
        Get
            Return _planTemplateId
        End Get
    End Property

    ''' <summary>
    ''' The setter only applies a value that differs from the current one, and only if the login has
    ''' "UpdatePlan"; otherwise the call is silently ignored and IsDirty stays unchanged.
    ''' </summary>
    Public Property AllowStaticIPs() As Boolean
        Get
            Return _allowStaticIps
        End Get

        Set(ByVal Value As Boolean)
            If (Value <> _allowStaticIps AndAlso
                PermissionEngine.GetInstance().CheckPermission("UpdatePlan")) Then
                _allowStaticIps = Value
                IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property IsPrimary() As Boolean
        Get
            Return _isPrimary
        End Get
    End Property

    ''' <summary>
    ''' Loads the template through PlanTemplateEngine on first access and caches it in _template. If
    ''' the engine leaves it Nothing, the next read tries again.
    ''' </summary>
    Public ReadOnly Property ParentTemplate As PlanTemplate
        Get
            If _template Is Nothing Then
                PlanTemplateEngine.GetPlanTemplate(Me.PlanTemplateId, _template)
            End If

            Return _template
        End Get
    End Property

    ''' <summary>
    ''' Returns a new collection each call, holding only the parent template's DNS templates whose
    ''' ResourceId equals this resource's id; it is empty when the parent has no DNS templates.
    ''' </summary>
    Public ReadOnly Property DnsTemplates() As DnsTemplateCollection
        Get
            Dim dnsTemplatesRef As New DnsTemplateCollection

            ' Guards the Filter call, which needs a source collection.
            If (Not ParentTemplate.DnsTemplates Is Nothing) Then
                Dim filter As New HelmCollectionFilter()
                filter.Criteria.Add(New HelmCollectionFilterCriteria("ResourceId", FilterOperators.Equals, Me.ResourceId.ToString()))
                ParentTemplate.DnsTemplates.Filter(filter, dnsTemplatesRef)
            End If

            Return dnsTemplatesRef
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh list from the parent template's installed limits that apply to this resource;
    ''' uninstalled limits are skipped.
    ''' </summary>
    Public ReadOnly Property Limits() As PlanTemplateLimitCollection
        Get
            Dim limitsRef As New PlanTemplateLimitCollection

            Dim packageLimit As Boolean = False
            For Each planTemplateLimit As PlanTemplateLimit In ParentTemplate.GetLimits()
                If (planTemplateLimit.IsInstalled) Then
                    ' Provider type codes above 2000 are matched against the extensions of this
                    ' resource's services (e.g. code 2001); codes of 2000 or less are matched
                    ' directly against this resource.
                    If (planTemplateLimit.ProviderType.Code > 2000) Then
                        'package level limit
                        packageLimit = False
                        For Each serviceItem As Service In Me.Services
                            For Each extension As ServiceExtension In serviceItem.Extensions
                                ' A package limit needs the same provider guid, provider type code
                                ' and online service type code as an extension.
                                If (planTemplateLimit.ProviderGuid.CompareTo(extension.ProviderGuid) = 0 AndAlso
                                    planTemplateLimit.ProviderType.Code = extension.Type.Code AndAlso
                                    planTemplateLimit.OnlineServiceType.Code = extension.OnlineServiceType.Code) Then
                                    limitsRef.Add(planTemplateLimit)
                                    packageLimit = True
                                    Exit For
                                ElseIf (packageLimit) Then
                                    packageLimit = False
                                    Exit For
                                End If
                            Next

                            ' Stops scanning services after the first matching extension, so a
                            ' package limit is added at most once.
                            If (packageLimit) Then
                                Exit For
                            End If
                        Next
                    Else
                        'service level limit
                        If (planTemplateLimit.ProviderGuid.CompareTo(Me.ProviderGuid) = 0 AndAlso
                            planTemplateLimit.ProviderType.Code = Me.Type.Code AndAlso
                            planTemplateLimit.OnlineServiceType.Code = Me.OnlineServiceType.Code) Then
                            limitsRef.Add(planTemplateLimit)
                        End If
                    End If
                End If
            Next

            Return limitsRef
        End Get
    End Property

    Public Overrides Property IsBandwidthCollected() As Boolean
        Get
            Return _isBandwidthCollected
        End Get

        Set(ByVal Value As Boolean)
            If (Value <> _isBandwidthCollected AndAlso
               PermissionEngine.GetInstance().CheckPermission("UpdatePlan")) Then
                _isBandwidthCollected = Value
                IsDirty = True
            End If
        End Set
    End Property

    Public Overrides Property IsDiskspaceCollected() As Boolean
        Get
            Return _isDiskspaceCollected
        End Get

        Set(ByVal Value As Boolean)
            If (Value <> _isDiskspaceCollected AndAlso
               PermissionEngine.GetInstance().CheckPermission("UpdatePlan")) Then
                _isDiskspaceCollected = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Composite key "planTemplateId|resourceId", e.g. template 12 and resource 40 give "12|40";
    ''' PlanTemplateResourceCollection.Contains builds the same format to look items up.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _planTemplateId & "|" & ResourceId
        End Get
    End Property

    ''' <summary>
    ''' Setting True first demotes the first resource in the parent template already marked primary,
    ''' then marks this one, so one primary per template is kept. Setting False only clears this
    ''' resource.
    ''' </summary>
    Public Function SetPrimaryResource(ByVal IsPrimary As Boolean) As Result
        Dim resultRef As New Result
        Dim statusResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", String.Format("Attempting to set the Template Resource {0} as the Primary Resource.", Key))

        If (IsPrimary) Then
            ' Stops after the first primary found; if that is this resource, it is saved as
            ' non-primary and then set back to primary below.
            For Each primaryResource As PlanTemplateResource In ParentTemplate.Resources
                If (primaryResource.IsPrimary) Then
                    statusResult = primaryResource.SetIsPrimary(False)

                    If (statusResult.Status = ResponseStatus.Failure) Then
                        resultRef.AppendChild(statusResult)
                    End If

                    Exit For
                End If
            Next
        End If

        ' This resource is changed only if the demotion did not fail, so a failed demotion never
        ' leaves two primaries.
        If (resultRef.AllStatus = ResponseStatus.Success) Then
            statusResult = SetIsPrimary(IsPrimary)

            If (statusResult.Status = ResponseStatus.Failure) Then
                resultRef.AppendChild(statusResult)
            End If
        End If


        If (resultRef.AllStatus = ResponseStatus.Success) Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", String.Format("Successfully set the Plan Template Resource {0} to Primary.", Key))
            resultRef.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceSuccess")
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPrimaryResource", String.Format("Failed to set the Plan Template Resource {0} to Primary.", Key))
            resultRef.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
        End If

        Return resultRef
    End Function

    ''' <summary>
    ''' Marks the object dirty whenever the value changes or is True, so making a resource primary
    ''' always triggers a real save even if it already was primary. Always calls Save, which also
    ''' persists any other pending changes.
    ''' </summary>
    Private Function SetIsPrimary(ByVal IsPrimary As Boolean) As Result
        If (_isPrimary <> IsPrimary OrElse IsPrimary) Then
            _isPrimary = IsPrimary
            IsDirty = True
        End If

        Return Save()
    End Function

    ''' <summary>
    ''' Rejects demo logins first, then requires "UpdateOnlineService". Otherwise it asks the online
    ''' service engine to pick a Service for this resource and returns that service's Install result
    ''' unchanged.
    ''' </summary>
    Public Function Install(ByRef OnlineServiceRef As OnlineService, Optional ByVal BuildDnsZone As Boolean = True) As Result
        Dim resultRef As Result = Nothing
        Dim serviceRef As Service = Nothing

        Dim slotIds As New List(Of Int32)()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Attempting to assign the Plan Template Resource {0} to the Online Service Id {1}).", Key, OnlineServiceRef.OnlineServiceId))

        If (CoreEngine.GetInstance().IsCurrentLoginDemo) Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", "The current Login is for Demonstration only. The Plan Template Resource cannot be installed on a Domain.")

            resultRef = New Result

            resultRef.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            Return resultRef
        ElseIf (PermissionEngine.GetInstance().CheckPermission("UpdateOnlineService")) Then
            ' slotIds starts empty and is passed to the selection call; the other filter arguments
            ' are left as Nothing.
            serviceRef = OnlineServiceEngine.SelectService(Me, Nothing, Nothing, Nothing, slotIds)

            If (serviceRef Is Nothing) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Unable to assign a Service from Plan Template Resource {0}. The Domain cannot be installed.", Key))

                resultRef = New Result

                resultRef.SetResponse(ResponseStatus.Failure, 32, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")

                Return resultRef
            Else
                Return serviceRef.Install(OnlineServiceRef, BuildDnsZone)
            End If
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("The Account Id: {0} has insufficient permissions to assign a Plan Template Resource to a Domain.", SystemSetting.CurrentLogin.AccountId))

            resultRef = New Result

            resultRef.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return resultRef
    End Function

    ''' <summary>
    ''' The base save runs first; its Result object is reused, and its response is overwritten by
    ''' this class's outcome. This class's fields are written only when the base succeeded,
    ''' "UpdatePlanTemplate" is granted and the object is dirty or new.
    ''' </summary>
    Public Overrides Function Save() As Result
        Dim resultRef As Result = Nothing
        Dim statusResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Plan Template Resource (Plan Template Id {0}, Resource Id: {1}).", _planTemplateId, ResourceId))

        resultRef = MyBase.Save()

        If (resultRef.Status = ResponseStatus.Success) Then
            If (PermissionEngine.GetInstance().CheckPermission("UpdatePlanTemplate")) Then
                If (IsDirty OrElse IsNew) Then
                    Try
                        ' The timestamp is set before the engine write so the stored row carries
                        ' it.
                        LastModifiedDateUTC = DateTime.UtcNow
                        statusResult = PlanTemplateResourceEngine.Save(Me)

                        If (statusResult.Status = ResponseStatus.Success) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Plan Template Resource (Plan Template Id {0}, Resource Id: {1}).", _planTemplateId, ResourceId))

                            resultRef.SetResponse(ResponseStatus.Success, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Plan Template Resource (Plan Template Id {0}, Resource Id: {1}).", _planTemplateId, ResourceId))

                            resultRef.SetResponse(ResponseStatus.Failure, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                            ' The engine's own result is attached as a child so the caller can see
                            ' the underlying failure.
                            resultRef.AppendChild(statusResult)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Plan Template Resource.", ex.Message))

                        resultRef.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' Exceptions are reported as a Generic failure, and the stack trace is
                        ' kept in AdvancedErrors instead of being rethrown.
                        resultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plan Template Resource: {0}.", ex.StackTrace)
                    End Try
                Else
                    ' Nothing changed, so no write happens, yet Success is reported the same way
                    ' as after a real save.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Plan Template Resource (Plan Template Id: {0}, Resource Id: {1}). A save is not required.", _planTemplateId, ResourceId))

                    resultRef.SetResponse(ResponseStatus.Success, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Plan Template Resource.", SystemSetting.CurrentLogin.AccountId))

                resultRef.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return resultRef
    End Function

    ''' <summary>
    ''' Runs the base delete, then requires "DeletePlanTemplate", then requires the template to
    ''' belong to the login's parent account or one of its customers. Finally it refuses while any
    ''' DNS template still uses this resource.
    ''' </summary>
    Public Overrides Function Delete() As Result
        Dim resultRef As Result = Nothing
        Dim statusResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Plan Template Resource (Plan Template Id: {0}, Resource Id: {1}).", _planTemplateId, ResourceId))

        resultRef = MyBase.Delete()

        If (resultRef.Status = ResponseStatus.Success) Then
            If (PermissionEngine.GetInstance().CheckPermission("DeletePlanTemplate")) Then
                Try
                    ' Ownership rule: the parent account must own the template directly or have
                    ' the template's account among its customers.
                    If (SystemSetting.CurrentLogin.ParentAccount.AccountId = ParentTemplate.AccountId OrElse
                        SystemSetting.CurrentLogin.ParentAccount.Customers(True).Contains(ParentTemplate.AccountId)) Then

                        If (Me.DnsTemplates.Count = 0) Then
                            statusResult = PlanTemplateResourceEngine.Delete(Me)

                            If (statusResult.Status = ResponseStatus.Success) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Plan Template Resource (Plan Template Id {0}, Resource Id: {1}).", _planTemplateId, ResourceId))

                                resultRef.SetResponse(ResponseStatus.Success, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")

                                ' IsDeleted is set only after the engine confirms the delete.
                                IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Plan Template Resource (Plan Template Id {0}, Resource Id: {1}).", _planTemplateId, ResourceId))

                                resultRef.SetResponse(ResponseStatus.Failure, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                                resultRef.AppendChild(statusResult)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete the Plan Template Resource {0} as there are {1} Dns Template(s) associated with it.", Key, Me.DnsTemplates.Count))

                            ' The extra argument passes the resource name and DNS template count
                            ' to the response text as pipe-separated name=value pairs.
                            resultRef.SetResponse(ResponseStatus.Failure, 36, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError", String.Format("plantemplateresourcename={0}|dnstemplatecount={1}", Name, Me.DnsTemplates.Count))
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete the Plan Template Resource {0} from the Account Id {1}.", Key, SystemSetting.CurrentLogin.ParentAccount.AccountId))

                        resultRef.SetResponse(ResponseStatus.Failure, 34, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Plan Template Resource.", ex.Message))

                    resultRef.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    resultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Plan template Resource: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Plan Template Resource.", SystemSetting.CurrentLogin.AccountId))

                resultRef.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return resultRef
    End Function
#End Region

#Region "Friend"
    ''' <summary>
    ''' Called when loading from storage. Base fields go to the assigned-resource constructor, and
    ''' template-specific flags are copied straight into the fields, skipping the permission checks
    ''' in the setters.
    ''' </summary>
    Friend Sub New(ByVal PlanTemplateId As Int32, ByVal ResourceId As Int32, ByVal AllowStaticIps As Boolean, ByVal IsPrimary As Boolean, ByVal CollectBandwidth As Boolean, ByVal CollectDiskspace As Boolean, _
        ByVal ResourceName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Int32, ByVal OnlineServiceTypeCode As Int32, ByVal DistributionTypeOption As DistributionTypeEnum, ByVal DistributedToPrimaryResouce As Boolean, ByVal IsInUse As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        MyBase.New(ResourceId, ResourceName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, DistributionTypeOption, DistributedToPrimaryResouce, IsInUse, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _planTemplateId = PlanTemplateId

        _allowStaticIps = AllowStaticIps
        _isPrimary = IsPrimary
        _isBandwidthCollected = CollectBandwidth
        _isDiskspaceCollected = CollectDiskspace

        ' Sets the distribution flag again through the property after the base constructor has
        ' received it too.
        Me.IsDistributedToPrimaryResource = DistributedToPrimaryResouce
    End Sub
#End Region
End Class
