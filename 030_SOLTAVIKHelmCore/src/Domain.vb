Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Helm.Core.Enumerators

''' <summary>
''' An online service of the Domain type (OnlineServiceType.Types.DOMAIN). It adds to the online
''' service what belongs to a hosted domain: its services as Domain Services, its status (kept in the
''' online service property "Status", "0" being Active, as GetHostedDomainCount counts it), its sub
''' domains and aliases, its DNS zone, and the licence check every change runs first.
''' </summary>
Public Class Domain
    Inherits OnlineService

    Private Const CLASS_NAME As String = "Domain"
    Private Const STATUS_PROPERTY As String = "Status"

    Private _services As DomainServiceCollection = Nothing
    Private _subDomains As SubDomainCollection = Nothing
    Private _aliases As DomainAliasCollection = Nothing

#Region " Constructors "

    Friend Sub New(ByVal OnlineServiceId As Int32, ByVal OnlineServiceTypeCode As Int32, ByVal Name As String, ByVal AccountId As Int32, ByVal PackageId As Int32, ByVal PlanTemplateId As Int32, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(OnlineServiceId, OnlineServiceTypeCode, Name, AccountId, PackageId, PlanTemplateId, CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' The Domain of an online service read from the database.
    ''' </summary>
    Friend Sub New(ByVal OnlineServiceRef As OnlineService)
        Me.New(OnlineServiceRef.OnlineServiceId, OnlineServiceRef.OnlineServiceType.Code, OnlineServiceRef.Name, OnlineServiceRef.AccountId, OnlineServiceRef.PackageId, OnlineServiceRef.PlanTemplateId, OnlineServiceRef.CreationDateUTC, OnlineServiceRef.LastModifiedDateUTC)
    End Sub

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' The licence check run before a domain or one of its services is created, changed or used:
    ''' the Control Server licence must be valid, and the hosted domains must stay within the
    ''' licence's MaxDomains, below it for Reached (a new domain) and not above it for Exceeded.
    ''' </summary>
    Public Shared Function CheckLicence(ByVal LimitCheck As LimitCheckEnum) As Result
        Dim m_result As New Result
        Try
            If Not LicenceEngine.GetInstance().IsValid(LicenceEngine.LicenceTypeEnum.ControlServer) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLicence", "The Control Server licence is invalid.")
                m_result.SetResponse(ResponseStatus.Failure, ResultCodeEnum.DomainFailureLicence, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
            ElseIf (LimitCheck = LimitCheckEnum.Reached AndAlso SystemSetting.HostedDomains >= SystemSetting.MaximumDomains) OrElse _
                   (LimitCheck = LimitCheckEnum.Exceeded AndAlso SystemSetting.HostedDomains > SystemSetting.MaximumDomains) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLicence", String.Format("The licensed number of Domains ({0}) has been reached.", SystemSetting.MaximumDomains))
                m_result.SetResponse(ResponseStatus.Failure, ResultCodeEnum.DomainFailureLimitsReached, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
            Else
                m_result.SetResponse(ResponseStatus.Success, ResultCodeEnum.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckLicence", String.Format("The exception {0} occurred while attempting to check the licence.", ex.Message))
            m_result.SetResponse(ResponseStatus.Failure, ResultCodeEnum.DomainFailureLicence, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
            m_result.AdvancedErrors = String.Format("The following exception occurred while attempting to check the licence: {0}.", ex.StackTrace)
        End Try
        Return m_result
    End Function

    ''' <summary>
    ''' Whether a Domain of this name is stored, whoever owns it.
    ''' </summary>
    Public Shared Function Exists(ByVal Name As String) As Boolean
        Return OnlineServiceEngine.Exists(Name, OnlineServiceType.Types.DOMAIN)
    End Function

#End Region

#Region " Properties "

    Public ReadOnly Property DomainId() As Int32
        Get
            Return OnlineServiceId
        End Get
    End Property

    ''' <summary>
    ''' The online service's services as Domain Services. IsReset reloads them from the database.
    ''' </summary>
    Public Shadows ReadOnly Property Services(ByVal IsReset As Boolean) As DomainServiceCollection
        Get
            Dim m_services As OnlineServiceServiceList = MyBase.Services(IsReset)
            If IsReset OrElse _services Is Nothing OrElse _services.Count <> m_services.Count Then
                _services = New DomainServiceCollection(m_services)
            End If
            Return _services
        End Get
    End Property

    Public Shadows ReadOnly Property Services() As DomainServiceCollection
        Get
            Return Services(False)
        End Get
    End Property

    Public ReadOnly Property Status() As DomainStatusEnum
        Get
            Dim m_property As OnlineServiceProperty = GetProperty(STATUS_PROPERTY)
            If m_property Is Nothing OrElse String.IsNullOrEmpty(m_property.Value) Then
                Return DomainStatusEnum.Active
            End If
            Return CType(Byte.Parse(m_property.Value, Globalization.CultureInfo.InvariantCulture), DomainStatusEnum)
        End Get
    End Property

    Public ReadOnly Property SubDomains() As SubDomainCollection
        Get
            If _subDomains Is Nothing Then
                _subDomains = New SubDomainCollection
                SubDomainEngine.GetInstance.GetSubDomains(OnlineServiceId, _subDomains)
            End If
            Return _subDomains
        End Get
    End Property

    Public ReadOnly Property Aliases() As DomainAliasCollection
        Get
            If _aliases Is Nothing Then
                _aliases = New DomainAliasCollection
                DomainAliasEngine.GetInstance.GetDomainAliases(OnlineServiceId, _aliases)
            End If
            Return _aliases
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Runs a method of the service or service extension whose provider is ProviderGuid, after the
    ''' licence check (OnlineService.Execute).
    ''' </summary>
    Public Function Execute2(ByVal ProviderGuid As Guid, ByVal MethodName As String) As Result
        Return Execute(ProviderGuid, MethodName)
    End Function

    Public Function Execute2(ByVal ProviderGuid As Guid, ByVal MethodName As String, ByVal Parameters As ParameterPropertyCollection) As Result
        Return Execute(ProviderGuid, MethodName, Parameters)
    End Function

    ''' <summary>
    ''' The Domain Service whose provider is ServiceGuid, or Nothing.
    ''' </summary>
    Public Shadows Function GetService(ByVal ServiceGuid As String) As DomainService
        Dim m_service As DomainService = Nothing
        Services.Contains(New Guid(ServiceGuid), m_service)
        Return m_service
    End Function

    ''' <summary>
    ''' Success while the Domain is Active; a Disabled or Parked Domain takes no sub domains or
    ''' aliases.
    ''' </summary>
    Friend Function CheckStatus() As Result
        Dim m_result As New Result
        If Status = DomainStatusEnum.Active Then
            m_result.SetResponse(ResponseStatus.Success, ResultCodeEnum.DomainSuccessStatus, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", "domainname=" & Name)
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckStatus", String.Format("The Domain {0} is not Active.", Name))
            m_result.SetResponse(ResponseStatus.Failure, ResultCodeEnum.DomainFailureStatus, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", "domainname=" & Name)
        End If
        Return m_result
    End Function

    ''' <summary>
    ''' Records the new status. Disabling an Active Domain first suspends its services on their
    ''' servers (OnlineService.Disable); the status is kept only when that succeeds.
    ''' </summary>
    Public Function SetStatus(ByVal NewStatus As DomainStatusEnum) As Result
        Dim m_result As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetStatus", String.Format("Attempting to set the status of Domain {0} to {1}.", Name, NewStatus))
        If NewStatus = DomainStatusEnum.Disabled AndAlso Status <> DomainStatusEnum.Disabled AndAlso Services.Count <> 0 Then
            m_result = Disable()
            If m_result.Status <> ResponseStatus.Success Then
                Return m_result
            End If
        End If
        Return SetProperty(STATUS_PROPERTY, SOLTAVIK.Base.Enumerators.DataTypeEnum.Integer, CByte(NewStatus).ToString(Globalization.CultureInfo.InvariantCulture))
    End Function

    Public Function CreateSubDomain(ByVal SubDomainName As String) As Result
        Dim m_subDomain As SubDomain = Nothing
        Dim m_result As Result = SubDomainEngine.GetInstance.Create(OnlineServiceId, SubDomainName, m_subDomain)
        If m_result.Status = ResponseStatus.Success AndAlso m_subDomain IsNot Nothing Then
            SubDomains.Add(m_subDomain)
        End If
        Return m_result
    End Function

    ''' <summary>
    ''' Builds the Domain's DNS zone again from its plan template's DNS templates on its first DNS
    ''' service. Overwrite replaces records that already exist.
    ''' </summary>
    Public Function RebuildDnsZone(ByVal Overwrite As Boolean) As Result
        Dim m_services As New ServiceCollection
        Dim m_limits As PackageLimitCollection = Nothing
        For Each m_service As OnlineServiceService In MyBase.Services
            m_services.Add(m_service)
        Next
        If PackageId <> Structures.VoidValue.VoidInteger Then
            m_limits = ParentPackage.GetLimits()
        End If
        Return DomainEngine.BuildDnsZone(False, Me, m_services, ParentPlanTemplate.DnsTemplates, m_limits, Overwrite)
    End Function

#End Region

End Class
