Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.DomainRegistration
Imports SOLTAVIK.Helm.Diagnostics

Partial Public NotInheritable Class Account
  Inherits HelmDataObject
#Region " General Declarations "

#Region " Class Constants "
#End Region

#End Region

#Region " Class Member Declarations "

#End Region

#Region " Class Properties "
  ''' <summary>
  ''' Gets the total bandwidth usage for the current Account.
  ''' </summary>
  Public ReadOnly Property TotalBandwidth() As Int64
    Get
      ' The setting comes back as text and is converted with CType, so a non-numeric value
      ' throws an InvalidCastException.
      Return AccountEngine.GetTotalBandWidth(Me._accountId, CType(SystemSetting.GetConfigurationSetting("System", "BandwidthBytesInOut", "2"), BandwidthBytesInOutEnum))
    End Get
  End Property

  ''' <summary>
  ''' Gets the Total account disk space usage
  ''' </summary>
  Public ReadOnly Property TotalDiskspace() As Int64
    Get
      Return OnlineServiceLimitEngine.GetTotalUsage(Me._accountId, "MaxTotalDiskspace", Guid.Empty, 0, 0)
    End Get
  End Property


  ''' <summary>
  ''' The default culture e.g. en-GB
  ''' </summary>
  ''' <value>Culture code</value>
  Public Property DefaultCulture() As String
    Get
      Dim accountProperty As AccountProperty = Me.GetProperty("DefaultCulture")
      If (accountProperty Is Nothing) Then
        ' With no stored property, a temporary en-GB property is built only to supply the
        ' default. Nothing is saved by reading.
        accountProperty = New AccountProperty("DefaultCulture", 2, "en-GB", Me._accountId, System.DateTime.Now, System.DateTime.Now)
      End If
      Return accountProperty.Value
    End Get
    Set(ByVal Value As String)
      ' The set does nothing when the value is unchanged (a case-sensitive, invariant-culture
      ' compare) or the login lacks UpdateAccount, and no error is reported in either case.
      If (String.Compare(value, Me.DefaultCulture, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount")) Then
        Dim response As SOLTAVIK.Helm.Response.Result = Me.SetProperty("DefaultCulture", 2, value)
        ' IsDirty is raised only when SetProperty succeeds.
        If (response.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success) Then
          Me.IsDirty = True
        End If
      End If
    End Set
  End Property

  Public ReadOnly Property PrimaryLogin() As Login
    Get
      Return Me.Logins(0)
    End Get
  End Property

  Public ReadOnly Property OnlineServices() As HelmObjectList(Of OnlineService)
    Get
      If Me._onlineServices Is Nothing Then
        Me._onlineServices = New HelmObjectList(Of OnlineService)()
        OnlineServiceEngine.GetOnlineServices(Me._accountId, Me._onlineServices)
      Else
        ' The engine is queried only on first access. Later reads call Clean on the cached list
        ' instead of fetching it again.
        Me._onlineServices.Clean()
      End If
      Return Me._onlineServices
    End Get
  End Property

  Public ReadOnly Property Limits() As AccountLimitCollection
    Get
      Dim limitCollection As AccountLimitCollection = New AccountLimitCollection
      For Each objPlan As Plan In Me.Plans
        For Each objPlanLimit As PlanLimit In objPlan.Limits
          Dim alreadySet As Boolean = False
          For Each objAccountLimit As PlanLimit In limitCollection
            ' The first plan wins. A later plan's limit is skipped when its name, provider GUID
            ' (compared as upper-case text), provider type code and online service type code all
            ' match a limit already collected.
            If (objPlanLimit.Name = objAccountLimit.Name AndAlso objPlanLimit.ProviderGuid.ToString.ToUpper = objAccountLimit.ProviderGuid.ToString.ToUpper AndAlso objPlanLimit.ProviderType.Code = objAccountLimit.ProviderType.Code AndAlso objPlanLimit.OnlineServiceType.Code = objAccountLimit.OnlineServiceType.Code) Then
              alreadySet = True
              Exit For
            End If
          Next
          If (Not alreadySet) Then
            limitCollection.Add(objPlanLimit)
          End If
        Next
      Next
      Return limitCollection
    End Get
  End Property

  ''' <summary>
  ''' An enumerated list of resources valid for this account
  ''' </summary>
  ''' <value>An enumerated list of resources valid for this account</value>
  ''' <remarks>Currently only used during account creation</remarks>
  Public ReadOnly Property Resources() As ResourceCollection
    Get
      Dim resourceCollection As ResourceCollection = New ResourceCollection()
      For Each objPlan As Plan In Me.Plans
        For Each objPlanTemplateResource As PlanTemplateResource In objPlan.ParentTemplate.Resources
          Dim blnIsInCollection As Boolean = False
          For Each objResource As Resource In resourceCollection
            ' Resources are de-duplicated by ResourceId alone, keeping the first plan template's
            ' entry for each id.
            If (objResource.ResourceId = objPlanTemplateResource.ResourceId) Then
              blnIsInCollection = True
              Exit For
            End If
          Next
          If (Not blnIsInCollection) Then
            resourceCollection.Add(objPlanTemplateResource)
          End If
        Next
      Next
      Return resourceCollection
    End Get
  End Property

  Public Overrides ReadOnly Property [Key]() As String
    Get
      ' The account id as text serves as the key.
      Return Me._accountId.ToString()
    End Get
  End Property
#End Region


#Region " Class Methods "
  Public Function GetOnlineService(ByVal OnlineServiceId As Integer) As OnlineService
    ' Services are keyed by id text, so the integer is converted before the lookup.
    Return Me.OnlineServices.Entry(OnlineServiceId.ToString)
  End Function

  ''' <summary>
  ''' Creates a new Registrar for the current Account.
  ''' </summary>
  ''' <param name="RegistrarGUID">The GUID Value of the Registrar to create a Registrar for. [Guid]</param>
  ''' <param name="Enabled">Whether the Registrar is to be Enabled [Boolean]</param>
  ''' <param name="AutoPay">Whether the Registrar is to be set as AutoPay [Boolean]</param>
  ''' <param name="AutoProcess">Whether the Registrar is to be Set as AutoProcess [Boolean]</param>
  ''' <param name="RegistrarRef">Returns a byRef Reference to the Newly Created Registrar [Registrar]</param>
  ''' <returns>Result Object Pertaining to the Success or Failure of the Attempted Registrar Creation. [Result]</returns>
  Public Function CreateRegistrar(ByVal RegistrarGUID As Guid, ByVal Enabled As Boolean, ByVal AutoPay As Boolean, ByVal AutoProcess As Boolean, ByRef RegistrarRef As Registrar) As Result
    'Setup objects
    Dim objResult As New Result()
    Dim objError As Result = Nothing
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateRegistrar", String.Format("Attempting to create a Registrar for Account Id {0}.", Me._accountId))

    'Ensure is not demo
    Dim objErr As Exception
    ' The demo check runs before the permission check, so a demo login gets the code 5 Generic
    ' failure even if it holds CreateRegistrar.
    If CoreEngine.GetInstance.IsCurrentLoginDemo Then
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateRegistrar", "The current Login is for Demonstration only. A Registrar cannot be created.")
      objResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      Return objResult
    End If

    'Permission Checking
    If PermissionEngine.GetInstance.CheckPermission("CreateRegistrar") Then
      'Attempt to create Registrar
      Try
        objError = RegistrarEngine.GetInstance.Create(-1, RegistrarGUID, Me.AccountId, Enabled, AutoPay, AutoProcess, RegistrarRef)
        ' A Nothing result from Create counts as a failure, the same as a non-success status.
        If objError IsNot Nothing AndAlso objError.Status = ResponseStatus.Success Then
          'Add Registrar to collection and SetObjecyStatus
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateRegistrar", String.Format("Successfully created Registrar (RegistrarId: {0}, Account Id {1}.", RegistrarRef.RegistrarId, Me.AccountId))
          objResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "RegistrarSuccess")
          ' The new registrar joins Registrars only on success, after the success response is
          ' set.
          Me.Registrars.Add(RegistrarRef)
        Else
          'Return error response
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateRegistrar", String.Format("Failed to create a Registrar for Account Id {0}.", Me._accountId))
          objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "RegistrarError")
          objResult.AppendChild(objError)
        End If
      Catch objErr
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateRegistrar", String.Format("The exception {0} occurred while attempting to create a Registar.", objErr.Message))
        'SetResponse and return exception string
        objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ' The caller receives the stack trace here, while the log line above records only the
        ' message.
        objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Registrar: {0}.", objErr.StackTrace)
      End Try
    Else
      ' This logs the current login's account id, which need not be this account's id.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateRegistrar", String.Format("The Account Id: {0} has insufficient permissions to create a Registrar.", SystemSetting.CurrentLogin.AccountId))
      objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
    End If
    Return objResult
  End Function


#End Region
End Class
