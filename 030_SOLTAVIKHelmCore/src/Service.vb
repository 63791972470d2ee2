' Models one provider service on a server and manages its whole lifecycle. It installs the service
' onto an online service and diagnoses it. It synchronises its methods, parameters, properties,
' limits and extensions with the provider on the server. It also restores an online service's data
' from a backup file, links backup services, name servers and DNS templates, and deletes the
' service together with its dependents. Related collections are loaded into private fields on
' first read and reused afterwards, and the Add methods append newly created records to the
' matching in-memory collection. The multi-step operations collect child Results into one returned
' Result and gate each later stage on its AllStatus, while broker work is sent as task collections
' through CoreEngine.
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Base.Enumerators
Imports System.IO
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Base


''' <summary>
''' Represents a service installed on a server.
''' </summary>
Public Class Service
    Inherits ServiceBase

#Region "Class Specific Declarations & Health Checks"
#Region "Class Scope Declarations"
    ''' <summary>
    ''' Passed as the class argument of every Log call in this class, so changing it changes how all
    ''' of this class's log entries are attributed.
    ''' </summary>
    Private Const ClassName As String = "Service"
    ''' <summary>
    ''' Cache behind DnsTemplates. It stays Nothing until the property is first read, and
    ''' AddDnsTemplate appends to it only once it has been loaded, so a cache that was never read is
    ''' later filled entirely from the engine.
    ''' </summary>
    Private _dnsTemplates As ServiceDnsTemplateCollection = Nothing
    ''' <summary>
    ''' Cache behind Backups, filled by ServiceBackupEngine.GetBackups on first read.
    ''' AddBackUpService adds new links to it, NameServers reads it for backup name servers, and
    ''' Delete drains it, so all of them work against this one instance.
    ''' </summary>
    Private _backupServices As ServiceBackupCollection = Nothing
    ''' <summary>
    ''' Cache behind Resources. Delete counts it to refuse deleting an installed service, then
    ''' empties it with RemoveAt(0) once each resource has dropped the service and been saved.
    ''' </summary>
    Private _resources As ResourceCollection = Nothing
    ''' <summary>
    ''' Cache behind Extensions. Availability, the Extension indexer, Refresh and Delete all reach
    ''' it through the property, so whichever of them runs first triggers the load from
    ''' ServiceExtensionEngine.
    ''' </summary>
    Private _extensions As ServiceExtensionCollection = Nothing
    ''' <summary>
    ''' Cache behind OnlineServices, loaded with the fixed False flag passed to
    ''' ServiceEngine.GetOnlineServices. Delete uses it both as a guard for installed services and
    ''' as the list of online services to detach an uninstalled one from.
    ''' </summary>
    Private _onlineServices As HelmObjectList(Of OnlineService) = Nothing
#End Region
#End Region


#Region "Constructors"
    ''' <summary>
    ''' Friend, so only code in the same assembly can create a Service. Every argument is forwarded
    ''' unchanged to ServiceBase and no related collection is loaded here, so each cache field stays
    ''' Nothing until its property is read.
    ''' </summary>
    Friend Sub New(ByVal ServiceId As Integer, _
                ByVal ServerId As Integer, _
                ByVal Name As String, _
                ByVal FriendlyName As String, _
                ByVal ProviderGuid As Guid, _
                ByVal ProviderTypeCode As Integer, _
                ByVal OnlineServiceTypeCode As Integer, _
                ByVal ProviderVersion As String, _
                ByVal IsInstalled As Boolean, _
                ByVal ProviderFriendlyName As String, _
                ByVal IsIpRequired As Boolean, _
                ByVal CreationDate As Date, _
                ByVal LastModifiedDate As Date)
        MyBase.New(ServiceId, ServerId, Name, FriendlyName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ProviderVersion, IsInstalled, ProviderFriendlyName, IsIpRequired, CreationDate, LastModifiedDate)
#Region "Constructor Code"
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
#End Region
    End Sub
#End Region


#Region "Instance Properties"
#Region "Service Properties"
    ''' <summary>
    ''' Builds a multi-line status text. The first translated line describes the service itself,
    ''' with the message chosen by IsInstalled. Each extension then adds one line, and AppendLine
    ''' comes before each extension line so no trailing newline is left. For an installed service
    ''' with two extensions, one installed and one not, the text has three lines from
    ''' ServiceSuccess, ServiceExtensionSuccess and ServiceExtensionError. Reading it loads the
    ''' Extensions cache if needed.
    ''' </summary>
    Public ReadOnly Property Availability() As String
        Get
            Dim Result As New Text.StringBuilder
            If IsInstalled Then
                Result.Append(Base.TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess", 20, String.Format("friendlyname={0}", FriendlyName)))
            Else
                Result.Append(Base.TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError", 33, String.Format("friendlyname={0}", FriendlyName)))
            End If
            For Each Extension As ServiceExtension In Extensions
                Result.AppendLine()
                If Extension.IsInstalled Then
                    Result.Append(Base.TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess", 9, String.Format("friendlyname={0}", Extension.FriendlyName)))
                Else
                    Result.Append(Base.TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError", 9, String.Format("friendlyname={0}", Extension.FriendlyName)))
                End If
            Next
            Return Result.ToString
        End Get
    End Property
    ''' <summary>
    ''' Lazily loaded. The first read creates the collection and fills it from ServiceBackupEngine
    ''' for this ServiceId. Every later read returns the same instance after calling Clean on it
    ''' instead of querying again. Resources, Extensions, DnsTemplates and OnlineServices follow the
    ''' same pattern, so a caller holding the returned reference also sees items added later through
    ''' this class.
    ''' </summary>
    Public ReadOnly Property Backups() As ServiceBackupCollection
        Get
            If _backupServices Is Nothing Then
                _backupServices = New ServiceBackupCollection
                ServiceBackupEngine.GetBackups(Me.ServiceId, _backupServices)
            Else
                _backupServices.Clean()
            End If
            Return _backupServices
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern as Backups, filled by ResourceEngine.GetResources. Delete depends on this
    ''' being one shared instance, because it removes entries from it while looping over it.
    ''' </summary>
    Public ReadOnly Property Resources() As ResourceCollection
        Get
            If _resources Is Nothing Then
                _resources = New ResourceCollection
                ResourceEngine.GetResources(Me.ServiceId, _resources)
            Else
                _resources.Clean()
            End If
            Return _resources
        End Get
    End Property

    ''' <summary>
    ''' Queries the broker on every read by running a single GetProviderLoad task for this service,
    ''' with no parameters or properties. Nothing is cached. Any status other than Success yields
    ''' -1, so callers must treat -1 as the failure marker and not as a measured load.
    ''' </summary>
    Public ReadOnly Property CurrentLoad() As Double
        Get
            Dim ReturnVal As Double
            Dim TaskResult As Result = Nothing
            Dim Tasks As New TaskCollection
            Tasks.Add("GetProviderLoad", Me, Nothing, Nothing)
            TaskResult = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)
            If TaskResult.Status = ResponseStatus.Success Then
                ReturnVal = TaskResult.GetDouble
            Else
                ReturnVal = -1
            End If
            Return ReturnVal
        End Get
    End Property

    ''' <summary>
    ''' Default indexer, so a caller can write service(guid, version) without naming the property.
    ''' It builds a filter on ProviderGuid, passing the GUID as upper-case text, and on Version,
    ''' then runs it over the Extensions cache. It returns the first match, or Nothing when the
    ''' filtered list is empty.
    ''' </summary>
    Default Public ReadOnly Property Extension(ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String) As ServiceExtension
        Get
            Dim ReturnVal As ServiceExtension = Nothing
            Dim ExtensionList As New ServiceExtensionCollection
            Dim Filter As New HelmCollectionFilter
            Filter.Criteria.Add(New HelmCollectionFilterCriteria("ProviderGuid", FilterOperators.Equals, ExtensionGuid.ToString.ToUpper))
            Filter.Criteria.Add(New HelmCollectionFilterCriteria("Version", FilterOperators.Equals, ExtensionVersion))
            Extensions.Filter(Filter, ExtensionList)
            If ExtensionList.Count <> 0 Then ReturnVal = ExtensionList.Items(0)
            Return ReturnVal
        End Get
    End Property
    ''' <summary>
    ''' Same lazy pattern, filled by ServiceExtensionEngine.GetInstance.GetExtensions. Refresh and
    ''' Delete walk this collection by index while updating or deleting items, so its contents can
    ''' change during those calls.
    ''' </summary>
    Public ReadOnly Property Extensions() As ServiceExtensionCollection
        Get
            If _extensions Is Nothing Then
                _extensions = New ServiceExtensionCollection
                ServiceExtensionEngine.GetInstance.GetExtensions(Me.ServiceId, _extensions)
            Else
                _extensions.Clean()
            End If
            Return _extensions
        End Get
    End Property
#End Region

#Region "DNS Templates"
    ''' <summary>
    ''' Same lazy pattern, filled by ServiceDnsTemplateEngine.GetDnsTemplates. Delete empties it by
    ''' repeatedly deleting item 0, which only finishes if each successful template Delete also
    ''' removes the entry from this collection.
    ''' </summary>
    Public ReadOnly Property DnsTemplates() As ServiceDnsTemplateCollection
        Get
            If _dnsTemplates Is Nothing Then
                _dnsTemplates = New ServiceDnsTemplateCollection
                ServiceDnsTemplateEngine.GetDnsTemplates(Me.ServiceId, _dnsTemplates)
            Else
                _dnsTemplates.Clean()
            End If
            Return _dnsTemplates
        End Get
    End Property
#End Region

#Region "Name Servers"
    '''-----------------------------------------------------------------------------
    ''' Name Servers
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the collection of Name Servers assigned to the Service.
    ''' </summary>
    ''' <value>Returns the collection of Name Servers assigned to the Service.</value>
    '''-----------------------------------------------------------------------------
    Public Overloads ReadOnly Property NameServers(ByVal IncludeBackupService As Boolean, _
                                    Optional ByVal NameServerMask As String = "") As NameServerCollection
        Get
            '--Create the Name Server collection to store the results then get all name servers for the Service.
            Dim Result As NameServerCollection = Nothing
            ' The single-argument NameServers overload supplies this service's own name servers
            ' for the mask. When IncludeBackupService is True, the name servers of each backup
            ' service, filtered by the same mask, are added with AddRange to that same returned
            ' collection object. Reading Backups here loads the backup cache if it is not loaded
            ' yet.
            Result = Me.NameServers(NameServerMask)
            '--If the Backup service should be taken into account then add in the Name Servers from the collection.
            If IncludeBackupService Then
                For Each Backup As ServiceBackup In Backups
                    Result.AddRange(Backup.NameServers(NameServerMask))
                Next
            End If
            Return Result
        End Get
    End Property
    '''-----------------------------------------------------------------------------
    ''' Primary Name Server
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the Primary Name Server assigned to the Service.
    ''' </summary>
    ''' <value>Returns the Primary Name Server assigned to the Service.</value>
    '''-----------------------------------------------------------------------------
    Public ReadOnly Property PrimaryNameServer(Optional ByVal NameServerMask As String = "") As NameServer
        Get
            ' Returns the first entry that the mask-filtered NameServers returns, or Nothing when
            ' it is empty. Backup services are not consulted, so a service with no name servers of
            ' its own has no primary even if its backups have some.
            Dim Results As NameServerCollection = Nothing
            Dim ReturnVal As NameServer = Nothing
            Results = Me.NameServers(NameServerMask)
            If Results.Count > 0 Then
                ReturnVal = Results.Items(0)
            End If
            Return ReturnVal
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Gets a value that indicates if the Service is being used as a Backup Service.
    ''' </summary>
    ''' <value>True if the Service is being used as a Backup Service; False otherwise.</value>
    Public ReadOnly Property IsAssignedAsBackup() As Boolean
        Get
            ' A service counts as a backup only when its type code is above 1000 and
            ' ServiceBackupEngine reports a non-zero service-set count for it. AndAlso skips the
            ' engine query entirely for codes of 1000 or less. This pairs with AddBackUpService,
            ' which accepts a backup only when its type code equals the parent's plus 1000.
            Return If(Me.Type.Code > 1000 AndAlso ServiceBackupEngine.GetServiceSetCount(Me.ServiceId) <> 0, True, False)
        End Get
    End Property

    ''' <summary>
    ''' Gets the list of Online Services that use the Service.
    ''' </summary>
    ''' <value>Returns the <see>List(Of OnlineService)</see> used by the Service.</value>
    Public ReadOnly Property OnlineServices() As HelmObjectList(Of OnlineService)
        Get
            ' Same lazy pattern as the other caches. Because the False argument to
            ' ServiceEngine.GetOnlineServices is fixed, this list always comes from that single
            ' query mode.
            If _onlineServices Is Nothing Then
                _onlineServices = New HelmObjectList(Of OnlineService)
                ServiceEngine.GetOnlineServices(Me.ServiceId, False, _onlineServices)
            Else
                _onlineServices.Clean()
            End If
            Return _onlineServices
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Gets the unique key that identifies the Service in the Session.
    ''' </summary>
    ''' <value>The unique key that identifies the Service in the Session.</value>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is just the ServiceId as text. Install and Restore join it to an online
            ' service's id or key as "Online|Service" (for example "15|42" for online service 15
            ' and service 42) to recognise an existing assignment.
            Return Me.ServiceId.ToString
        End Get
    End Property


#Region "Functional Procedures"
#Region "Install"
    ''' <summary>
    ''' Installs  a Service to Online Service.
    ''' </summary>
    Public Function Install(ByRef OnlineServiceRef As OnlineService, Optional ByVal BuildDnsZone As Boolean = True) As Result
#Region " Initialisation "
        ' Install runs in stages, each gated on the one before. The stages are: licence check,
        ' demo-login refusal, UpdateOnlineService permission, duplicate check, broker install
        ' task, optional DNS zone build, database record creation, then provision methods.
        ' ReturnVal starts as the Result returned by the licence check and is reused throughout.
        ' Broker and engine results are attached to it as children, and the final message is
        ' chosen from its AllStatus.
        Dim ReturnVal As Result = Nothing
        Dim CreateResult As Result = Nothing
        Dim Services As ServiceCollection = New ServiceCollection
        Dim Task As Task = Nothing
        Dim Tasks As TaskCollection = New TaskCollection
        Dim InstallParameters As ParameterPropertyCollection = Nothing
        Dim PublicProperties As SOLTAVIK.Base.Provider.PublicPropertiesCollection = Nothing
        Dim NewOnlineServiceService As OnlineServiceService = Nothing
        Dim UpdateDnsZone As Boolean = False
        ' Collects the provider GUID of this service and, after the record is created, the
        ' provider GUID of each of its extensions. The list then picks which plan-template methods
        ' ExecuteProvisionMethods runs.
        Dim ProviderGuids As New List(Of Guid)
#End Region
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Attempting to Install the Service Id {0} onto Domain Id {1}.", ServiceId, OnlineServiceRef.OnlineServiceId))
        '--Check that the licence limit has not been exceeded.
        ReturnVal = Domain.CheckLicence(LimitCheckEnum.Exceeded)
        ' Install passes LimitCheckEnum.Exceeded, while Restore passes LimitCheckEnum.Reached. If
        ' the check does not succeed, its Result is returned as it stands, with no further
        ' processing.
        If ReturnVal.Status = ResponseStatus.Success Then
            If CoreEngine.GetInstance.IsCurrentLoginDemo = True Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", "The current Login is for Demonstration only. The Service cannot be installed on a Domain.")
                ReturnVal.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then
                    Try
                        '--Check that the Service has not already been installed on the Domain.
                        If OnlineServiceRef.Services(True).Contains(OnlineServiceRef.OnlineServiceId.ToString & "|" & Me.Key) Then
                            '--The Service is already installed on the Domain, return and inform the user.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Cannot Install the Service Id {0} to Domain Id {1} as the Service has already been installed on the Domain.", Key, OnlineServiceRef.Key))
                            ReturnVal.SetResponse(ResponseStatus.Error, 68, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                        Else
                            '--Build up the Parameters to be sent to the Provider for installing the Service to a Domain.
                            InstallParameters = New ParameterPropertyCollection
                            ' DomainName is the only install parameter, and it is added only when
                            ' the online service is of the DOMAIN type. Any other type sends an
                            ' empty parameter collection to the provider.
                            If OnlineServiceRef.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN Then InstallParameters.Add("DomainName", OnlineServiceRef.Name)
                            '--Get a list of Services already assigned to the Domain to supply to the Provider for setting the Properties during install onto the Domain.
                            If ProviderTypeCode = ProviderTypeEnum.DNS Then
                                UpdateDnsZone = True
                            End If
                            ' Copies every service already on the online service into Services
                            ' and, in the same pass, sets UpdateDnsZone if any of them has the DNS
                            ' provider type. This adds to the check on this service's own type
                            ' just above, so either one triggers the zone build.
                            For Each ServiceService As OnlineServiceService In OnlineServiceRef.Services
                                Services.Add(ServiceService)
                                If ServiceService.ProviderTypeCode = ProviderTypeEnum.DNS Then
                                    UpdateDnsZone = True
                                End If
                            Next
                            ' This service is appended after the existing ones, so both
                            ' GetPublicProperties and BuildDnsZone see the online service as it
                            ' will be once the install succeeds.
                            Services.Add(Me)
                            '--Create and Add the Task to the collection.
                            PublicProperties = ServiceEngine.GetPublicProperties(Me, Services)
                            ' Tasks is still empty here, so this task's id is always "1". The task
                            ' carries the install parameters and the public properties gathered
                            ' from all services.
                            Task = New Task((Tasks.Count + 1).ToString, "Install", Me, InstallParameters, PublicProperties)
                            Task.SetOnlineService(OnlineServiceRef)
                            Tasks.Add(Task)
                            '--Add the Online Service level Limits.
                            If Not OnlineServiceRef.ParentPackage Is Nothing Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", "Setting Limits for Online Service creation.")
                                ' Package limits are attached only when the online service belongs
                                ' to a package. Without a ParentPackage, the task goes to the
                                ' broker with no limits.
                                Task.SetLimits(OnlineServiceRef.ParentPackage.GetLimits)
                            End If
                            '--Execute the Task within the Broker.
                            CreateResult = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)
                            '--Add the Broker result to the returned results
                            ReturnVal.AppendChild(CreateResult)
                            '--If the operation was successful then create the Online Service Service record in the database.
                            Tasks.Clear()
                            ' Tasks is cleared right after execution, so the collection no longer
                            ' holds the install task. Every step inside this block runs only if
                            ' the broker reported Success. A failed broker result has already been
                            ' appended to ReturnVal for the final AllStatus check.
                            If CreateResult.Status = ResponseStatus.Success Then
                                '--Add the Provider Guid to prevent duplication of common Provider Extension Installations.
                                ProviderGuids.Add(ProviderGuid)
                                '--Build the DNS zone for the Domain if required.
                                If BuildDnsZone AndAlso UpdateDnsZone Then
                                    ' The DNS template source depends on packaging. When PackageId
                                    ' is VoidInteger, the templates come from ParentPlanTemplate
                                    ' and no limits are passed. Otherwise they come from the
                                    ' package's plan template, together with the package limits.
                                    ' The first argument is True only when this service's own type
                                    ' is DNS. Both calls cast the online service to Domain, so a
                                    ' different online service type raises an exception that the
                                    ' Catch reports as a generic error.
                                    If OnlineServiceRef.PackageId = Structures.VoidValue.VoidInteger Then
                                        CreateResult = DomainEngine.BuildDnsZone(Type.Code = ProviderTypeEnum.DNS, CType(OnlineServiceRef, Domain), Services, OnlineServiceRef.ParentPlanTemplate.DnsTemplates, Nothing, False)
                                        ReturnVal.AppendChild(CreateResult)
                                    Else
                                        CreateResult = DomainEngine.BuildDnsZone(Type.Code = ProviderTypeEnum.DNS, CType(OnlineServiceRef, Domain), Services, OnlineServiceRef.ParentPackage.ParentPlan.ParentTemplate.DnsTemplates, OnlineServiceRef.ParentPackage.GetLimits, False)
                                        ReturnVal.AppendChild(CreateResult)
                                    End If
                                End If
                                ' CreateResult now holds either the broker result or, when a zone
                                ' was built, the zone result. A failed zone build therefore
                                ' prevents the database record from being created, even though the
                                ' provider install itself succeeded.
                                If CreateResult.Status = ResponseStatus.Success Then
                                    ' Creates the OnlineServiceService record and fills
                                    ' NewOnlineServiceService with it. Only on success is it added
                                    ' to the online service's Services, so the in-memory list
                                    ' gains the record only when the database has it too.
                                    CreateResult = OnlineServiceServiceEngine.Create(Me, OnlineServiceRef, NewOnlineServiceService)
                                    ReturnVal.AppendChild(CreateResult)
                                    If CreateResult.Status = ResponseStatus.Success Then
                                        OnlineServiceRef.Services.Add(NewOnlineServiceService)
                                        '--Add the Provider Extension Guids to the collection.
                                        For Each ServiceServiceExtension As OnlineServiceServiceExtension In NewOnlineServiceService.Extensions
                                            ProviderGuids.Add(ServiceServiceExtension.ProviderGuid)
                                        Next
                                        '--Set all the Common properties for the newly installed Service on the Domain.
                                        CreateResult = OnlineServiceEngine.ExecuteProvisionMethods(OnlineServiceRef, OnlineServiceRef.ParentPlanTemplate.Methods.GetByGuid(ProviderGuids), Nothing)
                                    End If
                                End If
                            End If
                            ' Success is judged over the whole result tree, not just the last
                            ' step. Any failed child appended above, whether from the broker, the
                            ' zone build or the record creation, sends the method to the error
                            ' message. SetServiceSettings receives ReturnVal, and its Boolean
                            ' return only decides whether the debug line is written.
                            If ReturnVal.AllStatus = ResponseStatus.Success Then
                                '--No errors were encountered, proceed with the update of the Online Service.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Successfully assigned the Service Id {0} to the Domain Id {1}.", Key, OnlineServiceRef.OnlineServiceId))
                                ReturnVal.SetResponse(ResponseStatus.Success, 19, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                                If OnlineServiceRef.SetServiceSettings(ReturnVal) Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Successfully applied the Service Settings for the Domain {0}.", OnlineServiceRef.Name))
                                End If
                            Else
                                '--Encountered an error and therefore prompt the user to try again.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("Failed to assigned the Service Id {0} to the Domain Id {1}.", Key, OnlineServiceRef.OnlineServiceId))
                                ReturnVal.SetResponse(ResponseStatus.Error, 30, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                            End If
                        End If
                    Catch exp As Exception
                        ' Any exception after the permission check, including one from the Domain
                        ' cast or from a broker call, becomes the generic error. The stack trace
                        ' goes into AdvancedErrors, apart from the translated message.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("The exception {0} occurred while attempting to assign a Service to the Domain.", exp.Message))
                        ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ReturnVal.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Service to the Domain: {0}.", exp.StackTrace)
                    End Try
                Else
                    ' Reached when the UpdateOnlineService right is missing. The current login's
                    ' AccountId is logged, and a security error is returned without touching the
                    ' provider or the database.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Install", String.Format("The Account Id: {0} has insufficient permissions to install a Service to the Domain.", Helm.Core.SystemSetting.CurrentLogin.AccountId))
                    ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If
        Return ReturnVal
    End Function
#End Region
#Region "Diagnose"
    ''' <summary>
    ''' Execute the diagnostic functionality on the Service.
    ''' </summary>
    Public Function Diagnose() As Result
#Region " Initialisation "
        Dim ReturnVal As Result = Nothing
        Dim Tasks As TaskCollection = Nothing
#End Region

        ' Diagnosis runs only for a service marked installed. It sends one Diagnose task (id "1",
        ' no parameters or properties) to the broker and returns the broker's Result unchanged. An
        ' uninstalled service gets a new error Result without any broker call. No demo-login or
        ' permission check is made on this path.
        If IsInstalled Then
            Tasks = New TaskCollection
            Tasks.Add(New Task((Tasks.Count + 1).ToString, "Diagnose", Me, Nothing, Nothing))
            ReturnVal = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)
        Else
            ReturnVal = New Result
            ReturnVal.SetResponse(ResponseStatus.Error, 68, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        End If

        Return ReturnVal
    End Function
#End Region

#Region "Refresh"
    ''' <summary>
    ''' Refresh the Service by comparing the Service installed on the Server to the records within the database.
    ''' </summary>
    ''' <param name="ForceRefresh">Specifies that no cache time should be reviewed and that a refresh will occur.</param>
    ''' <param name="Propogate">Specifies that the refresh should commence on all contained objects.</param>
    ''' <param name="IsParentRefreshing">Specifies the the parent is synchronising or not.</param>
    ''' <returns>
    ''' Returns <see cref="Result">Result</see> object that contains outcome(s) of the operation.
    ''' </returns>
    ''' <remarks>
    ''' This function synchronises the Service with the underlying Provider.
    ''' </remarks>
    Public Function Refresh(ByVal ForceRefresh As Boolean, ByVal Propogate As Boolean, ByVal IsParentRefreshing As Boolean) _
        As Result
#Region " Initialisation "
        ' x is the shared index for the three remove-while-iterating loops (parameters, methods,
        ' properties) and for the extension status loop. Each loop resets it to 0 before it
        ' starts.
        Dim x As Integer
        Dim ReturnVal As New Result
        Dim Synchronise As Boolean = True
        Dim LastSynchronisedDate As String
        Dim ModuleMethod As ModuleMethod = Nothing
        Dim ModuleMethodParamter As ProviderMethodParameter = Nothing
        Dim OperationResult As Result = Nothing
        Dim Provider As Provider = Nothing
        Dim ExpiryDate As Long
        Dim ServiceExtension As ServiceExtension = Nothing
        Dim ServiceMethod As ServiceMethod = Nothing
        Dim ServiceMethodParameter As ServiceMethodParameter = Nothing
        ' These lists record what the provider currently reports, so rows in the database that
        ' match none of them can be deleted afterwards. Method keys are "ModuleGuid|Name",
        ' parameter keys are "ParameterId|Name", and property keys are the ServiceProperty Key.
        Dim ProviderMethods As New List(Of String)
        Dim ServiceMethodParameters As New List(Of String)
        Dim ServiceProperties As New List(Of String)
        Dim CurrentProperty As ServiceProperty = Nothing
        Dim ProviderExtensions As ProviderExtensionCollection = Nothing
#End Region
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", _
                  String.Format("Starting refresh for Service (Service Id: {0}, Friendly Name: {1}, Force: {2}).", Me.ServiceId, _
                                Me.FriendlyName, ForceRefresh.ToString))
        ' When the parent server is already synchronising and this call did not come from it, the
        ' refresh is skipped. The skip still gets a Success status with its own message, so it
        ' does not count as a failure for callers.
        If ParentServer.IsSynchronising AndAlso Not IsParentRefreshing Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Unable to start refresh for Service {0} as a refresh is currently in progress on the parent Server.", Key))
            ReturnVal.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess", String.Format("friendlyname={0}", FriendlyName))
        Else
            ' Inside this Try, permission checks are switched off for a standalone refresh and
            ' switched back on in the Finally, even after an exception. When a parent is
            ' refreshing, the flag is left exactly as the parent set it.
            Try
                '--Set the Permission checks are not required if a Parent object has started the refresh for all of its Services.
                If Not IsParentRefreshing Then CoreEngine.GetInstance.OverridePermissionChecks = True
                '--Get the ServerProvider for the refresh.
                OperationResult = ProviderEngine.GetProvider(ParentServer, ProviderGuid, Version, Provider)
                ' A non-null provider from ProviderEngine means the provider is present on the
                ' server. The service is therefore marked installed and saved before anything
                ' else. If that Save fails, nothing further is synchronised and only the save
                ' error is recorded.
                If OperationResult.Status = ResponseStatus.Success AndAlso Not Provider Is Nothing Then
                    '--An Installed ServerProvider was returned therefore update the State and then save the changes.
                    SetIsInstalled(True)
                    OperationResult = Save()
                    '--If the Save was successful and the ForceRefresh is not enabled then check to see if a sync is required.
                    If OperationResult.Status = ResponseStatus.Success Then
                        If Not ForceRefresh Then
                            ' Without ForceRefresh, the decision compares tick counts. The
                            ' LastSynchronisedDate attribute of the config-file entry is compared
                            ' with the server's LastSynchronisedDateUTC ticks, and synchronisation
                            ' is skipped when the server's value is not larger. An empty attribute
                            ' becomes -1, so any non-negative server tick count is larger and a
                            ' sync follows. For example, stored 500 and server 400 skips, while
                            ' stored 500 and server 600 syncs.
                            LastSynchronisedDate = CoreEngine.GetInstance.GetServiceFromConfigFile(ParentServer, ProviderGuid, Version).Attributes("LastSynchronisedDate").Value
                            If LastSynchronisedDate = String.Empty Then
                                ExpiryDate = -1
                            Else
                                ExpiryDate = Long.Parse(LastSynchronisedDate)
                            End If
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The Control Server last synchronised with the Server at {0}.", ExpiryDate.ToString("yyyy-MM-dd HH:mm:ss.ff")))
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The Server was last synchronised by a Control Server at {0}.", ParentServer.LastSynchronisedDateUTC.ToString("yyyy-MM-dd HH:mm:ss.ff")))
                            If ParentServer.LastSynchronisedDateUTC.Ticks <= ExpiryDate Then
                                Synchronise = False
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "The Service does not require synchronisation.")
                                ' Even when no sync is needed, the service is written back to the
                                ' config file with the server's CacheTicks. A failure there is
                                ' recorded, and Synchronise is already False in either case.
                                OperationResult = CoreEngine.AddServiceToConfigFile(ParentServer, ProviderGuid, Version, False, False, ParentServer.CacheTicks)
                                If OperationResult.Status = ResponseStatus.Error Then
                                    ReturnVal.AppendChild(OperationResult)
                                    Synchronise = False
                                End If
                            End If
                        End If
                        If Synchronise Then
                            ' Provider, methods, properties and limits are rebuilt only when
                            ' CompareDottedNumber of the provider's version against the stored
                            ' Version is zero or more, or when the refresh is forced. Otherwise
                            ' control skips straight to the config-file and extension steps
                            ' further down.
                            If (Utility.CompareDottedNumber(Provider.Version, Version) >= 0) OrElse ForceRefresh Then
                                '--New version of the Provider detected, hence update the Provider within the Helm database.
                                OperationResult = ProviderEngine.UpdateProvider(Provider, ParentServer)
                                If OperationResult.Status = ResponseStatus.Error Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Failed to update the Provider.")
                                    ReturnVal.AppendChild(OperationResult)
                                End If
                                '--If the update of the Provider was successful then read the methods.
                                If OperationResult.Status = ResponseStatus.Success Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Starting Service Methods synchronisation.")
                                    '--Loop through Provider Methods and add or update records within the Helm.ServiceMethod table.
                                    For Each ProviderMethod As ProviderMethod In Provider.Methods
                                        ' Each provider method's "ModuleGuid|Name" key is recorded
                                        ' before its module method is looked up. The method
                                        ' deletion pass later removes every ServiceMethod whose
                                        ' key is missing from this list.
                                        ProviderMethods.Add(ProviderMethod.ModuleGuid.ToString & "|" & ProviderMethod.Name)
                                        '--Find the correct ServiceMethod provider based upon the Guid.
                                        OperationResult = ModuleMethodEngine.GetInstance.GetMethod(Provider.ProviderGuid, ProviderMethod.Name, ModuleMethod)
                                        If OperationResult.Status = ResponseStatus.Success Then
                                            '--Find the Method within the ServiceMethod object.
                                            If Me.Method(ModuleMethod.Name) Is Nothing Then
                                                '--A Method does not exist therefore create a new one.
                                                OperationResult = ServiceMethodEngine.GetInstance.Create(Me, ModuleMethod, ProviderMethod.IsSubDomainListRequired, ProviderMethod.IsDomainAliasListRequired, ServiceMethod)
                                            Else
                                                '--Update the Method if required.
                                                ServiceMethod = Me.Method(ModuleMethod.Name)
                                                ' An existing method only has its domain-alias and
                                                ' sub-domain flags reset from the provider, and is
                                                ' then saved. Nothing else about it is changed here.
                                                ServiceMethod.SetDomainAliasesRequired(ProviderMethod.IsDomainAliasListRequired)
                                                ServiceMethod.SetSubDomainsRequired(ProviderMethod.IsSubDomainListRequired)
                                                OperationResult = ServiceMethod.Save()
                                            End If
                                            '--Check if the creation / update of the ServiceMethod was successful or not.
                                            If OperationResult.Status = ResponseStatus.Success Then
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Starting Service Method Parameters synchronisation.")
                                                ' Only provider parameters that also exist on the
                                                ' ModuleMethod are handled. The ModuleMethod
                                                ' parameter's "ParameterId|Name" key is kept so the
                                                ' pass below leaves it alone. A
                                                ' ServiceMethodParameter is created when none of the
                                                ' method's parameters matches
                                                ' "ProviderMethodId|Name".
                                                For Each ParameterProperty As ProviderMethodParameter In ProviderMethod.Parameters
                                                    '--Check that the ProviderMethodParameter exists within the ModuleMethod on the control panel database.
                                                    If ModuleMethod.Parameters.Find(ParameterProperty.Name, ModuleMethodParamter) Then
                                                        ServiceMethodParameters.Add(ModuleMethodParamter.ParameterId.ToString & "|" & ModuleMethodParamter.Name)
                                                        '--Create the ServiceMethodParameter if it does not exist already.
                                                        If Not ServiceMethod.GetParameters(False).Contains(ModuleMethodParamter.ProviderMethodId & "|" & ModuleMethodParamter.Name) Then
                                                            OperationResult = ServiceMethodParameterEngine.GetInstance.Create(ServiceMethod, ModuleMethodParamter, ServiceMethodParameter)
                                                            If OperationResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(OperationResult)
                                                        End If
                                                    End If
                                                Next
                                                ' The parameter deletion pass runs only if nothing
                                                ' has failed so far in the whole refresh, not just
                                                ' for this method. The key list is cleared at the
                                                ' end of the pass, ready for the next method.
                                                If ReturnVal.AllStatus = ResponseStatus.Success Then
                                                    '--Loop through all ServiceMethodParameters and see if are no longer present. If not then delete them.
                                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Starting deletion of old Service Methods.")
                                                    ' The index advances only when a parameter is kept
                                                    ' or its Delete fails. After a successful delete,
                                                    ' the same index is read again, so the loop relies
                                                    ' on Delete removing the parameter from what
                                                    ' GetParameters(False) returns.
                                                    x = 0
                                                    Do While x < ServiceMethod.GetParameters(False).Count
                                                        ServiceMethodParameter = ServiceMethod.GetParameters(False).Item(x)
                                                        If ServiceMethodParameters.Contains(ServiceMethodParameter.ParameterId & "|" & ServiceMethodParameter.Name) Then
                                                            x = x + 1
                                                        Else
                                                            OperationResult = ServiceMethodParameter.Delete()
                                                            If OperationResult.Status = ResponseStatus.Error Then
                                                                x = x + 1
                                                                ReturnVal.AppendChild(OperationResult)
                                                            End If
                                                        End If
                                                    Loop
                                                    ServiceMethodParameters.Clear()
                                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed deletion of old Service Methods.")
                                                End If
                                            Else
                                                ReturnVal.AppendChild(OperationResult)
                                            End If
                                        Else
                                            ReturnVal.AppendChild(OperationResult)
                                        End If
                                    Next
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed Service Methods synchronisation.")
                                    '--Loop through all ServiceMethods and see if are no longer present. If not then delete them.
                                    If ReturnVal.AllStatus = ResponseStatus.Success Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Starting deletion of old Service Methods.")
                                        x = 0
                                        ' Same remove-while-iterating pattern over Methods. Take
                                        ' methods A, B and C where only B is obsolete: x goes from
                                        ' 0 to 1, stays at 1 while B is deleted, and, if that
                                        ' delete removes B from Methods, C shifts into slot 1 and
                                        ' is checked next. A failed delete moves past the method
                                        ' and records the error.
                                        Do While x < Methods.Count
                                            ServiceMethod = Methods.Item(x)
                                            If ProviderMethods.Contains(ServiceMethod.ModuleGuid.ToString & "|" & ServiceMethod.Name) Then
                                                x = x + 1
                                            Else
                                                OperationResult = ServiceMethod.Delete()
                                                If OperationResult.Status = ResponseStatus.Error Then
                                                    x = x + 1
                                                    ReturnVal.AppendChild(OperationResult)
                                                End If
                                            End If
                                        Loop
                                        ProviderMethods.Clear()
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed deletion of old Service Methods.")
                                    End If
                                End If
                                '--Loop through the Server Provider Properties and either update or insert the values into the system database.
                                If ReturnVal.AllStatus = ResponseStatus.Success Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Updating Service Properties.")
                                    ' Properties are updated here but never created, so a provider
                                    ' property with no matching ServiceProperty is skipped. A
                                    ' matched property takes every attribute from the provider and
                                    ' is saved on its own, and its Key is recorded so the deletion
                                    ' pass keeps it.
                                    For Each ProviderProperty As SOLTAVIK.Base.Provider.ProviderProperty In Provider.Properties
                                        If Properties.Contains(ProviderProperty.Name, ServiceId, CurrentProperty) Then
                                            ServiceProperties.Add(CurrentProperty.Key)
                                            CurrentProperty.FriendlyName = ProviderProperty.FriendlyName
                                            CurrentProperty.SetIsPublic(ProviderProperty.IsPublic)
                                            CurrentProperty.SetIsRequired(ProviderProperty.IsRequired)
                                            CurrentProperty.SetMaximumValue(ProviderProperty.MaxValue)
                                            CurrentProperty.SetMinimumValue(ProviderProperty.MinValue)
                                            CurrentProperty.SetPossibleValues(ProviderProperty.PossibleValues)
                                            CurrentProperty.SetRegularExpression(ProviderProperty.RegularExpression)
                                            CurrentProperty.SetType(ProviderProperty.Type)
                                            CurrentProperty.SetEnabledTags(ProviderProperty.AllowTagText)
                                            CurrentProperty.SetPermittedTags(ProviderProperty.PermittedTags)
                                            OperationResult = CurrentProperty.Save()
                                            If OperationResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(OperationResult)
                                        End If
                                    Next
                                    '--Loop through all ServiceProperties and determine if any properties need to be deleted from the system database.
                                    If ReturnVal.AllStatus = ResponseStatus.Success Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Starting deletion of obsolete Service Properties.")
                                        ' When the provider requires an IP address, the key
                                        ' "IpAddress|" plus the ServiceId (for example
                                        ' "IpAddress|42") is added to the keep-list, so a property
                                        ' with that key survives the deletion pass. The loop that
                                        ' follows uses the same index rule as the method and
                                        ' parameter passes.
                                        If Provider.IsIpAddressRequired Then ServiceProperties.Add(String.Format("IpAddress|{0}", Me.ServiceId))
                                        x = 0
                                        Do While x < Properties.Count
                                            If ServiceProperties.Contains(Properties()(x).Key) Then
                                                x = x + 1
                                            Else
                                                OperationResult = Properties()(x).Delete()
                                                If OperationResult.Status = ResponseStatus.Error Then
                                                    x = x + 1
                                                    ReturnVal.AppendChild(OperationResult)
                                                End If
                                            End If
                                        Loop
                                    End If
                                End If
                                '--Get the Service Limits and ensure any removed or updated Limits are enforced on the system database.
                                If ReturnVal.AllStatus = ResponseStatus.Success Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Starting update of Service Limits.")
                                    ' Limits are updated before the provider interface. If the
                                    ' interface update fails, that error is recorded, but the
                                    ' limit changes already made stay in place.
                                    OperationResult = ServiceEngine.UpdateServiceLimits(Provider, Me)
                                    If OperationResult.Status = ResponseStatus.Success Then
                                        OperationResult = ProviderEngine.UpdateProviderInterface(Provider, ForceRefresh)
                                        '--Error has occured in the creation of the template on the filesystem.
                                        If OperationResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(OperationResult)
                                    Else
                                        ReturnVal.AppendChild(OperationResult)
                                    End If
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed update of Service Limits.")
                                End If
                                '--With the refresh complete update the Provider Version with the value from the ServerProvider and save the changes.
                                If ReturnVal.AllStatus = ResponseStatus.Success Then
                                    ' The stored Version is replaced with the provider's version
                                    ' only after every earlier step has succeeded. A failed
                                    ' refresh therefore keeps the old version, and the next run
                                    ' compares against it again. The server's config settings are
                                    ' updated here only for a standalone refresh.
                                    SetVersion(Provider.Version)
                                    OperationResult = Save()
                                    If OperationResult.Status = ResponseStatus.Success Then
                                        ' When a parent is refreshing, OperationResult keeps the
                                        ' Save result, so the next line sees the save status
                                        ' instead of a config-settings status.
                                        If Not IsParentRefreshing Then OperationResult = ParentServer.UpdateConfigSettings()
                                        If OperationResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(OperationResult)
                                    Else
                                        ReturnVal.AppendChild(OperationResult)
                                    End If
                                End If
                            End If
                            '--Check to see if everything was successful before updating the LastSynchronisedFrom date.
                            If ReturnVal.AllStatus = ResponseStatus.Success Then
                                ' With everything so far successful, the config-file entry is
                                ' written with the server's CacheTicks. CommitConfigFileChanges is
                                ' called only for a standalone refresh, so during a parent refresh
                                ' the entry is written but not committed here.
                                OperationResult = CoreEngine.AddServiceToConfigFile(ParentServer, ProviderGuid, Version, False, False, ParentServer.CacheTicks)
                                If OperationResult.Status = ResponseStatus.Success Then
                                    If Not IsParentRefreshing Then
                                        OperationResult = CoreEngine.GetInstance.CommitConfigFileChanges
                                        If OperationResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(OperationResult)
                                    End If
                                Else
                                    ReturnVal.AppendChild(OperationResult)
                                End If
                                '--Updating Extensions for the Service if required.
                                If OperationResult.Status = ResponseStatus.Success AndAlso Propogate Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", _
                                              String.Format("Starting synchronisation of the Service Extensions installed on Service. {0} Service Extensions will be affected.", Me.Extensions.Count))
                                    If ForceRefresh Then
                                        ProviderExtensions = New ProviderExtensionCollection
                                        OperationResult = ProviderExtensionEngine.GetProviderExtensions(Provider, ProviderExtensions)
                                        If OperationResult.Status = ResponseStatus.Success Then
                                            '--Attempt to create or update the Extensions.
                                            For Each Extension As ProviderExtension In ProviderExtensions
                                                ' A known extension is refreshed with True as its
                                                ' second argument. An unknown one is created from
                                                ' the provider extension. Failures of either kind
                                                ' are logged with the upper-case GUID and version
                                                ' and then recorded.
                                                If Me.Extensions.Contains(Extension.ExtensionGuid, ServiceExtension) Then
                                                    OperationResult = ServiceExtension.Refresh(ForceRefresh, True)
                                                    If OperationResult.Status = ResponseStatus.Error Then
                                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to synchronise Service Extension (Guid: {0}, Version: {1})", _
                                                                                                                               Extension.ExtensionGuid.ToString.ToUpper, _
                                                                                                                               Extension.Version))
                                                        ReturnVal.AppendChild(OperationResult)
                                                    End If
                                                Else
                                                    '--Create the new Service Extension.
                                                    OperationResult = ServiceExtensionEngine.GetInstance.Create(Me, Extension, ServiceExtension)
                                                    If OperationResult.Status = ResponseStatus.Error Then
                                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to create Service Extension (Guid: {0}, Version: {1}).", _
                                                                                                                            Extension.ExtensionGuid.ToString.ToUpper, _
                                                                                                                            Extension.Version))
                                                        ReturnVal.AppendChild(OperationResult)
                                                    End If
                                                End If
                                            Next
                                            '--Loop through the Extensions and see if any Service Extensions exist that are not installed on the Service.
                                            If OperationResult.Status = ResponseStatus.Success Then
                                                ' An extension whose "UPPERCASEGUID|Version" key is
                                                ' not in the provider's list is marked uninstalled
                                                ' and saved rather than deleted, so x advances on
                                                ' every iteration. This pass runs only if the last
                                                ' create or refresh in the loop above left a
                                                ' successful OperationResult.
                                                x = 0
                                                Do While x < Extensions.Count
                                                    ServiceExtension = Extensions.Item(x)
                                                    If Not ProviderExtensions.Contains(ServiceExtension.ProviderGuid.ToString.ToUpper & "|" & ServiceExtension.Version) Then
                                                        '--Set the removed Service Extensions to IsInstalled = False.
                                                        ServiceExtension.SetIsInstalled(False)
                                                        OperationResult = ServiceExtension.Save
                                                        If OperationResult.Status = ResponseStatus.Success Then
                                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Successfully set the Service Extension (Guid: {0}, Version: {1}) status to uninstalled.", _
                                                                                                                                ServiceExtension.ProviderGuid.ToString, _
                                                                                                                                ServiceExtension.Version))
                                                        Else
                                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to set the Service Extension (Guid: {0}, Version: {1}) status to uninstalled.", _
                                                                                                                                ServiceExtension.ProviderGuid.ToString, _
                                                                                                                                ServiceExtension.Version))
                                                            ReturnVal.AppendChild(OperationResult)
                                                        End If
                                                    End If
                                                    x = x + 1
                                                Loop
                                            End If
                                        End If
                                    Else
                                        For Each ServiceExtension In Me.Extensions
                                            OperationResult = ServiceExtension.Refresh(ForceRefresh, IsParentRefreshing)
                                            If OperationResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(OperationResult)
                                        Next
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed synchronisation of the Service Extensions installed on the Service.")
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Reached when the Save after marking the service installed did not
                        ' succeed. Only an Error status is recorded.
                        If OperationResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(OperationResult)
                    End If
                Else
                    '--Provider does not exist therefore set the state to not installed.
                    SetIsInstalled(False)
                    ' With no provider on the server, the service stays in the database but is
                    ' flagged uninstalled. That flag later lets Delete skip its usage guards and
                    ' detach the service from online services instead.
                    OperationResult = Save()
                    If OperationResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(OperationResult)
                End If
                ' The final message reflects the whole result tree, so a single failed child
                ' anywhere in the synchronisation turns the refresh into an error.
                If ReturnVal.AllStatus = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Successfully completed refresh for Service (Service Id: {0}, Friendly Name: {1}).", ServiceId, FriendlyName))
                    ReturnVal.SetResponse(ResponseStatus.Success, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to refresh Service (Service Id: {0}, Friendly Name: {1}).", ServiceId, FriendlyName))
                    ReturnVal.SetResponse(ResponseStatus.Error, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                End If
            Catch exp As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The exception {0} occurred while attempting to refresh of the Service Id {1}.", exp.Message, ServiceId))
                ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ReturnVal.AdvancedErrors = String.Format("The following exception occurred while attempting to refresh Service Id {0}: {1}.", ServiceId, exp.StackTrace)
            Finally
                ' Resets the permission-check flag only for a standalone refresh, matching where
                ' it was set. A parent's setting therefore survives the refreshes of its children.
                If Not IsParentRefreshing Then CoreEngine.GetInstance.OverridePermissionChecks = False
            End Try
        End If
        Return ReturnVal
    End Function
#End Region

#Region "Restore"
    ''' <summary>
    ''' Restores a Domain, FTP, Mailbox and all other methods that were created with the Service from the designated time stamp.
    ''' </summary>
    Public Overloads Function Restore(ByRef OnlineServiceRef As OnlineService, ByVal TimeStamp As String) As Result
        ' Convenience overload. AllowReferenceNull becomes the delete option used if an existing
        ' OnlineServiceService record has to be replaced.
        Return Restore(OnlineServiceRef, TimeStamp, Enumerators.DeleteOptionsEnum.AllowReferenceNull)
    End Function

    ''' <summary>
    ''' Restores an online service's data for this provider from a backup file. It reads the file,
    ''' converts it to Base64 and sends it to the broker as the RestoreData parameter of a single
    ''' Restore task. After a successful restore it makes sure a matching OnlineServiceService
    ''' record exists, and restores backup services when a record was created.
    ''' </summary>
    Public Overloads Function Restore(ByRef OnlineServiceRef As OnlineService, ByVal TimeStamp As String, ByVal DeleteOptions As DeleteOptionsEnum) As Result
#Region " Initialisation "
        Dim ReturnVal As Result = Nothing
        Dim ServiceServiceBackupResult As Result = Nothing
        Dim Tasks As TaskCollection = Nothing
        Dim RestoreTask As Task = Nothing
        Dim RestoreTaskParams As ParameterPropertyCollection = Nothing
        Dim RestorePath As New Text.StringBuilder
        Dim Xml As Xml.XmlDocument = Nothing
        Dim FileInfo As FileInfo = Nothing
        Dim FileStream As FileStream = Nothing
        Dim OnlineServiceService As OnlineServiceService = Nothing
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Attempting to restore data for Domain Id {0} via Service Id {1} at timestamp {2}.", OnlineServiceRef.Key, Key, TimeStamp))
        ' Looks up any existing record by the upper-case provider GUID before any checks. It can
        ' be Nothing, in which case public properties are built without it and a new record is
        ' created after the restore.
        OnlineServiceService = OnlineServiceRef.GetService(ProviderGuid.ToString.ToUpper)
        '--Check that the licence limit has not been reached.
        ReturnVal = Domain.CheckLicence(LimitCheckEnum.Reached)
        ' If the licence check with LimitCheckEnum.Reached does not succeed, its Result is
        ' returned as it stands. On success, that same Result is used for the demo and permission
        ' refusals below.
        If ReturnVal.Status = ResponseStatus.Success Then
            If CoreEngine.GetInstance.IsCurrentLoginDemo = True Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", "The current Login is for Demonstration only. Domain data cannot be restored via the Service.")
                ReturnVal.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then
                    '--Calculate the path to the Domain Backup that should be used as a restore point.
                    RestorePath.Append(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "BackUpPath"))
                    ' The restore path is the registry BackUpPath, then the online service name,
                    ' the upper-case provider GUID and the TimeStamp folder, ending in data.xml.
                    ' With BackUpPath D:\Bk, name site1 and timestamp T1, the path is
                    ' D:\Bk\site1\<GUID>\T1\data.xml. The separator after BackUpPath is added
                    ' here, so a trailing backslash in the registry value gives a doubled one.
                    RestorePath.AppendFormat("\{0}\{1}\{2}\data.xml", OnlineServiceRef.Name, ProviderGuid.ToString.ToUpper, TimeStamp)
                    '--Create the FileInfo object to use to restore the information and check that the file exists.
                    FileInfo = New FileInfo(RestorePath.ToString)
                    If FileInfo.Exists Then
                        Xml = New Xml.XmlDocument
                        ' Clearing XmlResolver stops Load from fetching external DTDs or entities
                        ' that the backup file refers to.
                        Xml.XmlResolver = Nothing
                        Tasks = New TaskCollection
                        '--Open the FileStream and save its contents into the XmlDocument.
                        FileStream = FileInfo.Open(FileMode.Open, FileAccess.Read, FileShare.None)
                        Try
                            Xml.Load(FileStream)
                        Finally
                            FileStream.Close()
                            FileStream.Dispose()
                        End Try
                        '--Create the Restore Task object.
                        RestoreTaskParams = New ParameterPropertyCollection
                        ' The whole XML document is sent as the Base64 text of the bytes from
                        ' Result.ConvertXmlToByteArray.
                        RestoreTaskParams.Add(New ParameterProperty("RestoreData", Convert.ToBase64String(Result.ConvertXmlToByteArray(Xml))))
                        RestoreTask = New Task((Tasks.Count + 1).ToString, "Restore", Me, RestoreTaskParams, OnlineServiceServiceEngine.GetPublicProperties(OnlineServiceService, OnlineServiceRef.Services))
                        RestoreTask.SetOnlineService(OnlineServiceRef)
                        Tasks.Add(RestoreTask)
                        ' ReturnVal is replaced by the broker result here, so the licence-check
                        ' Result is no longer part of what is returned.
                        ReturnVal = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)
                        '--If a successful restore then recreate the service, all other backed up methods and add this service to the OnlineService.
                        If ReturnVal.Status = ResponseStatus.Success Then
                            '--Recreate the Service within the database.
                            If OnlineServiceService Is Nothing Then
                                ServiceServiceBackupResult = OnlineServiceServiceEngine.Create(Me, OnlineServiceRef, OnlineServiceService)
                            Else
                                '--Delete or update the OnlineServiceService record in the database depending upon the value of the returned OnlineServiceService.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Successfully restored data for Domain Id {0} on Domain Service {1}.", OnlineServiceRef.Key, OnlineServiceService.Key))
                                ' An existing record is kept when its key already equals the
                                ' online service key plus "|" plus this Key, and
                                ' ServiceServiceBackupResult then stays Nothing. A record with any
                                ' other key is deleted with DeleteOptions and then recreated for
                                ' this service, but only if the delete succeeds.
                                If Not (String.Compare(OnlineServiceService.Key, OnlineServiceRef.Key & "|" & Me.Key) = 0) Then
                                    ServiceServiceBackupResult = OnlineServiceService.Delete(DeleteOptions, True)
                                    If ServiceServiceBackupResult.Status = ResponseStatus.Success Then
                                        ServiceServiceBackupResult = OnlineServiceServiceEngine.Create(Me, OnlineServiceRef, OnlineServiceService)
                                    End If
                                End If
                            End If
                            ' Nothing here means the existing record was kept. That counts as
                            ' success but skips the backup-service restore, which runs only after
                            ' a record was created or replaced. Each backup's result is attached
                            ' to ServiceServiceBackupResult, not directly to ReturnVal.
                            If ServiceServiceBackupResult Is Nothing OrElse ServiceServiceBackupResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Successfully restored data for Domain Id {0} on Domain Service {1}.", OnlineServiceRef.Key, OnlineServiceService.Key))
                                '--Recreate any backup services that are required.
                                If Not ServiceServiceBackupResult Is Nothing Then
                                    '--Recreate the Backup Service within the database by looping through the backed up service objects.
                                    For Each ServiceBackupObj As ServiceBackup In Backups
                                        ServiceServiceBackupResult.AppendChild(ServiceBackupObj.Restore(OnlineServiceRef, OnlineServiceService, TimeStamp))
                                    Next
                                End If
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Failed to create Domain Service based upon Service Id {0} for Domain Id {1}.", OnlineServiceRef.Key, OnlineServiceService.Key))
                                ' A successful broker restore is changed to Error when the record
                                ' could not be created or replaced, and the creation result is
                                ' attached.
                                ReturnVal.Status = ResponseStatus.Error
                                ReturnVal.AppendChild(ServiceServiceBackupResult)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Failed to restore data for Domain Id {0} on Domain Service {1}. An error occurred in the Broker.", OnlineServiceRef.Key, OnlineServiceService.Key))
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Unable to restore data for Domain Id {0} as the file {1} does not exist.", OnlineServiceRef.Key, RestorePath.ToString))
                        ' The error message includes the service's friendly name, the online
                        ' service name and the full path that was checked, passed as the named
                        ' values the translation expects.
                        ReturnVal.SetResponse(ResponseStatus.Error, 39, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("servicefriendlyname={0}|domainname={1}|restorepath={2}", OnlineServiceService.FriendlyName, OnlineServiceRef.Name, RestorePath.ToString))
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("The Account Id: {0} has insufficient permissions to restore a Domain.", Helm.Core.SystemSetting.CurrentLogin.AccountId))
                    ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If
        Return ReturnVal
    End Function
#End Region
#Region "Add Back Up Service"
    ''' <summary>
    ''' Adds a new Backup Service (<see cref="ServiceBackup">ServiceBackup</see>) to the current <see cref="Service">Service</see>.
    ''' </summary>
    ''' <param name="ServiceObj">Service to be set as a Backup Service.</param>
    ''' <returns>Returns a <see cref="Result">Result</see> object that describes the outcomr of the operation.</returns>
    ''' <remarks>Backup Services can only be added to a Parent Service.</remarks>
    Public Function AddBackUpService(ByVal ServiceObj As Service) As Result
#Region " Initialisation "
        ' Links another service as a backup of this one, after the demo-login check and the
        ' UpdateService right. Compatibility is decided by type code alone: the candidate's code
        ' must be exactly this service's code plus 1000, for example 12 and 1012. Backups.Contains
        ' is checked with both service ids so the same pair is never linked twice.
        Dim ReturnVal As New Result
        Dim ParameterResult As Result = Nothing
        Dim ServiceBackup As ServiceBackup = Nothing
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddBackUpService", String.Format("Attempting add a Backup Service for Service Id {0}.", ServiceId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo = True Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddBackUpService", "The current Login is for Demonstration only. A Backup Service cannot be added.")
            ReturnVal.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdateService") Then
                Try
                    If ServiceObj.Type.Code = (Type.Code + 1000) Then
                        If Backups.Contains(ServiceObj.ServiceId, ServiceId, ServiceBackup) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddBackUpService", String.Format("Unable to add Backup Service Id {0} to Service Id {1}.", ServiceObj.ServiceId, ServiceId))
                            ReturnVal.SetResponse(ResponseStatus.Error, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                        Else
                            ParameterResult = ServiceBackupEngine.Create(ServiceId, ServiceObj, ServiceBackup)
                            If ParameterResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddBackUpService", String.Format("Successfully added Backup Service Id {0} to Service Id {1}.", ServiceBackup.ServiceId, ServiceId))
                                ReturnVal.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                                ' The Contains check above has already loaded Backups, so this
                                ' read returns the same cache and the new link is added to it.
                                Backups.Add(ServiceBackup)
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddBackUpService", String.Format("Failed to add Backup Service Id {0} to Service Id {1}.", ServiceObj.ServiceId, ServiceId))
                                ReturnVal.SetResponse(ResponseStatus.Error, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                            End If
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddBackUpService", String.Format("Unable to add Backup Service Id {0} to Service Id {1} as the Service is not Compatible.", ServiceObj.ServiceId, ServiceId))
                        ReturnVal.SetResponse(ResponseStatus.Error, 19, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                    End If
                Catch exp As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddBackUpService", String.Format("The exception {0} occurred while attempting to add a Backup Service.", exp.Message))
                    ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ReturnVal.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Backup Service: {0}.", exp.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddBackUpService", String.Format("The Account Id: {0} has insufficient permissions to add a Backup Service.", Helm.Core.SystemSetting.CurrentLogin.AccountId))
                ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return ReturnVal
    End Function
#End Region

#Region "Add Name Server"
    '''-----------------------------------------------------------------------------
    ''' AddNameServer
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Adds a new Name Server (<see cref="NameServer">NameServer</see>) to the 
    ''' current <see cref="Service">Service</see>.
    ''' </summary>
    ''' <param name="NameServerName">Name of the <see cref="NameServer">NameServer</see>.</param>
    ''' <param name="IpAddress">IpAddress of the <see cref="NameServer">NameServer</see>.</param>
    ''' <param name="IsDefault">Specifies if it is the default <see cref="NameServer">NameServer</see>
    ''' for the <see cref="Service">Service</see>.</param>
    '''-----------------------------------------------------------------------------
    Public Function AddNameServer(ByVal NameServerName As String, _
            ByVal IpAddress As String, ByVal IsDefault As Boolean) As Result
#Region " Initialisation "
        ' Only services of type DNS or DNS_Backup accept name servers. Duplicates are found by the
        ' key "Name|ServiceId", so ns1 on service 42 is "ns1|42". An existing match returns an
        ' error without calling the engine. When creation fails, the engine's result is attached
        ' so its details reach the caller.
        Dim ReturnVal As New Result
        Dim ParameterResult As Result = Nothing
        Dim NameServer As NameServer = Nothing
#End Region
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddNameServer", _
            String.Format("Attempting add a Name Server for Service Id {0}.", ServiceId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo = True Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddNameServer", "The current Login is for Demonstration only. A Name Server cannot be added.")
            ReturnVal.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdateService") Then
                Try
                    If (Type.Code = ProviderTypeEnum.DNS Or Type.Code = ProviderTypeEnum.DNS_Backup) Then
                        If Me.NameServers.Contains(NameServerName & "|" & ServiceId) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddNameServer", _
                                        String.Format("Unable to create a Name Server as a Name Server of the name {0} already exists for Service Id {1}.", NameServerName, ServiceId))
                            ReturnVal.SetResponse(ResponseStatus.Error, 24, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                        Else
                            ParameterResult = NameServerEngine.GetInstance.Create(NameServerName, ServiceId, IpAddress, IsDefault, NameServer)
                            If ParameterResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddNameServer", _
                                            String.Format("Successfully created Name Server {0} for Service Id {1}.", NameServer.Name, ServiceId))
                                ReturnVal.SetResponse(ResponseStatus.Success, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                                ' The new name server is added to the collection returned by the
                                ' parameterless NameServers, after the success response has been
                                ' set.
                                Me.NameServers.Add(NameServer)
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddNameServer", _
                                            String.Format("Failed to create Name Server {0} for Service Id {1}.", NameServerName, ServiceId))
                                ReturnVal.SetResponse(ResponseStatus.Error, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                                ReturnVal.AppendChild(ParameterResult)
                            End If
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddNameServer", _
                                    String.Format("Unable to add a Name Server to Service Id {0} as the Service type does not support a Name Server.", ServiceId))
                        ReturnVal.SetResponse(ResponseStatus.Error, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                    End If
                Catch Exp As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddNameServer", _
                                String.Format("The exception {0} occurred while attempting to add a Name Server to Service Id {1}.", Exp.Message, ServiceId))
                    ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ReturnVal.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Name Server to Service Id {0}: {1}.", _
                                                        ServiceId, _
                                                        Exp.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddNameServer", String.Format("The Account Id: {0} has insufficient permissions to add a Name Server.", Helm.Core.SystemSetting.CurrentLogin.AccountId))
                ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return ReturnVal
    End Function
#End Region
#Region "Add Dns Templates"
    ''' <summary>
    ''' Adds a new Dns Template (<see cref="Template">Template</see>) to the current <see cref="Service">Service</see>.
    ''' </summary>
    ''' <param name="DnsRecordName">Name of the Record.</param>
    ''' <param name="DnsRecordData">Data to be stored within the Record.</param>
    ''' <param name="DnsRecordPreference">Preference relates to how preferable this record is in terms of transit. (Typically used for MX)</param>
    ''' <param name="TemplateType">Specifies the Type of DNS Record.</param>
    ''' <returns>Returns a <see cref="Result">Result</see> object that describes the outcomr of the operation.</returns>
    Public Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As DnsTemplateTypeEnum) As Result
        ' Public entry point for a static record with an explicit preference. It always passes
        ' IsDynamic False to the private overload, which performs the checks and the creation.
        Return AddDnsTemplate(DnsRecordName, False, DnsRecordData, DnsRecordPreference, TemplateType)
    End Function

    ''' <summary>
    ''' All public AddDnsTemplate overloads finish here. After the demo-login check and the
    ''' UpdateService right, it creates the template through ServiceDnsTemplateEngine. On success it
    ''' returns the new DnsTemplateId through SetInteger. The cache is updated only when already
    ''' loaded, because an unloaded cache is filled from the engine on first read anyway.
    ''' </summary>
    Private Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal IsDynamic As Boolean, ByVal DnsRecordData As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As DnsTemplateTypeEnum) As Result
#Region " Initialisation "
        Dim ReturnVal As New Result
        Dim ParameterResult As Result = Nothing
        Dim DnsTemplate As ServiceDnsTemplate = Nothing
#End Region
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("Attempting add a DNS Template for Service Id {0}.", ServiceId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo = True Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", "The current Login is for Demonstration only. A DNS Template cannot be added.")
            ReturnVal.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("UpdateService") Then
                Try
                    ParameterResult = ServiceDnsTemplateEngine.Create(ServiceId, IsDynamic, DnsRecordName, DnsRecordData, DnsRecordPreference, TemplateType, DnsTemplate)
                    If ParameterResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("Successfully created DNS Template Id {0} for Service Id {1}.", DnsTemplate.DnsTemplateId, ServiceId))
                        ReturnVal.SetResponse(ResponseStatus.Success, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                        ReturnVal.SetInteger(DnsTemplate.DnsTemplateId)
                        If Not _dnsTemplates Is Nothing Then _dnsTemplates.Add(DnsTemplate)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("Failed to create DNS Template for Service Id {0}.", ServiceId))
                        ReturnVal.SetResponse(ResponseStatus.Error, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                        ReturnVal.AppendChild(ParameterResult)
                    End If
                Catch exp As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("The exception {0} occurred while attempting to add a DNS Template to Service Id {1}.", exp.Message, ServiceId))
                    ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ReturnVal.AdvancedErrors = String.Format("The following exception occurred while attempting to add a DNS Template to Service Id {0}: {1}.", ServiceId, exp.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("The Account Id: {0} has insufficient permissions to add a DNS Template.", Helm.Core.SystemSetting.CurrentLogin.AccountId))
                ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return ReturnVal
    End Function
#End Region
    ''' <summary>
    ''' Adds a new Dns Template (<see cref="Template">Template</see>) to the current <see cref="Service">Service</see>.
    ''' </summary>
    ''' <param name="DnsRecordName">Name of the Record.</param>
    ''' <param name="DnsRecordData">Data to be stored within the Record.</param>
    ''' <param name="TemplateType">Specifies the Type of DNS Record.</param>
    ''' <returns>Returns a <see cref="Result">Result</see> object that describes the outcomr of the operation.</returns>
    Public Function AddDnsTemplate(ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal TemplateType As DnsTemplateTypeEnum) As Result
        Dim ReturnVal As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("Attempting add a DNS Template for Service Id {0}.", ServiceId))
        ' MX records are refused because this overload has no preference argument. Every other
        ' type is passed on with VoidInteger in place of a preference.
        If TemplateType = DnsTemplateTypeEnum.MX Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("Unable to add DNS Template for Service Id {0} as the MX record requires a DNS Preference.", ServiceId))
            ReturnVal = New Result
            ReturnVal.SetResponse(ResponseStatus.Error, 28, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
        Else
            ReturnVal = Me.AddDnsTemplate(DnsRecordName, DnsRecordData, Structures.VoidValue.VoidInteger, TemplateType)
        End If
        Return ReturnVal
    End Function

    ''' <summary>
    ''' Adds a new Dynamic Dns Template (<see cref="Template">Template</see>) to the current <see cref="Service">Service</see>.
    ''' </summary>
    ''' <param name="DnsRecordName">Name of the Record.</param>
    ''' <returns>Returns a <see cref="Result">Result</see> object that describes the outcomr of the operation.</returns>
    Public Function AddDnsTemplate(ByVal DnsRecordName As String) As Result
        Dim ReturnVal As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("Attempting add a dynamic A-Record DNS Template for Service Id {0}.", ServiceId))
        ' A dynamic host record is possible only when the service requires an IP address. Its data
        ' is the current value of the service's IpAddress property, and it is created flagged
        ' dynamic with VoidInteger as the preference.
        If IsIpRequired Then
            ReturnVal = Me.AddDnsTemplate(DnsRecordName, True, Me.GetProperty("IpAddress").Value, Structures.VoidValue.VoidInteger, DnsTemplateTypeEnum.Host)
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddDnsTemplate", String.Format("Unable to add an A-Record DNS Template for Service Id {0} as the Service does not required an IP Address.", ServiceId))
            ReturnVal = New Result
            ReturnVal.SetResponse(ResponseStatus.Error, 32, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
        End If
        Return ReturnVal
    End Function

#Region "Delete"
    '''-----------------------------------------------------------------------------
    ''' Delete
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Initiates the deletion of a <see cref="Service">Service</see>.
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Public Overrides Function Delete() As Result
#Region " Initialisation "
        ' Deletion passes two permission gates: CoreEngine's delete permission, whose Result
        ' becomes ReturnVal, and the DeleteService right. An installed service is refused while it
        ' has online services, is assigned as a backup, or belongs to resources. Dependents are
        ' then removed in a fixed order, each stage only after the previous one succeeded, and the
        ' base record is deleted last.
        Dim ReturnVal As Result = Nothing
        Dim DeleteResult As Result = Nothing
#End Region
        '--Log a debug message to signify the commencement of a service deletion.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete Service Id {0}.", ServiceId))
        ReturnVal = CoreEngine.GetInstance.CheckPermission(Enumerators.PermissionTypeEnum.Delete)
        If ReturnVal.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("DeleteService") Then
                Try
                    ' Count is used directly as a Boolean, so any non-zero count is True. AndAlso
                    ' also means an uninstalled service never loads OnlineServices at this point.
                    If IsInstalled AndAlso OnlineServices.Count Then
                        '--The Service is installed and used by Online Services and therefore cannot be deleted.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete the Service Id {0} as it is currently assigned by {0} Online Services.", ServiceId, OnlineServices.Count))
                        ReturnVal.SetResponse(ResponseStatus.Error, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError", String.Format("friendlyname={0}|onlineservicecount={1}", FriendlyName, OnlineServices.Count))
                    Else
                        '--Check if the Service is the Backup Service for another Service and cannot be deleted.
                        If IsInstalled AndAlso IsAssignedAsBackup Then
                            '--The Service is the underlying Backup Service for a Service therefore cannot be deleted. 
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete the Service Id {0} as it is assigned as a backup.", ServiceId))
                            ReturnVal.SetResponse(ResponseStatus.Error, 31, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                        Else
                            '--Check if the Service is part of a Resource and cannot be deleted.
                            If IsInstalled AndAlso Resources.Count Then
                                '--The Service is part of a Resource therefore cannot be deleted. 
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete the Service Id {0} as it is currently part of {1} Resources.", ServiceId, Resources.Count))
                                ReturnVal.SetResponse(ResponseStatus.Error, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError", String.Format("resourcecount={0}", Resources.Count))
                            Else
                                '--Delete all of the Extensions that are associated to the Service.
                                While Extensions.Count <> 0
                                    ' Extensions are deleted by always taking item 0, so the loop
                                    ' ends only if each successful delete removes the entry from
                                    ' the cache. The first failure is recorded and stops the loop.
                                    DeleteResult = Extensions.Item(0).Delete
                                    If DeleteResult.Status = ResponseStatus.Error Then
                                        ReturnVal.AppendChild(DeleteResult)
                                        Exit While
                                    End If
                                End While
                                '--Loop through all OnlineServices to see if the Service are attached to any of them and if so delete them otherwise return an error.
                                If ReturnVal.AllStatus = ResponseStatus.Success Then
                                    ' Only an uninstalled service is detached here, since for an
                                    ' installed one the guard above already required no online
                                    ' services. Within each online service, the first record
                                    ' matching both this provider GUID and type code is deleted
                                    ' with no delete options, and the index moves on after that
                                    ' success. The first failed delete stops the whole loop.
                                    If Not IsInstalled Then
                                        Dim OnlineService As OnlineService = Nothing
                                        Dim OnlineServiceService As OnlineServiceService = Nothing
                                        Dim ParentGuid As Guid
                                        Dim i As Integer = 0
                                        While i < OnlineServices.Count
                                            OnlineService = OnlineServices(i)
                                            For Each OnlineServiceService In OnlineService.Services
                                                ParentGuid = OnlineServiceService.ProviderGuid
                                                If ParentGuid.CompareTo(ProviderGuid) = 0 AndAlso OnlineServiceService.ProviderTypeCode = ProviderTypeCode Then
                                                    DeleteResult = OnlineServiceService.Delete(DeleteOptionsEnum.None, False)
                                                    If DeleteResult.Status = ResponseStatus.Success Then
                                                        i = i + 1
                                                    Else
                                                        ReturnVal.AppendChild(DeleteResult)
                                                        Exit While
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        End While
                                    End If
                                    '--Delete the Resource link to the Service.
                                    If ReturnVal.AllStatus = ResponseStatus.Success Then
                                        '--Delete the Service from any Online Service or Resource it is part of.
                                        DeleteResult = SystemSetting.DeleteService(Resources, ServiceId, ProviderGuid, Type)
                                        ' Resources are processed only after
                                        ' SystemSetting.DeleteService succeeds. Each resource
                                        ' drops the service, is saved, and is removed from the
                                        ' cache only if that save succeeds, so item 0 is always
                                        ' the next resource to handle. Any failure is recorded and
                                        ' ends the loop.
                                        If DeleteResult.Status = ResponseStatus.Success Then
                                            While Resources.Count <> 0
                                                DeleteResult = Resources(0).RemoveService(Me)
                                                If DeleteResult.Status = ResponseStatus.Success Then
                                                    DeleteResult = Resources(0).Save(True)
                                                    If DeleteResult.Status = ResponseStatus.Success Then Resources.RemoveAt(0)
                                                End If
                                                If DeleteResult.Status = ResponseStatus.Error Then
                                                    ReturnVal.AppendChild(DeleteResult)
                                                    Exit While
                                                End If
                                            End While
                                        Else
                                            ReturnVal.AppendChild(DeleteResult)
                                        End If
                                        If ReturnVal.AllStatus = ResponseStatus.Success Then
                                            '--Delete the Backup Service record for the Service.
                                            If IsAssignedAsBackup Then
                                                ' When this service is itself a backup, its link is
                                                ' deleted by passing VoidInteger as the first
                                                ' argument and this ServiceId as the second.
                                                DeleteResult = ServiceBackupEngine.Delete(Structures.VoidValue.VoidInteger, ServiceId)
                                                If DeleteResult.Status = ResponseStatus.Error Then ReturnVal.AppendChild(DeleteResult)
                                            End If
                                            '--Delete the Backup Service records for the Service.
                                            If ReturnVal.AllStatus = ResponseStatus.Success Then
                                                ' Backups, then DNS templates, then name servers are
                                                ' each emptied by deleting item 0. Each later stage
                                                ' starts only if the earlier collection ended up
                                                ' empty, so a failure leaves the remaining
                                                ' dependents in place.
                                                While Backups.Count <> 0
                                                    DeleteResult = Backups(0).Delete()
                                                    If DeleteResult.Status = ResponseStatus.Error Then
                                                        ReturnVal.AppendChild(DeleteResult)
                                                        Exit While
                                                    End If
                                                End While
                                                '--Delete the underlying templates for the Service.
                                                If Backups.Count = 0 Then
                                                    While DnsTemplates.Count <> 0
                                                        DeleteResult = DnsTemplates.Item(0).Delete()
                                                        If DeleteResult.Status = ResponseStatus.Error Then
                                                            ReturnVal.AppendChild(DeleteResult)
                                                            Exit While
                                                        End If
                                                    End While
                                                    '--Delete the underlying name servers for the Service.
                                                    If DnsTemplates.Count = 0 AndAlso Not NameServers Is Nothing Then
                                                        While NameServers.Count <> 0
                                                            DeleteResult = NameServers.Item(0).Delete(True)
                                                            If DeleteResult.Status = ResponseStatus.Error Then
                                                                ReturnVal.AppendChild(DeleteResult)
                                                                Exit While
                                                            End If
                                                        End While
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The base record is deleted only when no child result has failed. On success,
                    ' the deleted ServiceId is returned through SetInteger.
                    If ReturnVal.AllStatus = ResponseStatus.Success Then
                        DeleteResult = MyBase.Delete
                        If DeleteResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Service Id {0}.", ServiceId))
                            ReturnVal.SetResponse(ResponseStatus.Success, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                            ReturnVal.SetInteger(ServiceId)
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Service Id {0}.", ServiceId))
                            ReturnVal.SetResponse(ResponseStatus.Error, 29, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                            ReturnVal.AppendChild(DeleteResult)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Service Id {0}.", ServiceId))
                        ReturnVal.SetResponse(ResponseStatus.Error, 29, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                    End If
                Catch exp As Exception
                    ' Any exception during the checks or the dependent deletions becomes the
                    ' generic error, with the stack trace stored in AdvancedErrors. Dependents
                    ' already deleted before the exception stay deleted.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete a Service.", exp.Message))
                    ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ReturnVal.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Service: {0}.", exp.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Service.", SystemSetting.CurrentLogin.AccountId))
                ReturnVal.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return ReturnVal
    End Function
#End Region
#End Region

End Class
