Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

#Region " Module Template Provision "
''' <summary>
''' One provisioning step of a plan template. The parent template, target method, parameters and
''' limits load on first use and are cached. Changes need the UpdatePlanTemplate permission.
''' </summary>
Public NotInheritable Class PlanTemplateProvision
    Inherits HelmDataObject

#Region " Class Constants "
    Private Const ClassName As String = "PlanTemplateProvision"
#End Region
#Region " Properties "
    Private _provisionId As Integer
    Private _planTemplateId As Integer
    Private _providerMethodId As Integer
    Private _runOrder As Integer
    Private _friendlyName As String
    Private _parameters As PlanTemplateProvisionParameterCollection = Nothing
    Private _serviceParameters As PlanTemplateProvisionParameterCollection = Nothing
    Private _limits As ServiceLimitCollection = Nothing
    Private _parentPlanTemplate As PlanTemplate = Nothing
    Private _targetMethod As ModuleMethod = Nothing
#End Region
#Region " Constructor "
    Friend Sub New(ByVal ProvisionId As Integer, ByVal PlanTemplateId As Integer, ByVal ProviderMethodId As Integer, ByVal RunOrder As Integer, ByVal FriendlyName As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)

        ' Initialise data object.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        ' A ProvisionId of -1 marks an object not yet stored. IsNew is derived from it once all
        ' fields are set.
        _provisionId = ProvisionId
        _planTemplateId = PlanTemplateId
        _providerMethodId = ProviderMethodId
        _runOrder = RunOrder
        _friendlyName = FriendlyName

        ' Set IsNew flag.
        IsNew = (_provisionId = -1)
    End Sub
#End Region
#Region " Public Methods "

    ''' <summary>
    ''' The unique identifier of this provision.
    ''' </summary>
    ''' <returns>A unique identifier for this provision.</returns>
    Public ReadOnly Property ProvisionId() As Integer
        Get
            Return _provisionId
        End Get
    End Property

    ''' <summary>
    ''' The unique identifier of the Plan Template this Provision is assigned to.
    ''' </summary>
    ''' <returns>The unique identifier for the Plan Template this Provision is assigned to.</returns>
    Public ReadOnly Property PlanTemplateId() As Integer
        Get
            Return _planTemplateId
        End Get
    End Property

    ''' <summary>
    ''' The unique identifier of the provider method this Provision calls.
    ''' </summary>
    ''' <returns>A unique identifier for the provider method.</returns>
    Public ReadOnly Property ProviderMethodId() As Integer
        Get
            Return _providerMethodId
        End Get
    End Property

    ''' <summary>
    ''' The order that the Provision will be run in for a service rollout.
    ''' </summary>
    ''' <value>A Integer indicating the run order of this Provision.</value>
    ''' <returns>A Integer indicating the run order of this Provision.</returns>
    Public Property RunOrder() As Integer
        Get
            Return _runOrder
        End Get
        Set(ByVal Value As Integer)
            ' The value is ignored without any error when it is unchanged or the login lacks
            ' UpdatePlanTemplate. IsDirty is set only when a change is applied, which is what lets
            ' Save skip unchanged steps.
            If Value <> _runOrder AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") = True Then
                _runOrder = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The friendly unique name of the Provision.
    ''' </summary>
    ''' <value>A String indicating the friendly name of this Provision.</value>
    ''' <returns>A String indicating the friendly name of this Provision.</returns>
    Public Property FriendlyName() As String
        Get
            Return _friendlyName
        End Get
        Set(ByVal Value As String)
            ' The compare is case-sensitive, so "Step" to "step" counts as a change and marks the
            ' object dirty.
            If String.Compare(Value, _friendlyName, False) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") = True Then
                _friendlyName = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the collection of PlanTemplateProvisionParameter of this provision, without reference parameters.
    ''' </summary>
    ''' <returns>A collection of PlanTemplateProvisionParameter.</returns>
    Public ReadOnly Property Parameters() As PlanTemplateProvisionParameterCollection
        Get
            ' Each access builds a fresh filtered collection without reference parameters, and
            ' calls Clean on the cached one.
            Return GetParameters(True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the parent plan template that this PlanTemplateProvision belongs to.
    ''' </summary>
    ''' <returns>A PlanTemplate instance.</returns>
    Friend ReadOnly Property ParentPlanTemplate() As PlanTemplate
        Get
            ' Lazy load. If the engine leaves the template as Nothing, the next access tries
            ' again.
            If _parentPlanTemplate Is Nothing Then
                PlanTemplateEngine.GetPlanTemplate(_planTemplateId, _parentPlanTemplate)
            End If

            Return _parentPlanTemplate
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the PlanTemplateProvision is available.
    ''' </summary>
    ''' <returns>True if available, False if not.</returns>
    Public ReadOnly Property IsAvailable() As Boolean
        Get
            Dim Available As Boolean = False

            ' IsAvailable is True when some service in the parent template, or one of its
            ' extensions, comes from the same module GUID as TargetMethod and exposes a method
            ' with the same name. Available is only ever set to True, so a later iteration cannot
            ' undo a match.
            For Each templateResource As Resource In ParentPlanTemplate.Resources
                For Each resourceService As Service In templateResource.Services
                    'If the parent provider guid does not match the plan template provision provider guid the method cannot be found.
                    If resourceService.ProviderGuid.CompareTo(TargetMethod.ModuleGuid) = 0 AndAlso resourceService.Method(TargetMethod.Name) IsNot Nothing Then
                        Available = True
                        Exit For
                    End If

                    ' The service itself had no match, so its extensions are searched too.
                    If Not Available Then
                        ' Check the extensions of the service as well.
                        For Each extension As ServiceExtension In resourceService.Extensions
                            If extension.ProviderGuid.CompareTo(TargetMethod.ModuleGuid) = 0 AndAlso extension.Method(TargetMethod.Name) IsNot Nothing Then
                                Available = True
                                Exit For
                            End If
                        Next

                        ' Leaves the services loop once an extension has matched.
                        If Available Then Exit For
                    End If
                Next
            Next

            Return Available
        End Get
    End Property

    ''' <summary>
    ''' Returns the method to call upon when in a running context of the Resource
    ''' </summary>
    ''' <returns>A ModuleMethod instance.</returns>
    Public ReadOnly Property TargetMethod() As ModuleMethod
        Get
            ' Lazy load by _providerMethodId. Once loaded, the method is kept for the object's
            ' lifetime.
            If _targetMethod Is Nothing Then
                ModuleMethodEngine.GetInstance.GetMethod(_providerMethodId, _targetMethod)
            End If

            Return _targetMethod
        End Get
    End Property

    ''' <summary>
    ''' Returns the unique key of this data object instance.
    ''' </summary>
    ''' <returns>A unique key for this data object instance.</returns>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is the id as text. The collection's Contains looks provisions up by this
            ' key, so unsaved provisions all share the key "-1".
            Return _provisionId.ToString
        End Get
    End Property
#End Region
#Region " Friend Methods "
    ''' <summary>
    ''' Returns the provision limits currently associated with a provision
    ''' </summary>
    ''' <returns>An ServiceLimits instance</returns>
    Friend Function GetLimits(ByRef ParentRef As ServiceBase) As ServiceLimitCollection
        ' Limits load once, using the ParentRef and TargetMethod.Name of the first call. Later
        ' calls return the same cached collection after Clean, whatever ParentRef they pass.
        If _limits Is Nothing Then
            _limits = New ServiceLimitCollection
            ServiceLimitEngine.GetLimits(TargetMethod.Name, ParentRef, _limits)
        Else
            _limits.Clean()
        End If

        Return _limits
    End Function

    ''' <summary>
    ''' Sets a provision parameter value for the provision.
    ''' </summary>
    ''' <returns>A Response value indicating the result of the operation</returns>
    Public Function SetParameter(ByVal ParameterId As Integer, ByVal ParameterValue As String) As Result
        ' The same CLASS_ID is used by SetParameter, Save and Delete, so response codes from all
        ' three share one class identifier.
        Const CLASS_ID As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"
        Dim objResult As Result = New Result
        Dim objSubResult As Result = Nothing
        Dim objParameter As PlanTemplateProvisionParameter = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetParameter", String.Format("Attempting to set the value for Parameter Id {0} on Plan Template Provision Id {1}.", ParameterId, _provisionId))

        ' Demo logins are refused before the permission check, with code 5. No parameter is read
        ' or written.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            ' Allow only limited functionality.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetParameter", "The current Login is for Demonstration only. A Plan Template Provision Parameter cannot be set.")
            objResult.SetResponse(ResponseStatus.Failure, 5, CLASS_ID, "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") = True Then
                ' Account is permitted to perform this function.
                Try
                    ' Parameters omits reference-type parameters, so asking for a reference
                    ' parameter's id ends in the "invalid Parameter Id" failure.
                    If Parameters.Contains(_provisionId, ParameterId, objParameter) Then
                        ' The text "!$%NULL%$!" is what GetValue returns when no value is stored
                        ' at this level. Sentinel plus a non-empty value means a record is
                        ' inserted. A real value plus an empty string means the record is deleted.
                        ' Anything else is a plain update. A Nothing ParameterValue makes .Length
                        ' throw, which the Catch below reports as a Generic failure.
                        If String.Compare(objParameter.GetValue, "!$%NULL%$!") = 0 AndAlso ParameterValue.Length <> 0 Then
                            ' Save the reference record
                            objParameter.SetValue(ParameterValue)
                            'Signal that this is new, even though we are in fact "updating" the record.
                            objParameter.IsNew = True
                            objSubResult = objParameter.Save
                        Else
                            If String.Compare(objParameter.GetValue, "!$%NULL%$!") <> 0 AndAlso ParameterValue.Length = 0 Then
                                'Delete the reference record
                                objSubResult = objParameter.Delete
                            Else
                                'Just update the normal way, no concern for the redirect record
                                objParameter.Value = ParameterValue
                                objSubResult = objParameter.Save
                            End If
                        End If

                        ' objSubResult is always assigned by one of the three branches above.
                        If objSubResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetParameter", String.Format("Successfully set Parameter Id {0} for Plan Template Provision Id {1}.", objParameter.ParameterId, objParameter.ProvisionId))
                            objResult.SetResponse(ResponseStatus.Success, 19, CLASS_ID, "PlanTemplateSuccess", String.Format("parametername={0}", objParameter.Name))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetParameter", String.Format("Failed to set Parameter Id {0} for Plan Template Provision Id {1}.", objParameter.ParameterId, objParameter.ProvisionId))
                            objResult.SetResponse(ResponseStatus.Failure, 27, CLASS_ID, "PlanTemplateError")
                            objResult.AppendChild(objSubResult)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetParameter", String.Format("Failed to set Parameter Id {0} for Plan Template Provision Id {1} as the specified Parameter Id is invalid.", ParameterId, _provisionId))
                        objResult.SetResponse(ResponseStatus.Failure, 27, CLASS_ID, "PlanTemplateError")
                    End If
                Catch Ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetParameter", String.Format("The exception {0} occurred while attempting to set a Plan Template Provision Parameter.", Ex.Message))
                    objResult.SetResponse(ResponseStatus.Failure, 1, CLASS_ID, "Generic")
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to set a Plan Template Provision Parameter: {0}.", Ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetParameter", String.Format("The Account Id: {0} has insufficient permissions to set a Plan Template Provision Parameter.", SystemSetting.CurrentLogin.AccountId))
                objResult.SetResponse(ResponseStatus.Failure, 1, CLASS_ID, "SecurityError")
            End If
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' Retrieves the parameter collection for the provsion.
    ''' </summary>
    ''' <param name="ExcludeReferenceParameters">A boolean indicating whether to remove references or not</param>
    ''' <returns>A collection of PlanTemplateProvisionParameter.</returns>
    Friend Function GetParameters(ByVal ExcludeReferenceParameters As Boolean) As PlanTemplateProvisionParameterCollection
        ' Reading ParentPlanTemplate here also triggers its lazy load, even when cached parameters
        ' are returned.
        Dim currentPlanTemplate As PlanTemplate = ParentPlanTemplate
        Dim foundLevel As Boolean = False
        Dim filtered As New PlanTemplateProvisionParameterCollection

        ' _parameters caches every parameter, references included. The filter below runs on every
        ' call and returns a new collection, so adding to or removing from the result never
        ' changes the cache.
        If _parameters Is Nothing Then
            _parameters = New PlanTemplateProvisionParameterCollection

            'Check for inherited resources and if source level found.
            While True
                If currentPlanTemplate.ResourcesInherited Then
                    currentPlanTemplate = currentPlanTemplate.ParentPackage.ParentPlan.ParentTemplate
                Else
                    foundLevel = True
                End If

                If foundLevel Then Exit While
            End While

            ' The parameters are read for this provision's own id, but from the source template's
            ' id and TargetMethod's module GUID.
            PlanTemplateProvisionParameterEngine.GetParameters(_provisionId, currentPlanTemplate.PlanTemplateId, TargetMethod.ModuleGuid, _parameters)
        Else
            _parameters.Clean()
        End If

        For Each parameter As PlanTemplateProvisionParameter In _parameters
            ' If we are excluding references and the parameter is a reference...ignore it
            ' Else
            ' If we are not excluding references...add it
            ' Or
            ' If we are excludeing references and the parameter is not a reference...add it
            If (String.Compare(parameter.Type, "reference", True, Globalization.CultureInfo.InvariantCulture) = 0 AndAlso ExcludeReferenceParameters = True) Then
                Continue For
            ElseIf ExcludeReferenceParameters = False Then
                filtered.Add(parameter)
            ElseIf ExcludeReferenceParameters = True AndAlso Not (String.Compare(parameter.Type, "reference", True, Globalization.CultureInfo.InvariantCulture) = 0) Then
                filtered.Add(parameter)
            End If
        Next

        Return filtered
    End Function

    Friend Function GetServiceParameters(ByVal ServiceId As Integer) As PlanTemplateProvisionParameterCollection
        Dim R As Result = Nothing
        Dim methodParameters As ServiceMethodParameterCollection = Nothing

        ' The cache is filled for the first ServiceId only. Later calls with another ServiceId get
        ' the same collection back. If either engine call fails, the collection stays cached as it
        ' was and is not reloaded.
        If _serviceParameters Is Nothing Then
            _serviceParameters = New PlanTemplateProvisionParameterCollection

            R = PlanTemplateProvisionParameterEngine.GetServiceParameters(ServiceId, _provisionId, _serviceParameters)
            If R.Status = ResponseStatus.Success Then
                methodParameters = New ServiceMethodParameterCollection

                R = ServiceMethodParameterEngine.GetInstance.GetParameters(ServiceId, _providerMethodId, methodParameters)

                If R.Status = ResponseStatus.Success Then
                    ' Only reference-type method parameters are added. Each becomes a new
                    ' PlanTemplateProvisionParameter built from the method parameter's own fields.
                    For Each mpar As ServiceMethodParameter In methodParameters
                        ' This compare ignores case under the current culture rather than the
                        ' invariant one.
                        If String.Compare(mpar.Type, "reference", True) = 0 Then _serviceParameters.Add(New PlanTemplateProvisionParameter(_provisionId, mpar.ParameterId, mpar.ProviderMethodId, mpar.Name, mpar.GetFriendlyName(False), mpar.Type, mpar.ReferenceGuid, mpar.RegularExpression, mpar.MinimumValue, mpar.MaximumValue, mpar.DefaultValue, mpar.PossibleValues, mpar.IsRequired, False, String.Empty, String.Empty, mpar.CreationDateUTC, mpar.LastModifiedDateUTC))
                    Next
                End If
            End If
        Else
            _serviceParameters.Clean()
        End If

        Return _serviceParameters
    End Function

    ''' <summary>
    '''   Saves changes to the PlanTemplateProvision data object.
    ''' </summary>
    ''' <returns>A Response value indicating the result of the operation.</returns>
    Public Shadows Function Save() As Result
        Const CLASS_ID As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"
        Dim objResult As Result = Nothing
        Dim subResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Plan Template Provision Id {0}.", _provisionId))

        ' The base Save runs first. A failed base result is returned as it is, before any
        ' permission check.
        objResult = MyBase.Save()

        If objResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") = True Then
                ' Account is permitted to perform this function.
                If IsDirty OrElse IsNew Then
                    ' The data object has unsaved changes.
                    Try
                        ' Update the last modified date.
                        LastModifiedDateUTC = Date.UtcNow

                        ' Save the data object.
                        subResult = PlanTemplateProvisionEngine.GetInstance.Save(Me)

                        ' The engine returns the stored id. For a new step this replaces the -1
                        ' set at construction.
                        If subResult.Status = ResponseStatus.Success Then
                            ' Update the Provision Id.
                            _provisionId = subResult.GetInteger
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Plan Template Provision Id {0}.", _provisionId))
                            objResult.SetResponse(ResponseStatus.Success, 20, CLASS_ID, "PlanTemplateSuccess")
                        Else
                            ' Unable to save the data object.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Plan Template Provision Idp {0}.", ProvisionId))
                            objResult.SetResponse(ResponseStatus.Failure, 28, CLASS_ID, "PlanTemplateError")
                            objResult.AppendChild(subResult)
                        End If
                    Catch Ex As Exception
                        ' Unable to save the data object.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Plan Template Provision.", Ex.Message))
                        objResult.SetResponse(ResponseStatus.Failure, 1, CLASS_ID, "Generic")
                        objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plan Template Provision: {0}.", Ex.StackTrace)
                    End Try
                Else
                    ' The data object is unchanged.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Plan Template Provision Id {0}. A save is not required.", _provisionId))
                    ' An unchanged object returns the same success code, 20, as a real save.
                    objResult.SetResponse(ResponseStatus.Success, 20, CLASS_ID, "PlanTemplateSuccess")
                End If
            Else
                ' Account does not have permission to save this data.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Plan Template Provision.", SystemSetting.CurrentLogin.AccountId))
                objResult.SetResponse(ResponseStatus.Failure, 1, CLASS_ID, "SecurityError")
            End If
        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Removes a provision from applicability.
    ''' </summary>
    ''' <returns>A Response value indicating the result of the operation</returns>
    Public Shadows Function Delete() As Result
        Const CLASS_ID As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"
        Dim objResult As Result = Nothing
        Dim childResult As Result = Nothing
        Dim lowestId As Integer = 0
        Dim remPar As PlanTemplateProvisionParameter = Nothing
        Dim remCol As PlanTemplateProvisionParameterCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Plan Template Provision Id {0}.", _provisionId))
        ' The base Delete runs first. A failed base result is returned without touching parameters
        ' or the record.
        objResult = MyBase.Delete()

        If objResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") = True Then

                Try

                    ' Delete the parameters of the provision first
                    remCol = Parameters
                    While remCol.Count <> 0
                        remPar = remCol(0)
                        childResult = _parameters.Entry(remPar.ProvisionId, remPar.ParameterId).Delete()

                        If childResult.Status = ResponseStatus.Success Then
                            remCol.Remove(remPar)
                        Else
                            Exit While
                        End If
                    End While

                    ' The provision record is deleted only after every listed parameter is gone.
                    ' Otherwise IsDeleted stays False and the failure result carries the failed
                    ' child result.
                    If remCol.Count = 0 Then
                        childResult = PlanTemplateProvisionEngine.GetInstance.Delete(Me)

                        If childResult.Status = ResponseStatus.Success Then
                            ' Object has been successfully deleted from the data layer.
                            IsDeleted = True

                            ' Reorder the plan template provisions so that all the run orders are sequential
                            For Each Ptp As PlanTemplateProvision In ParentPlanTemplate.Methods
                                lowestId += 1
                                Ptp.RunOrder = lowestId

                                childResult = Ptp.Save

                                ' The first sibling that fails to save stops the renumbering.
                                ' Steps after it keep their old run order.
                                If childResult.Status = ResponseStatus.Failure Then
                                    objResult.Status = ResponseStatus.Failure
                                    objResult.AppendChild(childResult)

                                    Exit For
                                End If
                            Next Ptp
                        End If
                    End If

                    ' The reported outcome depends on IsDeleted and on whether the siblings were renumbered.
                    If IsDeleted = True Then
                        ' Indicate the success of the deletion.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Plan Template Provision Id {0}.", _provisionId))
                        If objResult.Status <> ResponseStatus.Failure Then objResult.SetResponse(ResponseStatus.Success, 21, CLASS_ID, "PlanTemplateSuccess")
                    Else
                        ' Indicate the failure of the deletion.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Plan Template Provision Id {0}.", _provisionId))
                        objResult.SetResponse(ResponseStatus.Failure, 29, CLASS_ID, "PlanTemplateError")
                        objResult.AppendChild(childResult)
                    End If
                Catch Ex As Exception
                    ' Unable to delete the data object.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Plan Template Provision.", Ex.Message))
                    objResult.SetResponse(ResponseStatus.Failure, 1, CLASS_ID, "Generic")
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Plan Template Provision: {0}.", Ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Plan Template Provision.", SystemSetting.CurrentLogin.AccountId))
                objResult.SetResponse(ResponseStatus.Failure, 1, CLASS_ID, "SecurityError")
            End If
        End If

        Return objResult

    End Function
#End Region

End Class
#End Region


#Region " Plan Template Provision Collection "
''' <summary>
''' A list of provisions keyed by ProvisionId as text, matching PlanTemplateProvision.Key.
''' </summary>
Public NotInheritable Class PlanTemplateProvisionCollection
    Inherits HelmObjectList(Of PlanTemplateProvision)

#Region " Class Constants "
    Private Const ClassName As String = "PlanTemplateProvisionCollection"
#End Region

#Region " Constructor "
    Friend Sub New()
        ' Initialise data object.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region " Properties "
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As PlanTemplateProvision
        Get
            Return MyBase.Item(Index)
        End Get
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' On a miss, the provision is loaded from the engine and added to the collection. It returns
    ''' Nothing when it is not found or when an exception occurs; the exception is logged and not
    ''' rethrown.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal ProvisionId As Integer) As PlanTemplateProvision
        Get
            Const METHOD_NAME As String = "Entry"
            Dim provision As PlanTemplateProvision = Nothing
            Dim coreResult As Result = Nothing

            Try
                If Not Contains(ProvisionId, provision) Then
                    ' The collection does not contains the provision. Try collecting it from the database.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD_NAME, String.Format("Plan Template Provision Id {0} is not in the collection. Attempting to retrieve the Plan Template Provision from the database.", ProvisionId))
                    coreResult = PlanTemplateProvisionEngine.GetInstance.GetMethod(ProvisionId, provision)

                    If coreResult.Status = ResponseStatus.Success AndAlso Not provision Is Nothing Then
                        ' The plan template provision was collected. So add it to the collection.
                        Add(provision)
                    End If
                End If
            Catch Ex As Exception
                ' Unable to find the specified Provision Id.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, METHOD_NAME, String.Format("The exception {0} occurred while attempting to retrieve the Plan Template Provision Id {1} from the collection.", Ex.Message, ProvisionId))
            End Try

            Return provision
        End Get
    End Property

    ''' <summary>
    ''' Returns the provisions whose target method's module GUID is in Guids, in this collection's
    ''' order. A duplicate GUID still adds a provision only once, and an empty list gives an empty
    ''' collection.
    ''' </summary>
    Friend Function GetByGuid(ByVal Guids As List(Of Guid)) As PlanTemplateProvisionCollection
        Dim matches As New PlanTemplateProvisionCollection

        For Each provision As PlanTemplateProvision In Me
            For Each targetGuid As Guid In Guids
                If provision.TargetMethod.ModuleGuid.CompareTo(targetGuid) = 0 Then
                    matches.Add(provision)

                    Exit For
                End If
            Next
        Next

        Return matches
    End Function

    Public Overloads Function Contains(ByVal ProvisionId As Integer, ByRef PlanTemplateProvisionRef As PlanTemplateProvision) As Boolean
        ' Converts the id to the text key that the base list is indexed by.
        Return MyBase.Contains(ProvisionId.ToString, PlanTemplateProvisionRef)
    End Function
#End Region

End Class
#End Region
