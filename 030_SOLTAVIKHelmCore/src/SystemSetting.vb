Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Core.Data

Imports System.Data.SqlClient

''' <summary>
''' Provides properties and methods that are used to interrogate the general status of the system and system settings.
''' </summary>
Public NotInheritable Class SystemSetting
  'The pass phrase registry entry path
  Private Const PassphraseRegPath As String = "Passphrase"

  'Constant string used for enabling an error to be assigned a success file for file link
  Private Const GeneralErrorFile As String = "Helm4Error"

  'Constant string used for enabling a success to be assigned a success file for link backs
  Private Const GeneralSuccessFile As String = "Helm4Success"

  'Constant string used for enabling an error to be assigned a success category enabling utilisation of default error ids
  Private Const GeneralErrorCategory As String = "ServerError"

  'Constant string used for enabling a success to be assigned a category enabling utilisation of default success ids
  Private Const GeneralSystemSuccessCategory As String = "System"

  'Constant string used for enabling a success to be assigned a category enabling utilisation of default success ids
  Private Const GeneralAppErrorCategory As String = "ApplicationError"

  'Constant string used for logging purposes
  Private Const ClassName As String = "SystemSetting"

  'Static private variable that holds the Geographic Settings
  Private Shared _geographicSettings As GeographicalSettings = Nothing

  'Static private varaible that holds the maxmium number of domains
  Private Shared _maximumDomains As Integer = Structures.VoidValue.VoidInteger

#Region "Constructor"
  Shared Sub New()
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
  End Sub
#End Region

#Region "Public Properties"

  ''' <summary>
  ''' The configuration settings of the Web Server.
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property Configuration() As Global.SOLTAVIK.Helm.Core.Configuration.ConfigurationSettings
    Get
      Dim targetSettings As Global.SOLTAVIK.Helm.Core.Configuration.ConfigurationSettings
      Dim configFileInfo As System.IO.FileInfo
      Dim configFileStream As System.IO.FileStream
      Dim configXmlReader As Xml.XmlReader
      Dim configXmlReaderSettings As Xml.XmlReaderSettings
      Dim installationPath As String

      installationPath = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath")
      configFileInfo = New System.IO.FileInfo(installationPath.TrimEnd("\") + "\server.config.xml")
      configFileStream = Nothing
      configXmlReader = Nothing
      configXmlReaderSettings = Nothing
      targetSettings = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Configuation", "Attempting retrieve the Control Server configuration settings.")

      configXmlReaderSettings = New Xml.XmlReaderSettings
      configXmlReaderSettings.IgnoreComments = True
      configXmlReaderSettings.IgnoreWhitespace = True
      Try
        configFileStream = configFileInfo.Open(System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        configXmlReader = Xml.XmlReader.Create(configFileStream, configXmlReaderSettings)

        If configXmlReader.ReadToFollowing("machine_configuration") Then
          targetSettings.Port = configXmlReader.GetAttribute("Port")
          targetSettings.Version = [Version]
          targetSettings.InternalIpAddress = configXmlReader.GetAttribute("IpAddress")
          targetSettings.ExternalIpAddress = configXmlReader.GetAttribute("ExternalIpAddress")

          If configXmlReader.ReadToDescendant("clients") Then
            If configXmlReader.ReadToDescendant("client") Then
              Do
                If [String].Compare(configXmlReader.GetAttribute("IpAddress"), targetSettings.InternalIpAddress, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                  targetSettings.LocalAccessPassword = configXmlReader.GetAttribute("Password")
                  Exit Do
                End If
              Loop While configXmlReader.ReadToNextSibling("client")
            End If
          End If
        End If
      Finally
        If Not configXmlReader Is Nothing Then
          configXmlReader.Close()
        End If
        If Not configFileStream Is Nothing Then
          configFileStream.Close()
          configFileStream.Dispose()
        End If
      End Try

      Return targetSettings
    End Get
  End Property

  ''' <summary>
  ''' The Administrator account.
  ''' </summary>
  Friend Shared ReadOnly Property Administrator() As Account
    Get
      Dim admin As Account = Nothing
      Dim result As Result = Nothing

      result = AccountEngine.GetInstance().GetAccount(Structures.VoidValue.VoidInteger, admin)
      If result.Status = ResponseStatus.Success Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Administrator", "Successfully retrieved the Administrator Account.")
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Administrator", "Failed to retrieve the Administrator Account.")
      End If
      Return admin
    End Get
  End Property

  ''' <summary>
  ''' The passphrase that is the master key used when generating users' encrypted passwords.
  ''' </summary>
  ''' <remarks>
  ''' This is an optional 'at risk' setting that should be removed after install.
  ''' </remarks>
  Friend Shared ReadOnly Property Passphrase() As String
    Get
      Dim encryptedPassphrase As String = String.Empty
      Dim assymetricEncryption As AsymmetricEncryption = Nothing

      encryptedPassphrase = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", PassphraseRegPath, "")

      If encryptedPassphrase.Length Then
        'We need to decrypt the Passphrase
        assymetricEncryption = New AsymmetricEncryption()
        encryptedPassphrase = assymetricEncryption.Decrypt(encryptedPassphrase, RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "PrivateKey"), AsymmetricEncryption.AsymmetricAlgorithmOption.RSA)
      End If

      Return encryptedPassphrase
    End Get
  End Property

  ''' <summary>
  ''' The number of hosted domains.
  ''' </summary>
  Public Shared ReadOnly Property HostedDomains() As Integer
    Get
      Return DomainEngine.GetHostedDomainCount()
    End Get
  End Property

  ''' <summary>
  ''' The upper limit of hosted domains.
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property MaximumDomains() As Integer
    Get
      If _maximumDomains = Structures.VoidValue.VoidInteger Then
        _maximumDomains = Integer.Parse(LicenceEngine.GetInstance().GetProperty("MaxDomains"))
      End If
      Return _maximumDomains
    End Get
  End Property

  ''' <summary>
  ''' Determines if the caching mechanism is enabled or not.
  ''' </summary>
  Public Shared ReadOnly Property IsCacheEnabled() As Boolean
    Get
      Return GetConfigurationSetting("Core", "IsCacheEnabled", "False")
    End Get
  End Property

  ''' <summary>
  ''' The cache refresh period.
  ''' </summary>
  Public Shared ReadOnly Property CachePeriod() As Decimal
    Get
      Dim period As Decimal = New Decimal
      period = Decimal.Parse(GetConfigurationSetting("Core", "CachePeriod", Structures.VoidValue.VoidInteger.ToString))
      If Not (period = Structures.VoidValue.VoidInteger) Then
        period /= 35999687500D
      End If
      Return period
    End Get
  End Property

  ''' <summary>
  ''' The UI culture that is used throughout the system.
  ''' </summary>
  Public Shared ReadOnly Property UICulture() As Globalization.CultureInfo
    Get
      Dim defaultUICulture As String = GetConfigurationSetting(GeneralSystemSuccessCategory, "UICulture")

      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UICulture", "Attempting to determine the default UI culture.")

      If defaultUICulture = String.Empty Then
        Return New Globalization.CultureInfo(Threading.Thread.CurrentThread.CurrentCulture.Name)
      Else
        Return New Globalization.CultureInfo(defaultUICulture)
      End If
    End Get
  End Property

  ''' <summary>
  ''' Gets the Core assembly version
  ''' </summary>
  Public Shared ReadOnly Property [Version]() As String
    Get
      Dim coreDllPath As String = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath")
      Return FileVersionInfo.GetVersionInfo(coreDllPath.TrimEnd("\") + "\bin\" + "SOLTAVIK.Helm.Core.dll").FileVersion
    End Get
  End Property

  ''' <summary>
  ''' The servers that comprise the system.
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property Servers() As ServerCollection
    Get
      Dim result As Result = Nothing
      Dim targetServers As New ServerCollection

      result = ServerEngine.GetServers(targetServers)

      If result.Status = ResponseStatus.Failure Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Servers", "Failed to retrieve the System Servers.")
      End If

      Return targetServers
    End Get
  End Property

  ''' <summary>
  ''' The services managed by the system.
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property Services(ByVal IncludeExtensions As Boolean) As ServiceCollection
    Get
      Dim result As Result = Nothing
      Dim targetServices As New ServiceCollection

      result = ServiceEngine.GetServices(Structures.VoidValue.VoidInteger, IncludeExtensions, targetServices)

      If result.Status = ResponseStatus.Failure Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Services", "Failed to retrieve the System Services.")
      End If

      Return targetServices
    End Get
  End Property

  Public Shared ReadOnly Property Services() As ServiceCollection
    Get
      Return Services(False)
    End Get
  End Property

  ''' <summary>
  ''' The service extensions managed by the system.
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property ServiceExtensions() As ServiceExtensionCollection
    Get
      Dim targetServiceExtensions As New ServiceExtensionCollection

      For Each targetService As Service In SystemSetting.Services
        For Each targetServiceExtension As ServiceExtension In targetService.Extensions
          targetServiceExtensions.Add(targetServiceExtension)
        Next
      Next

      Return targetServiceExtensions
    End Get
  End Property

  ''' <summary>
  ''' The resources managed by the system.
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property Resources() As ResourceCollection
    Get
      Dim result As Result = Nothing
      Dim targetResources As New ResourceCollection

      result = ResourceEngine.GetResources(Structures.VoidValue.VoidInteger, targetResources)

      If result.Status = ResponseStatus.Failure Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Resources", "Failed to retrieve the System Resources.")
      End If

      Return targetResources
    End Get
  End Property

  ''' <summary>
  ''' The ip addresses assigned to the system.
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property IpAddresses() As InternetProtocolAddressCollection
    Get
      Dim result As Result = Nothing
      Dim targetIpAddresses As New InternetProtocolAddressCollection

      result = InternetProtocolAddressEngine.GetIpAddresses(targetIpAddresses)

      If result.Status = ResponseStatus.Failure Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "IpAddresses", "Failed to retrieve the System IP Addresses.")
      End If

      Return targetIpAddresses
    End Get
  End Property

  ''' <summary>
  ''' All the plugins available for Notification implementation
  ''' </summary>
  Public Shared ReadOnly Property AvailablePlugins() As SOLTAVIK.Notification.NotificationPluginCollection
    Get
      Return SystemEngine.GetInstance().AvailablePlugins
    End Get
  End Property

  ''' <summary>
  ''' The server extensions loaded on the servers in the system.
  ''' </summary>
  Friend Shared ReadOnly Property ServerExtensions() As ServerExtensionCollection
    Get
      Dim targetExtensions As New ServerExtensionCollection

      For Each targetServer As Server In SystemSetting.Servers
        For Each extension As ServerExtension In targetServer.Extensions
          targetExtensions.Add(extension)
        Next
      Next

      Return targetExtensions
    End Get
  End Property

  ''' <summary>
  ''' The domains hosted by the server.
  ''' </summary>
  ''' <remarks>Domains are injected from each account that owns them.  Domains are left untouched.</remarks>
  Public Shared ReadOnly Property Domains() As DomainCollection
    Get
      Dim targetDomains As New DomainCollection
      Dim result As Result = Nothing

      For Each onlineService As OnlineService In SystemSetting.OnlineServices(1)
        targetDomains.Add(New Domain(onlineService.OnlineServiceId, onlineService.OnlineServiceType.Code, onlineService.Name, onlineService.AccountId, _
                                     onlineService.PackageId, onlineService.PlanTemplateId, onlineService.CreationDateUTC, onlineService.LastModifiedDateUTC))
      Next
      Return targetDomains
    End Get
  End Property

  ''' <summary>
  ''' The OnlineServices hosted by the server.
  ''' </summary>
  ''' <remarks>OnlineServices are injected from each account that owns them.  OnlineServices are left untouched.</remarks>
  Public Shared ReadOnly Property OnlineServices(ByVal OnlineServiceTypeCode As Integer) As SOLTAVIK.Base.HelmObjectList(Of OnlineService)
    Get
      Dim targetOnlineServices As New SOLTAVIK.Base.HelmObjectList(Of OnlineService)
      Dim result As Result = Nothing

      result = OnlineServiceEngine.GetOnlineServices(Structures.VoidValue.VoidInteger, OnlineServiceTypeCode, targetOnlineServices)
      If result.Status = ResponseStatus.Failure Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "OnlineServices", "Failed to retrieve the System OnlineServices.")
      End If

      Return targetOnlineServices
    End Get
  End Property

  ''' <summary>
  ''' The default countries, states and currencies available and used throughout the system.
  ''' </summary>
  Public Shared ReadOnly Property GeographicSettings() As GeographicalSettings
    Get
      If _geographicSettings Is Nothing Then
        _geographicSettings = New GeographicalSettings
      End If
      Return _geographicSettings
    End Get
  End Property

  ''' <summary>
  ''' The current login mode
  ''' </summary>
  Public Shared ReadOnly Property LoginMode() As LoginModeEnum
    Get
      Dim configSettingValue As String = GetConfigurationSetting("Core", "LoginMode")

      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "LoginMode", "Attempting to determine the current Login's mode.")

      If configSettingValue = String.Empty Then
        Return LoginModeEnum.Standard
      Else
        Return CType(CByte(configSettingValue), LoginModeEnum)
      End If
    End Get
  End Property

  ''' <summary>
  ''' The currently logged in user details
  ''' </summary>
  Public Shared ReadOnly Property CurrentLogin() As Login
    Get
      Dim targetLogin As Login = Nothing

      If Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated Then
        targetLogin = CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin
      End If

      Return targetLogin
    End Get
  End Property

  ''' <summary>
  ''' The currently account details
  ''' </summary>
  Public Shared ReadOnly Property CurrentAccount() As Account
    Get
      Dim targetAccount As Account = Nothing

      If Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated Then
        targetAccount = CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentAccount
      End If

      Return targetAccount
    End Get
  End Property

  ''' <summary>
  ''' The Registrars of an account
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property Registrars(ByVal AccountId As Integer) As DomainRegistration.RegistrarCollection
    Get
      Dim targetRegistrars As DomainRegistration.RegistrarCollection
      Dim result As Result = Nothing

      targetRegistrars = New DomainRegistration.RegistrarCollection
      result = DomainRegistration.RegistrarEngine.GetInstance().GetRegistrars(AccountId, targetRegistrars)
      If result.Status = ResponseStatus.Failure Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Registrars", "Failed to retrieve the Registrars.")
      End If

      Return targetRegistrars
    End Get
  End Property

  ''' <summary>
  ''' The Registrars
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property Registrars() As DomainRegistration.RegistrarCollection
    Get
      Return Registrars(-1)
    End Get
  End Property

  ''' <summary>
  ''' The Registrar Templates
  ''' </summary>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared ReadOnly Property RegistrarTemplates() As DomainRegistration.RegistrarTemplateCollection
    Get
      Dim result As Result = Nothing
      Dim targetRegistrarTemplates As New DomainRegistration.RegistrarTemplateCollection

      result = DomainRegistration.RegistrarTemplateEngine.GetInstance().GetRegistrarTemplates(targetRegistrarTemplates)
      If result.Status = ResponseStatus.Failure Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RegistrarTemplates", "Failed to retrieve the Registrar Templates.")
      End If

      Return targetRegistrarTemplates
    End Get
  End Property
#End Region

  Public Shared ReadOnly Property ControlServer() As Server
    Get
      Dim targetServer As Server = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ControlServer", "Attempting to retrieve the Control Server.")

      'We attempt to locate the control server on the specified IP addresses
      targetServer = Servers.Find(Configuration.InternalIpAddress, Net.IPAddress.Loopback.ToString)

      'If the control server isn't found then a virtual server is generated
      If targetServer Is Nothing Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ControlServer", "Failed to retrieve the Control Server. Attemptig to generate virtual Control Server...")
        targetServer = New Server(Integer.MinValue, "Virtual", String.Empty, Configuration.InternalIpAddress, Configuration.Port, Configuration.LocalAccessPassword, -1L, _
                                  Configuration.Version, DateTime.UtcNow, DateTime.UtcNow)
      Else
        'If the control server is found then we log a successful retrieval.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ControlServer", String.Format("Successfully retrieved the Control Server on IP Address {0}.", targetServer.CommunicationIp.ToString))
      End If

      Return targetServer
    End Get
  End Property

  ''' <summary>
  ''' Updates the information of each server.  This function involves performing a series of actions on each of the servers
  ''' </summary>
  Public Shared Function RefreshServers() As Result
    Dim syncronisationResults As New Result

    Try
      For Each targetServer As Server In SystemSetting.Servers
        syncronisationResults.AppendChild(targetServer.Refresh(True))
      Next

      If syncronisationResults.AllStatus = ResponseStatus.Success Then
        syncronisationResults.SetResponse(ResponseStatus.Success, 4, GeneralSuccessFile, GeneralSystemSuccessCategory)
      Else
        syncronisationResults.SetResponse(ResponseStatus.Failure, 12, GeneralErrorFile, GeneralErrorCategory)
      End If
    Catch ex As Exception
      syncronisationResults.SetResponse(ResponseStatus.Failure, 12, GeneralErrorFile, GeneralErrorCategory)
      syncronisationResults.ResponseException = ex
      syncronisationResults.AdvancedErrors = ex.ToString
    End Try

    Return syncronisationResults
  End Function

  ''' <summary>
  ''' Update the DNS records of all online services using the DNS Service Packages
  ''' </summary>
  Private Shared Sub ApplyDnsTemplatesForAccount(ByRef account As Account, ByRef indent As Integer)

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ApplyDnsTemplates", String.Format("{0}Rebuilding DNS zones for account {1} ...", Log.GetIndent(indent), account.Name))

    For Each domain As Domain In account.Domains
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ApplyDnsTemplates", String.Format("{0}Rebuilding DNS zone for domain {1} ...", Log.GetIndent(indent), domain.Name))

      Try
        Dim response As Result = domain.RebuildDnsZone(False)
        If response.Status = ResponseStatus.Failure Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ApplyDnsTemplates", String.Format("{0}Failed to rebuild DNS zone for domain {1}: {2}", Log.GetIndent(indent), domain.Name, response.ResponseException.ToString()))
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ApplyDnsTemplates", String.Format("{0}Rebuilding DNS zone for domain {1} finished", Log.GetIndent(indent), domain.Name))
        End If

      Catch ex As Exception
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ApplyDnsTemplates", String.Format("{0}Failed to rebuild DNS zone for domain {1}: {2}", Log.GetIndent(indent), domain.Name, ex.ToString))
      End Try


    Next

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ApplyDnsTemplates", String.Format("{0}Rebuilding DNS zones for child accounts ...", Log.GetIndent(indent), account.Name))

    For Each child As Account In account.Customers
      ApplyDnsTemplatesForAccount(child, indent + 1)
    Next

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ApplyDnsTemplates", String.Format("{0}Rebuilding DNS zones for child accounts finished", Log.GetIndent(indent), account.Name))

  End Sub

  ''' <summary>
  ''' Update the DNS records of all online services using the DNS Service Packages
  ''' </summary>
  Public Shared Function ApplyDnsTemplates() As Result

    Dim resp As New Result

    Try
      Dim soltavikAccount As Account = Account.Retrieve(1)

      Dim indent As Integer = 0
      ApplyDnsTemplatesForAccount(soltavikAccount, indent)

      resp.SetResponse(ResponseStatus.Success, 5, SystemSetting.GeneralSuccessFile, SystemSetting.GeneralSystemSuccessCategory)

    Catch ex As Exception
      resp.SetResponse(ResponseStatus.Failure, 94, SystemSetting.GeneralErrorFile, SystemSetting.GeneralAppErrorCategory)
      resp.ResponseException = ex
      resp.AdvancedErrors = ex.ToString()
    End Try

    Return resp

  End Function

  Public Shared Function ForceGFTPParamsUpdate() As Result
    Dim syncronisationResults As Result

    Try
      Dim hardcodedServiceProvider As Guid = New Guid("44215829-A3C6-43DA-919D-31380E0B0587")   ' ugly !!!

      Dim domains As New DomainCollection
      DomainEngine.GetDomains(1, domains)

      For Each targetDomain As Domain In domains
        For Each service As OnlineServiceService In targetDomain.Services
          If service.ProviderGuid = hardcodedServiceProvider Then
            ' We have found the Custom Domain Params at Domain level
            Dim parameters As New Base.ParameterPropertyCollection()
            parameters.Add("DomainName", targetDomain.Name)

            ' We assume the property here is a collection of ParameterProperty ...
            Dim [property] As ServiceProperty = service.GetProperty("CustomDomainProperties")
            If (Not [property] Is Nothing) Then
              parameters.Add("CustomDomainProperties", [property].Value)
            End If

            Try
              ' we execute a single service method ... a first prototype ...
              Dim tmpResult As Result = service.Execute("UpdateDomainParams", parameters)
              If tmpResult.Status = ResponseStatus.Failure OrElse tmpResult.AllStatus = ResponseStatus.Failure Then
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ForceGFTPParamsUpdate", String.Format("Error executing method 'UpdateDomainParams': {0}", tmpResult.AdvancedErrors))
              Else
                If Not tmpResult.GetBoolean Then
                  Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ForceGFTPParamsUpdate", String.Format("Updating parameters for domain {0} skipped because the domain was not found", targetDomain.Name))
                End If
              End If
            Catch ex As Exception
              Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ForceGFTPParamsUpdate", String.Format("Error executing method 'UpdateDomainParams'. Exception: {0}", ex))
            End Try

            Exit For ' we assume one GFTP Param Service for all domains - so we stop enumerating once we found it
          End If
        Next
      Next

    Catch ex As Exception
      syncronisationResults = New Result
      syncronisationResults.SetResponse(ResponseStatus.Failure, 94, GeneralErrorFile, GeneralAppErrorCategory)
      syncronisationResults.ResponseException = ex
      syncronisationResults.AdvancedErrors = ex.ToString()
      Return syncronisationResults
    End Try

    syncronisationResults = New Result
    syncronisationResults.SetResponse(ResponseStatus.Success, 5, GeneralSuccessFile, GeneralSystemSuccessCategory)
    Return syncronisationResults
  End Function

  ''' <summary>
  ''' Remove a service from plan templates
  ''' </summary>
  ''' <param name="ServiceId">The id of the service to be deleted</param>
  ''' <param name="ProviderGuid">The unique Id of the provider</param>
  ''' <returns>The result object detailing the outcome of the deletion process.</returns>
  Friend Shared Function DeleteService(ByRef ResourcesRef As ResourceCollection, ByVal ServiceId As Integer, ByVal ProviderGuid As Guid, ByVal Type As ProviderType) As Result
    Dim systemSettingResult As New Result
    Dim planTemplateResult As Result = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", String.Format("Attempting to delete the Service/Extension (Service Id: {0}, Provider Guid: {1}, Provider Type Code: {2}).", ServiceId, ProviderGuid.ToString, Type.Code))

    For Each targetPlanTemplate As PlanTemplate In SystemSetting.Administrator.PlanTemplates
      planTemplateResult = targetPlanTemplate.DeleteService(ResourcesRef, ServiceId, ProviderGuid, Type)

      If planTemplateResult.Status = ResponseStatus.Failure Then
        systemSettingResult.AppendChild(planTemplateResult)
        Exit For
      End If
    Next

    If systemSettingResult.AllStatus = ResponseStatus.Success Then
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", String.Format("Successfully deleted the Service/Extension (Service Id: {0}, Provider Guid: {1}, Provider Type Code: {2}).", ServiceId, ProviderGuid.ToString, Type.Code))
      systemSettingResult.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess", String.Format("providerguid={0}|providertypecode={1}", ProviderGuid.ToString, Type.Code))
    Else
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteService", String.Format("Failed to delete the Service/Extension (Service Id: {0}, Provider Guid: {1}, Provider Type Code: {2}).", ServiceId, ProviderGuid.ToString, Type.Code))
      systemSettingResult.SetResponse(ResponseStatus.Failure, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError", String.Format("providerguid={0}|providertypecode={1}", ProviderGuid.ToString, Type.Code))
    End If

    Return systemSettingResult
  End Function

  ''' <summary>
  ''' Get the Public Property Value of the System
  ''' </summary>
  ''' <param name="Name">The name of the Property</param>
  ''' <param name="Format">The format of the Property value</param>
  ''' <returns>A string if found or empty</returns>
  Public Shared Function GetPublicPropertyValue(ByVal Name As String, ByVal Format As String) As String
    Dim targetName As String = String.Empty

    If Name.StartsWith("currentlogin", StringComparison.CurrentCultureIgnoreCase) Then
      targetName = CurrentLogin.GetPublicPropertyValue(Name.Substring(Name.IndexOf("."c) + 1), Format)
    End If

    Return targetName
  End Function

  ''' <summary>
  ''' Sets the cache refresh period
  ''' </summary>
  ''' <param name="Period">The value of the period</param>
  ''' <returns>The result of this method</returns>
  Public Shared Function SetCachePeriod(ByVal Period As Decimal) As Result
    Return SetConfigurationSetting("Core", "CachePeriod", (Period * 35999687500D).ToString)
  End Function

  Public Shared Function EnableCache(ByVal Enable As Boolean) As Result
    Return SetConfigurationSetting("Core", "IsCacheEnabled", Enable.ToString)
  End Function

  ''' <summary>
  ''' Sets the system translator
  ''' </summary>
  ''' <param name="TranslatorRef">The translator</param>
  Public Shared Sub SetTranslator(ByRef TranslatorRef As SOLTAVIK.Language.Translator)
    Base.TranslationEngine.GetInstance().SetTranslator(TranslatorRef)
  End Sub

  ''' <summary>
  ''' Sets the current login mode
  ''' </summary>
  ''' <param name="Mode">The target Login Mode</param>
  ''' <returns>The result of this method</returns>
  Public Shared Function SetLoginMode(ByVal Mode As LoginModeEnum) As Result
    Dim systemSettingResult As New Result

    Dim targetResult As Result = Nothing
    Dim targetTestMode As Boolean = Nothing
    Dim targetCurrentMode As String = String.Empty
    Dim targetConnection As SqlConnection = Nothing
    Dim targetReturnCode As Integer
    Dim targetFailureCode As Integer

    targetTestMode = False

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("Attempting set Login Mode to {0}", Mode))

    If CoreEngine.GetInstance().IsCurrentLoginDemo Then
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", "The current Login is for Demonstration only. The Login Mode cannot be changed.")
      systemSettingResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

    Else

      Try

        'First we need to determine whether there is any need to make an update
        targetCurrentMode = GetConfigurationSetting("Core", "LoginMode")
        If targetCurrentMode <> String.Empty Then
          If CByte(targetCurrentMode) = CByte(Mode) Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("An attempt has been made to set the Login Mode to {0}, which is the current Mode. No change is required.", Mode))
            systemSettingResult.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
            targetTestMode = True
          End If
        End If

        If Not targetTestMode Then

          'If not then we need to determine if the target login mode is supported
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("Attempting to check if the target Login Mode of {0} can be supported.", Mode))
          targetConnection = New SqlConnection(HelmData.GetInstance.GetConnStr)
          targetConnection.Open()

          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("Executing stored procedure CheckLoginMode with parameters (@TargetMode: {0}).", Mode))
          targetFailureCode = Helm4DB.CheckTargetLoginMode(targetConnection, CByte(Mode), targetTestMode, targetReturnCode)

          If targetFailureCode = 0 Then
            If targetTestMode Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("The target Login Mode of {0} can is supported. Updating the configuration setting.", Mode))
              targetResult = SetConfigurationSetting("Core", "LoginMode", Convert.ToString(CByte(Mode)))
              If targetResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("Successfully set the Login Mode to {0}.", Mode))
                systemSettingResult.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
              Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("Failed to set the Login Mode to {0}.", Mode))
                systemSettingResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
              End If
            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("Unable to set the Login Mode to {0} as the current data does not support the specified Login Mode.", Mode))
              systemSettingResult.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
            End If
          Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("Failed to set the Login Mode to {0}.", Mode))
            systemSettingResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
          End If
        End If

      Catch ex As Exception
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetLoginMode", String.Format("The exception {0} occurred while attempting to set the Login Mode.", ex.Message))
        systemSettingResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        systemSettingResult.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Login Mode: {0}.", ex.StackTrace)
      Finally
        If Not targetConnection Is Nothing Then
          targetConnection.Close()
          targetConnection.Dispose()
        End If
      End Try

    End If

    Return systemSettingResult
  End Function
#Region "Configuration"

  ''' <summary>
  ''' Get a configuration setting
  ''' </summary>
  ''' <param name="Category">The Category Id of the configuration setting</param>
  ''' <param name="SettingName">The Name of the configuration setting</param>
  ''' <returns>The value of the configuration setting</returns>
  Public Shared Function GetConfigurationSetting(ByVal Category As String, ByVal SettingName As String) As String
    Return GetConfigurationSetting(Category, SettingName, String.Empty)
  End Function

  ''' <summary>
  ''' Get a Configuration setting
  ''' </summary>
  ''' <param name="Category">The Category of the configuration setting</param>
  ''' <param name="SettingName">The Name of the configuration setting</param>
  ''' <param name="DefaultValue">The default value for the configuration setting</param>
  ''' <returns>The value of the configuration setting</returns>
  Public Shared Function GetConfigurationSetting(ByVal Category As String, ByVal SettingName As String, ByVal DefaultValue As String) As String
    Dim targetConnection As New SqlConnection
    Dim reader As IDataReader = Nothing
    Dim returnCode As Integer

    GetConfigurationSetting = DefaultValue

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConfigurationSetting", "Attempting to retrieve a Configuration Setting from the database.")

    targetConnection.ConnectionString = HelmData.GetInstance().GetConnStr

    Try
      targetConnection.Open()

      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConfigurationSetting", String.Format("Executing stored procedure ConfigurationSettingGet with parameters (@Category: {0}, @SettingName: {1}).", Category, SettingName))
      returnCode = Helm4DB.ConfigurationSettingGet(targetConnection, Category, SettingName, reader)

      If returnCode = 0 Then
        If reader.Read Then
          GetConfigurationSetting = CType(reader("SettingValue"), String)
          reader.Close()
        End If
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConfigurationSetting", "The stored procedure ConfigurationSettingGet executed successfully.")
      End If

    Catch ex As SqlException
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetConfigurationSetting", "The stored procedure ConfigurationSettingGet failed with the following exceptions...")
      For Each targetSqlError As SqlError In ex.Errors
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetConfigurationSetting", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", targetSqlError.Procedure, targetSqlError.Number, targetSqlError.Message))
      Next
    Finally
      If Not reader Is Nothing Then
        reader.Dispose()
      End If
      If targetConnection.State = ConnectionState.Open Then
        targetConnection.Close()
        targetConnection.Dispose()
      End If

    End Try
  End Function

  ''' <summary>
  ''' Sets or updates a configuration setting
  ''' </summary>
  ''' <param name="Category">The category Id</param>
  ''' <param name="SettingName">The configuration setting name</param>
  ''' <param name="SettingValue">The configuration setting value</param>
  ''' <returns>The result of the operation</returns>
  Public Shared Function SetConfigurationSetting(ByVal Category As String, ByVal SettingName As String, ByVal SettingValue As String) As Result
    Dim systemSettingResult As New Result
    Dim targetConnection As New SqlConnection
    Dim targetReturnCode As Integer
    Dim targetFailureCode As Integer

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetConfigurationSetting", "Attempting to save a Configuration Setting to the database.")

    Try

      If CoreEngine.GetInstance().IsCurrentLoginDemo Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetConfigurationSetting", "The current Login is for Demonstration only. A Configuration setting cannot be set.")
        systemSettingResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      Else

        targetConnection.ConnectionString = HelmData.GetInstance.GetConnStr

        If SettingValue = String.Empty Then
          targetConnection.Open()
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetConfigurationSetting", String.Format("Executing stored procedure ConfigurationSettingDelete with parameters (@Category: {0}, @SettingName: {1}).", Category, SettingName))
          targetFailureCode = Helm4DB.ConfigurationSettingDelete(targetConnection, Category, SettingName, targetReturnCode)
        ElseIf GetConfigurationSetting(Category, SettingName) = String.Empty Then
          targetConnection.Open()
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetConfigurationSetting", String.Format("Executing stored procedure ConfigurationSettingAdd with parameters (@Category: {0}, @SettingName: {1}, @SettingValue: {2}).", Category, SettingName, SettingValue))
          targetFailureCode = Helm4DB.ConfigurationSettingAdd(targetConnection, Category, SettingName, SettingValue, targetReturnCode)
        Else
          targetConnection.Open()
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetConfigurationSetting", String.Format("Executing stored procedure ConfigurationSettingUpdate with parameters (@Category: {0}, @SettingName: {1}, @SettingValue: {2}).", Category, SettingName, SettingValue))
          targetFailureCode = Helm4DB.ConfigurationSettingUpdate(targetConnection, Category, SettingName, SettingValue, targetReturnCode)
        End If

        If targetFailureCode = 0 Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetConfigurationSetting", String.Format("Successfully set Configuration Setting {0}", SettingName))
          systemSettingResult.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess", String.Format("settingname={0}", SettingName))
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetConfigurationSetting", String.Format("Failed to set Configuration Setting {0}", SettingName))
          systemSettingResult.SetResponse(ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError", String.Format("settingname={0}", SettingName))
        End If

      End If

    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetConfigurationSetting", String.Format("An Exception occurred while attempting to set the configuration setting (Category: {0}, Setting Name: {1}): {2}", Category, SettingName, ex.Message))
      systemSettingResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      systemSettingResult.AdvancedErrors = String.Format("The following exception occurred while attempting to set a configuration setting: {0}.", ex.StackTrace)
    Finally
      If targetConnection.State = ConnectionState.Open Then
        targetConnection.Close()
        targetConnection.Dispose()
      End If
    End Try

    Return systemSettingResult
  End Function

#End Region

  ''' <summary>
  ''' Gets the current bandwidth usage for all domains
  ''' </summary>
  ''' <returns>The result of this action</returns>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared Function GetBandwidth() As Result
    Dim syncronisationResults As New Result
    Dim targetResult As Result = Nothing
    Dim targetTask As Task = Nothing
    Dim targetTasks As TaskCollection = Nothing
    Dim targetParameters As Base.ParameterPropertyCollection = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", "Attempting to retrieve Bandwidth in real-time for installed Domains.")

    If Not CoreEngine.GetInstance().IsControlServerSynchronising Then
      ' We are overriding permission checks only if we are not in the middle of synchronisation.
      CoreEngine.GetInstance.OverridePermissionChecks = True
    End If

    Try
      For Each onlineService As OnlineService In SystemSetting.OnlineServices(255)
        targetTasks = New TaskCollection
        For Each service As OnlineServiceService In onlineService.Services
          If service.IsBandwidthCollected Then
            targetTasks = New TaskCollection
            targetParameters = New Base.ParameterPropertyCollection

            ' We need to specify the LastFetchDate to the Service Provider
            targetResult = ServiceEngine.GetLatestBandwidthRetrievalDate(onlineService.OnlineServiceId, service.ServiceId)
            If targetResult.Status = ResponseStatus.Success Then
              targetParameters.Add("LastBandwidthRetrievalDate", targetResult.GetString)

              targetTask = New Task((targetTasks.Count + 1).ToString(), "BandwidthUsage", service, targetParameters, Nothing)
              targetTask.SetOnlineService(onlineService)
              targetTasks.Add(targetTask)

            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("Failed to retrieve latest Bandwidth retrieval for Service Id {0}.", service.ServiceId))
              syncronisationResults.AppendChild(targetResult)
            End If

            If targetResult.Status = ResponseStatus.Success Then
              targetResult = OnlineServiceEngine.GetBandWidth(onlineService, targetTasks)
              syncronisationResults.AppendChild(targetResult)

              If targetResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("Successfully retrieved Bandwidth in real-time for Online Service {0}.", onlineService.Key))
              Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("Failed to retrieve Bandwidth in real-time for Online Service {0}.", onlineService.Key))
              End If
            End If
          End If
        Next
      Next

      If syncronisationResults.AllStatus = ResponseStatus.Success Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", "Successfully retrieved Bandwidth for installed Domains.")
        syncronisationResults.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", "Failed to retrieved Bandwidth for all installed Domains.")
        syncronisationResults.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
      End If

    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("The exception {0} occurred while attempting to get Domain Bandwidth .", ex.Message))
      syncronisationResults.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      syncronisationResults.AdvancedErrors = String.Format("The following exception occurred while attempting to get Domain Bandwidth: {0}.", ex.StackTrace)
    Finally
      If Not CoreEngine.GetInstance().IsControlServerSynchronising Then
        CoreEngine.GetInstance.OverridePermissionChecks = False
      End If
    End Try

    Return syncronisationResults
  End Function

  ''' <summary>
  ''' Aggregate the domain usage for all domains in all plans and all reseller
  ''' </summary>
  ''' <returns>The result of this action</returns>
  Public Shared Function RefreshUsage(ByVal IsRealTime As Boolean) As Result
    Dim result As New Result
    Dim targetResult As Result = Nothing
    Dim targetAccount As Account = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", "Attempting to update the Usage figures for the System.")
    If CoreEngine.GetInstance().IsCurrentLoginDemo Then
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", "The current Login is for Demonstration only. The System's Domain Usage cannot be refreshed.")
      result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
    Else

      targetResult = AccountEngine.GetInstance().GetAccount(Structures.VoidValue.VoidInteger, targetAccount)
      If targetResult.Status = ResponseStatus.Success Then
        For Each targetPlanTemplate As PlanTemplate In targetAccount.PlanTemplates
          targetResult = targetPlanTemplate.RefreshUsage(IsRealTime)
          If targetResult.AllStatus = ResponseStatus.Failure Then
            result.AppendChild(targetResult)
          End If
        Next
      End If

      'If there are no errors and if there is an opportunity to collect in the future then allow this to happen
      If result.AllStatus = ResponseStatus.Success Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", "Successfully refreshed the usage.")
        result.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RefreshUsage", "An error occurred while attempting to refresh the usage.")
        result.SetResponse(ResponseStatus.Failure, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
      End If
    End If

    Return result
  End Function

  ''' <summary>
  ''' Gets the current diskspace usage for all domains
  ''' </summary>
  ''' <returns>The result of this action</returns>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared Function GetDiskspace() As Result
    Dim syncronisationResults As New Result
    Dim targetResult As Result = Nothing
    Dim targetTask As Task = Nothing
    Dim targetTasks As TaskCollection = Nothing
    Dim targetParameters As Base.ParameterPropertyCollection = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", "Attempting to retrieve Diskspace in real-time for installed Online Services.")

    If Not CoreEngine.GetInstance().IsControlServerSynchronising Then
      ' We are overriding permission checks only if we are not in the middle of synchronisation.
      CoreEngine.GetInstance.OverridePermissionChecks = True
    End If

    Try
      For Each onlineService As OnlineService In SystemSetting.OnlineServices(255)

        targetTasks = New TaskCollection
        For Each service As OnlineServiceService In onlineService.Services
          If service.IsDiskspaceCollected Then
            targetTasks = New TaskCollection
            targetParameters = New Base.ParameterPropertyCollection
            targetTask = New Task((targetTasks.Count + 1).ToString(), "DiskSpaceUsage", service, targetParameters, Nothing)
            targetTask.SetOnlineService(onlineService)
            targetTasks.Add(targetTask)

            targetResult = OnlineServiceEngine.GetDiskspace(onlineService, targetTasks)
            syncronisationResults.AppendChild(targetResult)

            If targetResult.Status = ResponseStatus.Success Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("Successfully retrieve Diskspace in real-time for Online Service {0}.", onlineService.Key))
            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("Failed to retrieve Diskspace in real-time for Online Service {0}.", onlineService.Key))
            End If
          End If
        Next
      Next

      If syncronisationResults.AllStatus = ResponseStatus.Success Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", "Successfully retrieved Diskspace for installed Online Services.")
        syncronisationResults.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", "Failed to retrieved Diskspace for all installed Online Services.")
        syncronisationResults.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
      End If

    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("The exception {0} occurred while attempting to get Online Services Diskspace.", ex.Message))
      syncronisationResults.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      syncronisationResults.AdvancedErrors = String.Format("The following exception occurred while attempting to get Online Services Diskspace: {0}.", ex.StackTrace)
    Finally
      If Not CoreEngine.GetInstance().IsControlServerSynchronising Then
        CoreEngine.GetInstance.OverridePermissionChecks = False
      End If
    End Try

    Return syncronisationResults
  End Function

#Region "Add"

  ''' <summary>
  ''' Adds a new server to the control server configuration
  ''' </summary>
  ''' <param name="FriendlyName">The user-supplied friendly name.</param>
  ''' <param name="IpAddress">The ip address of the server</param>
  ''' <param name="Port">The port the client will use to communicate with the server</param>
  ''' <param name="ServerPassword">The server password used for authentication</param>
  ''' <returns>The result of this action</returns>
  Public Shared Function AddServer(ByVal FriendlyName As String, ByVal IpAddress As String, ByVal Port As String, ByVal ServerPassword As String) As Result
    Dim result As New Result
    Dim targetResult As Result = Nothing
    Dim targetServer As Server = Nothing
    Dim encryptedServerPassword As String

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", String.Format("Attempting to add Server (Friendly Name: {0}, Ip Address {1}, Port {2}).", FriendlyName, IpAddress, Port))

    If CoreEngine.GetInstance.IsCurrentLoginDemo Then
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", "The current Login is for Demonstration only. A Server cannot be added.")
      result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
    Else
      If PermissionEngine.GetInstance.CheckPermission("CreateServer") Then

        Try

          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", String.Format("Preparing to check if the IP address {0} already exists.", IpAddress))
          If ServerEngine.CheckServerIpAddressExists(IpAddress) Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", String.Format("Unable to add the Server as the specified IP address {0} already exists.", IpAddress))
            result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError", String.Format("ipaddress={0}", IpAddress))
          Else

            encryptedServerPassword = CoreEngine.SymmetricEncryptionLib.Encrypt(ServerPassword)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", "Preparing to add the Server to the database.")
            targetResult = ServerEngine.Create(FriendlyName, IpAddress, Port, ServerPassword, targetServer)
            If targetResult.Status = ResponseStatus.Success Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", "Preparing to save the changes to the Control Server configuration file.")
              targetResult = CoreEngine.GetInstance.CommitConfigFileChanges()
              If targetResult.Status = ResponseStatus.Failure Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", "Failed to save the changes to the Control Server configuration file.")
                result.AppendChild(targetResult)
              End If
            Else
              result.AppendChild(targetResult)
            End If

            If result.AllStatus = ResponseStatus.Success Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", String.Format("Successfully added Server (Identity {0}, Friendly Name: {1})", targetServer.ServerId, targetServer.FriendlyName))
              result.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
              result.SetInteger(targetServer.ServerId)
            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", String.Format("Failed to add Server (Friendly Name: {0}).", FriendlyName))
              result.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
              result.AppendChild(targetResult)
            End If
          End If
        Catch ex As Exception
          Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", String.Format("The exception {0} occurred while attempting to add a Server.", ex.Message))
          result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
          result.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Server: {0}.", ex.StackTrace)
        End Try

      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddServer", String.Format("The Account Id: {0} has insufficient permissions to create a Customer.", CurrentLogin.AccountId))
        result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
      End If
    End If

    Return result
  End Function

  ''' <summary>
  ''' Adds a new resource to the system
  ''' </summary>
  ''' <param name="ResourceName">The name of the resource.</param>
  ''' <param name="Distribution">The distribution type assigned to the newly created resource.</param>
  ''' <param name="DistributeToPrimaryResource">The new resource will send the post to the next resource or the primary online service.</param>
  ''' <param name="ServicesRef">The services to be included for the new resource.</param>
  ''' <returns>The result of this action</returns>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared Function AddResource(ByVal ResourceName As String, ByVal Distribution As SOLTAVIK.Helm.Core.Enumerators.DistributionTypeEnum, ByVal DistributeToPrimaryResource As Boolean, ByRef ServicesRef As ServiceCollection) As Result
    Dim resourceResult As New Result
    Dim targetResult As Result = Nothing
    Dim targetSystemService As Service
    Dim targetSuccess As Boolean = True
    Dim targetResource As Resource = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", String.Format("Attempting to add Resource (Name: {0}, Distribution: {1}, DistributeToPrimaryResource {2}).", ResourceName, Distribution, DistributeToPrimaryResource))

    If CoreEngine.GetInstance.IsCurrentLoginDemo Then
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", "The current Login is for Demonstration only. A Resource cannot be added.")
      resourceResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
    Else
      If PermissionEngine.GetInstance.CheckPermission("CreateResource") Then
        Try
          targetResource = SystemSetting.Resources.GetByName(ResourceName)
          If targetResource Is Nothing Then
            targetResult = ResourceEngine.Create(ResourceName, ServicesRef(0).ProviderGuid, ServicesRef(0).Type.Code, 0, Distribution, DistributeToPrimaryResource, False, targetResource)
            If (targetResult.Status = ResponseStatus.Success) AndAlso Not (targetResource Is Nothing) Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", String.Format("Successfully created Resource Id {0}. Assigning {1} Services to the Resource.", targetResource.ResourceId, ServicesRef.Count))
              For Each targetSystemService In ServicesRef
                targetResult = targetResource.AssignService(targetSystemService)
                If targetResult.Status = ResponseStatus.Failure Then
                  Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", String.Format("Failed to assign Service Id {0} to Resource Id {1}.", targetSystemService.ServiceId, targetResource.ResourceId))
                  targetSuccess = False
                  Exit For
                End If
              Next
              'Save the new resource
              If targetSuccess Then
                targetResult = targetResource.Save
                If targetResult.Status = ResponseStatus.Failure Then targetSuccess = False
              End If
            Else
              targetSuccess = False
            End If

            'Generate a response
            If targetSuccess Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", String.Format("Successfully created Resource Id {0}.", targetResource.ResourceId))
              resourceResult.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
              resourceResult.SetInteger(targetResource.ResourceId)
            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", String.Format("Failed to created Resource {0}.", ResourceName))
              resourceResult.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
            End If
          Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", String.Format("Unable to create a Resource as a Resource of the name {0} already exists.", ResourceName))
            resourceResult.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
          End If

        Catch ex As Exception
          Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", String.Format("The exception {0} occurred while attempting to add a Resource.", ex.Message))
          resourceResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
          resourceResult.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Resource: {0}.", ex.StackTrace)
        End Try
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddResource", String.Format("The Account Id: {0} has insufficient permissions to add a Resource.", CurrentLogin.AccountId))
        resourceResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
      End If
    End If

    Return resourceResult
  End Function

  ''' <summary>
  ''' Adds a new Internet protocol address
  ''' </summary>
  ''' <param name="IpAddress">The new Ip Address to add</param>
  ''' <param name="IpMask">The ip mask of the Ip Address</param>
  ''' <param name="NatAddress">The natted Ip Address</param>
  ''' <param name="IsDedicatedIp">Whether the Ip address will be used for dedicated hosting</param>
  ''' <returns>The result of this action</returns>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared Function AddIpAddress(ByVal IpAddress As String, ByVal IpMask As String, ByVal NatAddress As String, ByVal IsDedicatedIp As Boolean) As Result
    Return SystemSetting.IpAddresses.Add(IpAddress, IpMask, NatAddress, IsDedicatedIp, Structures.VoidValue.VoidInteger)
  End Function

  ''' <summary>
  ''' Adds a range of new Internet Protocol Addresses
  ''' </summary>
  ''' <param name="FromIpAddress">The initial address to add</param>
  ''' <param name="EndIpValue">The final value (last octet) in the IP address range</param>
  ''' <param name="IpMask">The ipmask of the Ip Addresses</param>
  ''' <param name="NatAddress">The natted Ip Address</param>
  ''' <param name="DedicatedIp">Whether or not the Ip addresses will be used for dedicated ip address</param>
  ''' <returns>The result of this action</returns>
  ''' <exception cref="Exception">Thrown if an exception occurs (including an exception thrown by the underlying provider).</exception>
  Public Shared Function AddIpAddressRange(ByVal FromIpAddress As String, ByVal EndIpValue As Byte, ByVal IpMask As String, ByVal NatAddress As String, ByVal DedicatedIp As Boolean) As Result
    Return SystemSetting.IpAddresses.AddRange(FromIpAddress, EndIpValue, IpMask, NatAddress, DedicatedIp, Structures.VoidValue.VoidInteger)
  End Function

#End Region

  Public Shared Function ExecuteWebScheduler() As Result
    Dim result As New Result

    Try
      Dim hardcodedServiceExtensionProvider As Guid = New Guid("49F02779-7418-4A6A-8011-5873F414ADFF")   ' ugly !!!

      For Each targetOnlineServer As OnlineService In SystemSetting.OnlineServices(1)
        For Each targetService As OnlineServiceService In targetOnlineServer.Services
          For Each targetServiceExtension As OnlineServiceServiceExtension In targetService.Extensions

            If targetServiceExtension.ProviderGuid = hardcodedServiceExtensionProvider Then
              ' We have found the Web Scheduler extension so we can execute
              Dim parameters As New Base.ParameterPropertyCollection()

              result.AppendChild(targetServiceExtension.Execute("ExecuteProcess", parameters))

              If result.Status = ResponseStatus.Failure OrElse result.AllStatus = ResponseStatus.Failure Then
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ExecuteWebScheduler", String.Format("Error executing method 'ExecuteProcess': {0}", result.AdvancedErrors))
              End If

            End If
          Next
        Next
      Next

      If result.AllStatus = ResponseStatus.Success Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ExecuteWebScheduler", "Successfully started WebScheduler tasks.")
        result.SetResponse(ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ExecuteWebScheduler", "Failed to start WebScheduler tasks.")
        result.SetResponse(ResponseStatus.Failure, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
      End If

    Catch ex As Exception
      result.SetResponse(ResponseStatus.Failure, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemError")
      result.ResponseException = ex
      result.AdvancedErrors = ex.ToString
    End Try

    Return result
  End Function

End Class 'SystemSetting
