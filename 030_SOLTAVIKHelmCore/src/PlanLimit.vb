' Keeps one limit attached to a plan: its limit value, its current usage and whether it is
' unlimited. SetUsage, SetUnlimited and SetLimited change those values, pass the same change on to
' the matching package limits, and then call Save. Save removes the stored record instead of
' saving it when the limit is empty (zero usage, not unlimited, and no usable limit value).
' Otherwise it runs the base save first and then PlanLimitEngine.Save. The parent plan is loaded
' lazily and also leads to the master template used for the provider friendly name and for the
' existence check.
Option Compare Text

Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics


''' <summary>
''' A plan-scoped limit: Core.Limit supplies name, type, provider and service identity, and this
''' class adds the plan id, the limit and usage values, and the unlimited flag.
''' </summary>
Public NotInheritable Class PlanLimit
  Inherits Core.Limit

#Region " Class Constants "

  Private Const CLASS_NAME As String = "PlanLimit"

#End Region

#Region " Class Member Declarations "

#Region " Data Storage "

  ''' <summary>
  ''' Identifies the owning plan and is appended to the base key, so the same limit name can exist
  ''' once per plan.
  ''' </summary>
  Private _planId As Integer
  ''' <summary>
  ''' Only set by the constructor and exposed to the assembly through IsInstalled.
  ''' </summary>
  Private _isInstalled As Boolean = False

  ''' <summary>
  ''' SetUnlimited stores -1 here, so a value of -1 together with _unlimited = True marks an
  ''' unlimited limit, not a real bound.
  ''' </summary>
  Private _limitValue As Long
  Private _usageValue As Long
  ''' <summary>
  ''' Checked by Save: while it is True, the limit is never deleted, even with zero usage.
  ''' </summary>
  Private _unlimited As Boolean

  ''' <summary>
  ''' Cache for ParentPlan; it stays Nothing until the property is first read.
  ''' </summary>
  Private _plan As Core.Plan = Nothing

#End Region

#End Region

#Region " Class Property Declarations "

  Public ReadOnly Property PlanId() As Integer
    Get
      Return _planId
    End Get
  End Property

  ''' <summary>
  ''' Read by Save and the Set methods to decide whether the record is new or should be deleted; a
  ''' value of 0 with zero usage and no unlimited flag means no stored limit.
  ''' </summary>
  Public ReadOnly Property Value() As Long
    Get
      Return _limitValue
    End Get
  End Property

  Public ReadOnly Property Usage() As Long
    Get
      Return _usageValue
    End Get
  End Property

  Public ReadOnly Property IsUnlimited() As Boolean
    Get
      Return _unlimited
    End Get
  End Property

  ''' <summary>
  ''' Loaded through PlanEngine.GetPlan on first read and reused afterwards; while the cache is
  ''' still Nothing, every read calls GetPlan again.
  ''' </summary>
  Public ReadOnly Property ParentPlan() As Core.Plan
    Get
      If _plan Is Nothing Then
        Core.PlanEngine.GetPlan(_planId, _plan)
      End If
      Return _plan
    End Get
  End Property

  ''' <summary>
  ''' Starts at the parent plan's template and climbs up while each template inherits its resources,
  ''' so the result is the first template in the chain that defines its own resources.
  ''' </summary>
  Private ReadOnly Property MasterTemplate() As Core.PlanTemplate
    Get
      Dim TemplateToCheck As Core.PlanTemplate = Nothing
      TemplateToCheck = ParentPlan.ParentTemplate

      'Check if the template inherits resources, if so this is not the master template.
      Do While TemplateToCheck.ResourcesInherited = True
        ' Each step moves from a template to its package, then to that package's plan, then to
        ' that plan's template; a template that inherits resources therefore needs a parent
        ' package for the loop to continue.
        TemplateToCheck = TemplateToCheck.ParentPackage.ParentPlan.ParentTemplate
      Loop

      Return TemplateToCheck
    End Get
  End Property

  ''' <summary>
  ''' Returns an empty string when no resource or extension in the master template matches this
  ''' limit's provider GUID, provider type code and online service type code.
  ''' </summary>
  Public ReadOnly Property ProviderFriendlyName() As String
    Get
      Dim TemplateResources As Core.PlanTemplateResourceCollection = Nothing
      Dim ResourceToCheck As Core.PlanTemplateResource
      Dim ServiceToCheck As Core.Service
      Dim ExtensionToCheck As Core.ServiceExtension
      Dim sFriendlyName As String = String.Empty

      'First check to see if the Limit is Scoped
      If ProviderType.Code = 0 Then
        sFriendlyName = ProviderType.Name
      Else
        ' With a nonzero provider type code, the resources of the master template are searched
        ' instead of the parent plan's own template.
        For Each ResourceToCheck In Me.MasterTemplate.Resources
          ' Codes above 2000 are matched against the service extensions under each resource, for
          ' example code 2005; lower codes such as 1500 are matched against the resource itself.
          If ProviderType.Code > 2000 Then 'Add-On
            For Each ServiceToCheck In ResourceToCheck.Services
              For Each ExtensionToCheck In ServiceToCheck.Extensions
                If ProviderGuid.ToString = ExtensionToCheck.ProviderGuid.ToString AndAlso _
                  ProviderType.Code = ExtensionToCheck.Type.Code AndAlso _
                  OnlineServiceType.Code = ExtensionToCheck.OnlineServiceType.Code Then
                  sFriendlyName = ExtensionToCheck.ProviderFriendlyName
                  Exit For
                End If
              Next
              ' Length is used as a Boolean here, so any nonempty name stops the search through
              ' the remaining services of this resource.
              If sFriendlyName.Length Then Exit For
            Next
          Else
            If ProviderGuid.ToString = ResourceToCheck.ProviderGuid.ToString AndAlso _
              ProviderType.Code = ResourceToCheck.Type.Code AndAlso _
              OnlineServiceType.Code = ResourceToCheck.OnlineServiceType.Code Then
              ' For a matching resource, the name is taken from its first service, so the resource
              ' must have at least one service.
              sFriendlyName = ResourceToCheck.Services(0).ProviderFriendlyName
              Exit For
            End If
          End If
        Next
      End If

      Return sFriendlyName
    End Get
  End Property

  Friend ReadOnly Property IsInstalled() As Boolean
    Get
      Return _isInstalled
    End Get
  End Property

  ''' <summary>
  ''' For example, a base key of "Disk" on plan 42 gives "Disk|42".
  ''' </summary>
  Public Overrides ReadOnly Property Key() As String
    Get
      Return String.Concat(MyBase.Key, "|", _planId)
    End Get
  End Property

#End Region

#Region " Shared Method Declarations "

  ''' <summary>
  ''' Returns True only when the engine lookup succeeds and actually returns a limit. The lookup
  ''' uses name, plan, master template id, provider and service type. Reading ParentPlan here can
  ''' load the plan from the engine.
  ''' </summary>
  Public Shared Function Exists(ByRef PlanLimitRef As Core.PlanLimit) As Boolean
    Dim oResult As Result = Nothing
    Dim oPlanLimit As Core.PlanLimit = Nothing

    oResult = PlanLimitEngine.GetLimit(PlanLimitRef.Name, PlanLimitRef.PlanId, PlanLimitRef.ParentPlan.ParentTemplate.MasterTemplate.PlanTemplateId, PlanLimitRef.ProviderGuid, PlanLimitRef.ProviderType.Code, PlanLimitRef.OnlineServiceType.Code, oPlanLimit)

    Return (oResult.Status = ResponseStatus.Success AndAlso oPlanLimit IsNot Nothing)
  End Function

#End Region

#Region " Class Method Declarations "

  ''' <summary>
  ''' Changes this limit's usage, saves it, and, when UpdateHierarchy is True and the plan's
  ''' template belongs to a package, applies the matching change to that package's limit through its
  ''' own SetUsage.
  ''' </summary>
  Friend Function SetUsage(ByVal Value As Long, ByVal Operation As LimitActionType, ByVal UpdateHierarchy As Boolean) As Result
    Dim oResult As New Result
    Dim oUpdateResult As Result = Nothing
    Dim oPackageLimit As PackageLimit = Nothing
    Dim lOldUsageValue As Long

    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Attempting to create set usage for Plan Limit {0} for Plan Id {1}.", Name, _planId))

    Try

      ' The package limit is looked up only when the template's PackageId is not the void marker;
      ' otherwise usage changes stay on this plan limit.
      If ParentPlan.ParentTemplate.PackageId <> Structures.VoidValue.VoidInteger AndAlso UpdateHierarchy Then
        oPackageLimit = ParentPlan.ParentTemplate.ParentPackage.GetLimit(Name, ProviderGuid, ProviderType.Code, OnlineServiceType.Code)
      End If

      Select Case Operation
        Case LimitActionType.Set
          lOldUsageValue = _usageValue

          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Attempting to set the usage value for Plan Id {0}.", _planId))
          _usageValue = Value
          IsDirty = True
          oUpdateResult = Save()
          If oPackageLimit IsNot Nothing Then
            ' The package receives a new total rather than a difference: with a package usage of
            ' 10, an old plan usage of 3 and a new value of 5, the package is set to 10 - 3 + 5 =
            ' 12.
            oUpdateResult = oPackageLimit.SetUsage((oPackageLimit.Usage - lOldUsageValue) + _usageValue, LimitActionType.Set, UpdateHierarchy)
          End If


        Case LimitActionType.Increment
          ' An increment is refused when usage already holds Int64.MaxValue or the void marker; in
          ' that case nothing is saved and the error result is returned.
          If _usageValue = Int64.MaxValue OrElse _usageValue = Structures.VoidValue.VoidInteger Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Unable to increment the usage value for Plan Id {0} as the Usage is currently set to the lowest possible value.", _planId))
            oResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("limitname={0}", Name))
          Else
            _usageValue += Value
            IsDirty = True
            oUpdateResult = Save()
            If oPackageLimit IsNot Nothing Then
              oUpdateResult = oPackageLimit.SetUsage(Value, LimitActionType.Increment, UpdateHierarchy)
            End If
          End If

        Case LimitActionType.Decrement
          ' A zero usage is left alone; any other usage is reduced by Value with no lower bound,
          ' and the package is reduced by the same amount.
          If _usageValue <> 0 Then
            _usageValue -= Value
            IsDirty = True
            oUpdateResult = Save()
            If oPackageLimit IsNot Nothing Then
              oUpdateResult = oPackageLimit.SetUsage(Value, LimitActionType.Decrement, UpdateHierarchy)
            End If
          End If


        Case LimitActionType.Reset
          ' The package call below receives the operation chosen here, together with the
          ' difference. When usage already equals Value, or holds the value tested here, Reset
          ' is passed on unchanged with Value.
          lOldUsageValue = _usageValue
          If _usageValue <> Structures.VoidValue.VoidInteger Then
            If Value > _usageValue Then
              Operation = LimitActionType.Increment
            ElseIf Value < _usageValue Then
              Operation = LimitActionType.Decrement
            End If
          End If

          _usageValue = Value
          IsDirty = True
          oUpdateResult = Save()
          If oPackageLimit IsNot Nothing Then
            If Operation = LimitActionType.Reset Then
              oUpdateResult = oPackageLimit.SetUsage(Value, Operation, UpdateHierarchy)
            Else
              ' Example: usage 3 reset to 7 becomes an Increment, and the package receives |7 - 3|
              ' = 4; usage 7 reset to 3 sends a Decrement of 4.
              oUpdateResult = oPackageLimit.SetUsage(Math.Abs(Value - lOldUsageValue), Operation, UpdateHierarchy)
            End If
          End If
      End Select


      ' Only the last assigned result is checked. When a package limit was updated, its result
      ' replaces the result of this limit's own Save. When nothing was saved, a refused increment
      ' keeps its error and a decrement of a zero usage has nothing to change.
      If oUpdateResult Is Nothing Then
      ElseIf oUpdateResult.Status = ResponseStatus.Success Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Successfully set the usage value of limit {0} for Plan Id {1}.", Name, _planId))
        oResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("limitname={0}", Name))
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Failed to set the usage value of limit {0} for Plan Id {1}.", Name, _planId))
        oResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("limitname={0}", Name))
        oResult.AppendChild(oUpdateResult)
      End If

    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("The exception {0} occurred while attempting to set the Plan Limit's usage.", ex.Message))
      ' Any exception, including one from the package update, becomes a generic error, and the
      ' stack trace is kept in AdvancedErrors; changes saved before the exception are not rolled
      ' back.
      oResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Plan Limit's usage: {0}.", ex.StackTrace)
    End Try

    Return oResult
  End Function

  ''' <summary>
  ''' Demo logins are refused, and the caller needs the UpdatePlan permission. When UpdatePackages
  ''' is True, the matching package limits are updated first, and the first package failure stops
  ''' the loop before this plan limit is changed.
  ''' </summary>
  Public Function SetUnlimited(ByVal UpdatePackages As Boolean) As Result
    Dim oResult As New Result
    Dim oUpdateResult As Result = Nothing
    Dim oPackageLimit As Core.PackageLimit = Nothing
    Dim bContinue As Boolean = True

    Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("Attempting to set the Plan Limit {0} to unlimited (Update Packages: {1}).", Key, UpdatePackages.ToString))

    If CoreEngine.GetInstance.IsCurrentLoginDemo Then
      Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", "The current Login is for Demonstration only. A Plan Limit cannot be set to unlimited.")
      oResult.SetResponse(ResponseStatus.Error, APPLICATION_ERROR_CODE, RESOURCE_MANAGER, "Generic")
    ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlan") Then
      Try
        ' Count is used as a Boolean, so a plan with no packages skips the package loop.
        If UpdatePackages AndAlso ParentPlan.Packages.Count Then
          Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("Attempting to update Package Limits for Plan Id {0}.", ParentPlan.PlanId))

          For Each oPackage As Package In ParentPlan.Packages
            oPackageLimit = oPackage.GetLimit(Name, ProviderGuid, ProviderType.Code, OnlineServiceType.Code)

            If oPackageLimit IsNot Nothing Then
              oUpdateResult = oPackageLimit.SetUnlimited()

              ' The failing package result is kept in oUpdateResult and attached to the returned
              ' error below.
              If oUpdateResult.Status = ResponseStatus.Error Then
                Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("Failed to update Limit {0} for Package Id {1}.", oPackageLimit.Key, oPackageLimit.Key))
                bContinue = False
                Exit For
              End If
            End If
          Next
        End If

        If bContinue Then
          ' All-zero values with no unlimited flag are treated as a limit that has no stored
          ' record yet, so the save creates one; any other state updates the existing record.
          If _limitValue = 0 AndAlso _unlimited = False AndAlso _
          _usageValue = 0 Then
            Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("Attempting to create Plan Limit {0}.", Key))
            IsNew = True
          Else
            Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("Attempting to update Plan Limit {0}.", Key))
            IsDirty = True
          End If

          ' Because _unlimited becomes True before Save, Save skips its delete branch and always
          ' goes through the base and engine save.
          _limitValue = -1
          _unlimited = True

          oUpdateResult = Save()
          If oUpdateResult.Status = ResponseStatus.Error Then
            Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("Failed to save Plan Limit {0}.", Key))
            bContinue = False
          End If
        End If

        If bContinue Then
          Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("Successfully set Plan Limit {0} to unlimited.", Key))
          oResult.SetResponse(ResponseStatus.Success, SUCCESSFUL_LIMIT_SAVE_CODE, RESOURCE_MANAGER, "PlanSuccess")
        Else
          Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("Failed to set Plan Limit {0} to unlimited.", Key))
          oResult.SetResponse(ResponseStatus.Error, ERROR_LIMIT_SAVE_CODE, RESOURCE_MANAGER, "PlanError")
          oResult.AppendChild(oUpdateResult)
        End If

      Catch ex As Exception
        Log.Error(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("The exception {0} occurred while attempting to set a Plan Limit to unlimited.", ex.Message))
        oResult.SetResponse(ResponseStatus.Error, GENERIC_ERROR_CODE, RESOURCE_MANAGER, "Generic")
        oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to set a Plan Limit to unlimited: {0}.", ex.StackTrace)
      End Try
    Else
      Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetUnlimited", String.Format("The Account Id: {0} has insufficient permissions to set a Plan Limit to unlimited.", SystemSetting.CurrentLogin.AccountId))
      oResult.SetResponse(ResponseStatus.Error, SECURITY_ERROR_CODE, RESOURCE_MANAGER, "SecurityError")
    End If

    Return oResult
  End Function

  ''' <summary>
  ''' Same flow as SetUnlimited, but it stores LimitValue as a bounded limit and clears the
  ''' unlimited flag.
  ''' </summary>
  Public Function SetLimited(ByVal LimitValue As Long, ByVal UpdatePackages As Boolean) As Result
    Dim oResult As New Result
    Dim oUpdateResult As Result = Nothing
    Dim oPackageLimit As Core.PackageLimit = Nothing
    Dim bContinue As Boolean = True

    Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetLimit", String.Format("Attempting to set the Plan Limit {0} (Update Packages: {1}).", Key, UpdatePackages.ToString))

    If CoreEngine.GetInstance.IsCurrentLoginDemo Then
      Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetLimit", "The current Login is for Demonstration only. A Plan Limit cannot be set.")
      oResult.SetResponse(ResponseStatus.Error, APPLICATION_ERROR_CODE, RESOURCE_MANAGER, "Generic")
    ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlan") Then
      ' Negative values are refused for every type except DataTypeEnum.Unknown, which may hold any
      ' value.
      If LimitValue < 0 AndAlso Type <> DataTypeEnum.Unknown Then
        Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetLimit", String.Format("Unable to set Limit {0} for Plan Id {1} to value {2}.", Name, _planId, LimitValue))
        oResult.SetResponse(ResponseStatus.Error, NO_CHANGE_LIMIT_ERROR, RESOURCE_MANAGER, "PlanError")
      Else
        Try
          If UpdatePackages Then
            Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetLimit", "Attempting to update the Package Limits...")
            For Each oPackage As Package In ParentPlan.Packages
              oPackageLimit = oPackage.GetLimit(Name, ProviderGuid, ProviderType.Code, OnlineServiceType.Code)
              If oPackageLimit IsNot Nothing Then
                oUpdateResult = oPackageLimit.SetLimited(LimitValue)
                If oUpdateResult.Status = ResponseStatus.Error Then
                  bContinue = False
                  Exit For
                End If
              End If
            Next
          End If

          If bContinue Then
            ' Same new-or-update rule as in SetUnlimited, using the values from before this
            ' change.
            If _limitValue = 0 AndAlso _unlimited = False AndAlso _
            _usageValue = 0 Then
              IsNew = True
            Else
              IsDirty = True
            End If

            _limitValue = LimitValue
            _unlimited = False
            ' Setting a known type to 0 while usage is 0 makes Save delete the record instead of
            ' writing it.
            oUpdateResult = Save()
          End If

          ' When a package failed, Save was skipped, so this checks the package's failing result
          ' and attaches it to the error.
          If oUpdateResult.Status = ResponseStatus.Success Then
            Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetLimit", String.Format("Successfully set Limit {0} for Plan Id {1}.", Name, _planId))
            oResult.SetResponse(ResponseStatus.Success, SUCCESSFUL_LIMIT_SAVE_CODE, RESOURCE_MANAGER, "PlanSuccess", String.Format("limitname={0}", Name))
          Else
            Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetLimit", String.Format("Failed to set Limit {0} for Plan Id {1}.", Name, _planId))
            oResult.SetResponse(ResponseStatus.Error, ERROR_LIMIT_SAVE_CODE, RESOURCE_MANAGER, "PlanError", String.Format("limitname={0}", Name))
            oResult.AppendChild(oUpdateResult)
          End If
        Catch ex As Exception
          Log.Error(CORE_ASSEMBLY, CLASS_NAME, "SetLimit", String.Format("The exception {0} occurred while attempting to set a Plan Limit.", ex.Message))
          oResult.SetResponse(ResponseStatus.Error, GENERIC_ERROR_CODE, RESOURCE_MANAGER, "Generic")
          oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to set a Plan Limit: {0}.", ex.StackTrace)
        End Try
      End If
    Else
      Log.Debug(CORE_ASSEMBLY, CLASS_NAME, "SetLimit", String.Format("The Account Id: {0} has insufficient permissions to set a Plan Limit.", SystemSetting.CurrentLogin.AccountId))
      oResult.SetResponse(ResponseStatus.Error, SECURITY_ERROR_CODE, RESOURCE_MANAGER, "SecurityError")
    End If

    Return oResult
  End Function

  ''' <summary>
  ''' Changes only this plan limit; package limits are left as they are.
  ''' </summary>
  Public Function SetUnlimited() As Result
    Return SetUnlimited(False)
  End Function

  ''' <summary>
  ''' Either deletes the stored limit when it has become empty, or runs the base save and then
  ''' writes this limit through PlanLimitEngine.
  ''' </summary>
  Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result
    Dim oResult As Result = Nothing
    Dim oUpdateResult As Result = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Limit {0} for Plan Id {1}.", Name, _planId))

    ' Only a limit with no usage that is not unlimited can be removed; any usage keeps the record.
    If Usage = 0 AndAlso IsUnlimited = False Then
      ' For known types, any limit value below 1 counts as empty (for example 0 or -1). For
      ' DataTypeEnum.Unknown only exactly 0 does, because negative values are allowed for that
      ' type.
      If (_limitValue < 1 AndAlso Type <> DataTypeEnum.Unknown) OrElse _
      (_limitValue = 0 AndAlso Type = DataTypeEnum.Unknown) Then
        oResult = New Result
        oUpdateResult = PlanLimitEngine.Delete(Me)

        If oUpdateResult.Status = ResponseStatus.Success Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Plan Limit (Name: {0}, Plan Id: {1}).", Name, _planId))
          ' A successful delete reports the same success as a save, so callers cannot tell from
          ' the status which one happened.
          oResult.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("limitname={0}", Name))
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Plan Limit (Name: {0}, Plan Id: {1}).", Name, _planId))
          oResult.SetResponse(ResponseStatus.Error, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("limitname={0}", Name))
          oResult.AppendChild(oUpdateResult)
        End If

        Return oResult
      End If
    End If

    ' The base save runs first, and its failure is returned unchanged without touching
    ' PlanLimitEngine.
    oResult = MyBase.Save()
    If oResult.Status = ResponseStatus.Success Then

      ' The engine write happens only when the record is marked new or dirty; otherwise success is
      ' reported without writing anything.
      If IsDirty OrElse IsNew Then
        Try
          ' The modification time is set before the engine save so that it is stored with the
          ' record.
          LastModifiedDateUTC = DateTime.UtcNow
          oUpdateResult = PlanLimitEngine.Save(Me)

          If oUpdateResult.Status = ResponseStatus.Success Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Plan Limit (Name: {0}, Plan Id: {1}).", Name, _planId))
            oResult.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("limitname={0}", Name))
          Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Plan Limit (Name: {0}, Plan Id: {1}).", Name, _planId))
            oResult.SetResponse(ResponseStatus.Error, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("limitname={0}", Name))
            oResult.AppendChild(oUpdateResult)
          End If

        Catch ex As Exception
          Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Plan Limit.", ex.Message))
          oResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
          oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plan Limit: {0}.", ex.StackTrace)
        End Try

      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Plan Limit {0}. A save is not required.", Name))
        oResult.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("limitname={0}", Name))
      End If

    End If

    Return oResult
  End Function

  ''' <summary>
  ''' Shadows the base Delete and runs it first; the engine delete happens only if the base delete
  ''' succeeds, and IsDeleted is set only when both succeed.
  ''' </summary>
  Friend Shadows Function Delete() As SOLTAVIK.Helm.Response.Result
    Dim oResult As Result = Nothing
    Dim oUpdateResult As Result = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Plan Limit (Name: {0}, Plan Id: {1}).", Name, _planId))
    oResult = MyBase.Delete()
    If oResult.Status = ResponseStatus.Success Then
      oUpdateResult = PlanLimitEngine.Delete(Me)
      If oUpdateResult.Status = ResponseStatus.Success Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Plan Limit (Name: {0}, Plan Id: {1}).", Name, _planId))
        oResult.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanSuccess", String.Format("limitname={0}", Name))
        IsDeleted = True
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Plan Limit (Name: {0}, Plan Id: {1}).", Name, _planId))
        oResult.SetResponse(ResponseStatus.Error, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanError", String.Format("limitname={0}", Name))
        oResult.AppendChild(oUpdateResult)
      End If
    End If

    Return oResult
  End Function

#End Region

#Region " Constructor Method Declarations "

  ''' <summary>
  ''' Passes the shared limit identity to Core.Limit and stores the plan-specific values as given,
  ''' without checking them. The parent plan is not loaded here.
  ''' </summary>
  Friend Sub New(ByVal LimitName As String, ByVal LimitFriendlyName As String, _
    ByVal LimitDataType As DataTypeEnum, ByVal PlanId As Integer, ByVal ProviderGuid As System.Guid, _
    ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, _
    ByVal IsInstalled As Boolean, ByVal LimitValue As Long, ByVal LimitUsage As Long, _
    ByVal UnLimited As Boolean, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
    MyBase.New(LimitName, LimitFriendlyName, LimitDataType, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, CreationDate, LastModifiedDate)

    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

    _planId = PlanId
    _isInstalled = IsInstalled
    _limitValue = LimitValue
    _usageValue = LimitUsage
    _unlimited = UnLimited

  End Sub

#End Region

End Class
