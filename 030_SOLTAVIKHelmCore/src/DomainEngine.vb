' Static helpers that create, fetch, install and lay out the DNS of Domain online services.
' Storage and service selection go to OnlineServiceEngine, and task execution goes to the broker
' through CoreEngine. Installing is done in two layers. A Friend InstallDomain overload, for a
' plan template or for a package, checks the ChooseServices permission and selects services. The
' Private overload then builds a numbered batch of install, name-server and backup tasks with
' dependencies, runs it, records limits and calls BuildDnsZone. BuildDnsZone, CheckDnsZone and
' UpdateDnsZone each take the first DNS-type service as the zone host and turn service and plan
' DNS templates into record data, either as tasks built by CreateZoneRecordTask or as lookups in a
' zone XML document. Results travel as Result objects with broker results appended as children;
' the install and zone-building methods turn exceptions into a failed Result, while GetZone logs
' and rethrows.
Imports System.Globalization
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response

''' <preliminary/> 
Public NotInheritable Class DomainEngine

#Region "Member Variables"

    ''' <summary>
    ''' Class tag passed as the second argument of every log call in this class, so this engine's
    ''' log lines can be filtered together.
    ''' </summary>
    Private Const CLASS_NAME As String = "DomainEngine"

#End Region

#Region "C'tor|D'tor"

    ''' <summary>
    ''' Logs the creation of the object instance.
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub New()
        ' As a Shared Sub New this runs once, the first time the type is used, and not on each
        ' call; the class declares only Shared members, so nothing is logged per call.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Create Method"

    ''' <summary>
    ''' Creates a new Domain.
    ''' </summary>
    ''' <param name="DomainRef">A new Domain object instance.</param>
    ''' <param name="ServicesRef">A Services object instance containing the Services to be used in the Domain creation.</param>
    ''' <returns>A Result object instance indicating success or failure.</returns>
    ''' <remarks></remarks>
    Friend Shared Function Create(ByRef DomainRef As Domain, _
                                  ByRef ServicesRef As ServiceCollection) _
                                         As Result

        'Declare variables.
        Dim lopResult As Result = Nothing
        ' Holds each notification step's result in turn: first the queueing result, then the send
        ' result, then the save result; the last two are appended to lopResult before being
        ' overwritten.
        Dim lobQueueResult As Result = Nothing
        ' QueueNotifications fills this with alerts for the CreateDomain action; they are sent
        ' only if queueing reports Success.
        Dim lobAlerts As New AlertCollection
        ' Filled alongside lobAlerts by the same queueing call; these account messages are saved
        ' rather than sent.
        Dim lobAcctMsgs As New AccountMessageCollection

        ' DomainRef.Key is read before any work is done, so a Nothing DomainRef throws here,
        ' before OnlineServiceEngine.Create is reached and with no Try to catch it.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "Create", _
                                       String.Format("Attempting to add the Domain {0}.", _
                                                       DomainRef.Key))

        'Create the Domain.
        lopResult = OnlineServiceEngine.Create(DirectCast(DomainRef, OnlineService), ServicesRef)

        'If successfull then queue a notification.
        If lopResult.AllStatus = ResponseStatus.Success Then

            'Queue the notification.
            lobQueueResult = ActionNotificationTemplate.QueueNotifications("CreateDomain", _
                                                                            DomainRef, _
                                                                            DomainRef.ParentAccount, _
                                                                            DomainRef.ParentAccount, _
                                                                            lobAlerts, _
                                                                            lobAcctMsgs)
            'Send notifications.
            If lobQueueResult.Status = ResponseStatus.Success Then
                ' Reached only when the create result's AllStatus is Success and the queueing
                ' itself reported Success. A failed queue leaves lopResult as the plain create
                ' result with no notification children, so the caller still sees the domain as
                ' created.
                lobQueueResult = lobAlerts.Send()
                ' Appending the send result makes a notification failure visible in the returned
                ' Result without undoing the domain creation.
                lopResult.AppendChild(lobQueueResult)
                ' Account messages are saved even when sending the alerts failed, because the send
                ' result is only appended and never tested.
                lobQueueResult = lobAcctMsgs.Save()
                ' The save result becomes the second notification child, so a successful create
                ' can return with up to two children added here.
                lopResult.AppendChild(lobQueueResult)
            End If

        End If

        'Return the result.
        Return lopResult

    End Function

#End Region

#Region "GetDomain Method"

    ''' <summary>
    ''' Retrieves online services based on outlined search criteria.
    ''' </summary>
    ''' <param name="OnlineServiceId">A integer containing the Id of the OnlineService to retrieve.</param>
    ''' <param name="DomainRef">A reference to a Domain instance.</param>
    ''' <returns>A Result object instance specifying success or failure.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDomain(ByVal OnlineServiceId As Integer, _
                                     ByRef DomainRef As Domain) As Result

        ' Declare Variables
        Dim lopResult As Result = Nothing
        ' GetOnlineService fills this through its ByRef argument. It stays Nothing when no record
        ' matches the Id, and the nested checks below rely on that.
        Dim lopOnlineService As OnlineService = Nothing

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "GetDomain", _
                                       "Attempting to retrieve a Domain from the database.")

        ' Call Core Engine to perform operation
        lopResult = OnlineServiceEngine.GetOnlineService(OnlineServiceId, _
                                                         lopOnlineService)

        ' Assing the Retrieved Information to the outbound parameters
        If lopResult.Status = ResponseStatus.Success Then

            'Make sure we found something in the database.
            If Not lopOnlineService Is Nothing Then

                'Make sure we actually have an Domain.
                If lopOnlineService.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN Then
                    ' DomainRef is replaced only when the lookup succeeded, a record was found and
                    ' its type code is DOMAIN; otherwise DomainRef keeps whatever the caller
                    ' passed in. The returned Result is the lookup's, so Success alone does not
                    ' mean a Domain was found. For example, an Id belonging to a non-domain
                    ' service returns Success and leaves DomainRef unchanged, so callers must test
                    ' DomainRef itself.
                    DomainRef = New Domain(lopOnlineService)
                End If

            End If

        End If

        'Return the result.
        Return lopResult

    End Function

#End Region

#Region "GetDomains Method"

    ''' <summary>
    ''' Retrieves Domains.
    ''' </summary>
    ''' <param name="AccountId">The Id of the Account to which the Online Services belongs.</param>
    ''' <param name="DomainsRef">A collection of Domains.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDomains(ByVal AccountId As Integer, _
                                      ByRef DomainsRef As DomainCollection) As Result

        ' Returned exactly as GetOnlineServices gave it; this method adds no status of its own.
        Dim lopResult As Result = Nothing
        ' GetOnlineServices fills this list; the DOMAIN type code is passed to the lookup, so only
        ' that type is asked for.
        Dim lobOnlineServices As New HelmObjectList(Of OnlineService)
        Dim lopDomain As Domain

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "GetDomains", _
                                       "Attempting to retrieve the Domains from the database.")

        'Prepare to retrieve OnlineServices of type Domain.
        lopResult = OnlineServiceEngine.GetOnlineServices(AccountId, _
                                                          OnlineServiceType.Types.DOMAIN, _
                                                          lobOnlineServices)

        'Assign retrieved information to the outbound parameters.
        If lopResult.Status = ResponseStatus.Success Then

            'Convert OnlineServices into Domains.
            For Each lopOnlineService In lobOnlineServices
                ' DirectCast performs no conversion: each element must already be a Domain at run
                ' time or an InvalidCastException is thrown. With no Try here, that exception
                ' reaches the caller after earlier items have already been added to DomainsRef.
                lopDomain = DirectCast(lopOnlineService, Domain)
                ' Items are appended, so the caller must supply a created collection; entries it
                ' already held are kept, and on a failed lookup it is left untouched.
                DomainsRef.Add(lopDomain)
            Next

        End If

        'Return the result.
        Return lopResult

    End Function

    ''' <summary>
    ''' Retrieves Domains.
    ''' </summary>
    ''' <param name="AccountId">The Id of the Account to which the Online Services belongs.</param>
    ''' <param name="DomainsRef">A collection of Domains.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDomains2(ByVal AccountId As Integer, _
                                       ByRef DomainsRef As DomainCollection) As Result

        ' Public entry point over the Friend GetDomains, taking the same arguments and adding no
        ' checks of its own.
        Dim lopResult As Result

        ' DomainsRef is passed straight through, so the caller's collection is filled in place,
        ' exactly as GetDomains does it.
        lopResult = GetDomains(AccountId, DomainsRef)

        Return lopResult

    End Function

#End Region

#Region "InstallDomain Method"


    ''' <summary>
    ''' Installs a Domain based upon the outlined PlanTemplate.
    ''' </summary>
    ''' <param name="DomainName">The Domain name.</param>
    ''' <param name="AccountRef">A reference to the Account purchasing the Plan Template.</param>
    ''' <param name="PlanTemplateRef">A reference to a Plan Template.</param>
    ''' <param name="PreferredServicesRef">A reference to a collection of the Services if the User wishes to bypass querying the Plan Template Services.</param>
    ''' <param name="ExcludedResourcesRef">A reference to a collection containing the Id's of Resources to be ignored during the add, update or purchase process.</param>
    ''' <param name="AffectedDomainLimitsRef">A reference to a collection of OnlineServiceLimits applied during the add, update or purchase process.</param>
    ''' <param name="DomainRef">A reference to a Domain object instance.</param>
    ''' <returns>A Result object instance specifying success or failure.</returns>
    ''' <remarks></remarks>
    Friend Shared Function InstallDomain(ByVal DomainName As String, _
                                         ByRef AccountRef As Account, _
                                         ByRef PlanTemplateRef As PlanTemplate, _
                                         ByRef PreferredServicesRef As ServiceCollection, _
                                         ByRef ExcludedResourcesRef As List(Of Integer), _
                                         ByRef DomainServicesRef As ServiceCollection, _
                                         ByRef AffectedDomainLimitsRef As OnlineServiceLimitList, _
                                         ByRef DomainRef As Domain) As Result

        'Declare variables
        Dim lopResult As Result = Nothing
        ' Kept apart from lopResult so that a failed service selection can be returned unchanged
        ' as this method's result.
        Dim lopSelectResult As Result = Nothing
        Dim lopDnsTemplates As DnsTemplateCollection

        'Notify.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "InstallDomain", _
                                       String.Format("Attempting to install the Domain {0} based upon a Plan Template.", _
                                                     DomainName))

        'Wrap in Try/Catch.
        Try

            'Check permissions.
            'Does the User have permission to choose the Services that are to be used for the Domain creation.
            If ((Not PreferredServicesRef Is Nothing AndAlso PermissionEngine.GetInstance().CheckPermission("ChooseServices")) OrElse PreferredServicesRef Is Nothing) AndAlso AccountRef.Parent Is Nothing Then

                'Based upon the Plan Template, select the services to be used.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "InstallDomain", _
                                               String.Format("Preparing to select the Services to be used in the creation of Domain {0}.", _
                                                             DomainName))
                ' Reached only when the account has no Parent and either no preferred services
                ' were given or the current login holds ChooseServices. Preferred services without
                ' that permission, or any account with a Parent, fall to the SecurityError branch.
                ' The package argument is Nothing here, and DomainServicesRef is given to
                ' SelectServices and then, untouched by this method, handed on to the install
                ' step.
                lopSelectResult = OnlineServiceEngine.SelectServices(PlanTemplateRef, _
                                                                     Nothing, _
                                                                     PreferredServicesRef, _
                                                                     ExcludedResourcesRef, _
                                                                     DomainServicesRef)

                'Check if we got the services.
                If lopSelectResult.Status = ResponseStatus.Success Then

                    'Install the Domain.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   CLASS_NAME, _
                                                   "InstallDomain", _
                                                   "Preparing to install the Domain using the chosen Services.")
                    ' The DNS templates come from the plan template itself, so the zone built
                    ' later uses that plan's record templates.
                    lopDnsTemplates = PlanTemplateRef.DnsTemplates
                    ' PackageRef goes in as Nothing. The private overload therefore skips the
                    ' MaxDomains check, sets no limits on tasks, stores VoidInteger as a new
                    ' domain's package id and builds the zone without limits.
                    lopResult = InstallDomain(DomainName, _
                                              AccountRef, _
                                              PlanTemplateRef, _
                                              lopDnsTemplates, _
                                              DomainServicesRef, _
                                              Nothing, _
                                              AffectedDomainLimitsRef, _
                                              DomainRef)

                Else

                    'Notify.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   CLASS_NAME, _
                                                   "InstallDomain", _
                                                   "Failed to install the Domain using the chosen Services.")

                    'Return the error result.
                    lopResult = lopSelectResult

                End If

            Else

                'Notify.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "InstallDomain", _
                                               String.Format("The Account Id: {0} has insufficient permissions to select Services for Domain creation.", _
                                                             SystemSetting.CurrentLogin.AccountId))

                'Append Error Information.
                lopResult = New Result()
                ' A new Result carries the security failure; no selection or installation has run
                ' yet, so nothing needs undoing.
                lopResult.SetResponse(ResponseStatus.Failure, _
                                      ResultCodeEnum.Failure, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "SecurityError")

            End If

        Catch ex As Exception

            'Notify.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "InstallDomain", _
                                           String.Format("The exception {0} occurred while attempting to install a Domain.", _
                                                         ex.Message))

            'Append Error Information.
            lopResult = New Result()
            ' Any exception from selection or installation, including one from a Nothing
            ' PlanTemplateRef or AccountRef, ends here as a Generic failure in a new Result,
            ' replacing any partial result.
            lopResult.SetResponse(ResponseStatus.Failure, _
                                  ResultCodeEnum.Failure, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic")
            ' The stack trace goes into AdvancedErrors while only the exception message is logged,
            ' so the log and the Result hold different detail.
            lopResult.AdvancedErrors = String.Format("The following exception occurred while attempting to install a Domain: {0}.", _
                                                     ex.StackTrace)

        End Try

        'Return the result.
        Return lopResult

    End Function

    ''' <summary>
    ''' Installs a Domain based upon the outlined PlanTemplate.
    ''' </summary>
    ''' <param name="DomainName">The Domain name.</param>
    ''' <param name="AccountRef">A reference to the Account purchasing the Plan Template.</param>
    ''' <param name="PackageRef">A reference to a Package.</param>
    ''' <param name="PreferredServicesRef">A reference to a collection of the Services if the User wishes to bypass querying the Plan Template Services.</param>
    ''' <param name="ExcludedResourcesRef">A reference to a collection containing the Id's of Resources to be ignored during the add, update or purchase process.</param>
    ''' <param name="AffectedDomainLimitsRef">A reference to a collection of OnlineServiceLimits applied during the add, update or purchase process.</param>
    ''' <param name="DomainRef">A reference to a Domain object instance.</param>
    ''' <returns>A Result object instance specifying success or failure.</returns>
    ''' <remarks></remarks>
    Friend Shared Function InstallDomain(ByVal DomainName As String, _
                                         ByRef AccountRef As Account, _
                                         ByRef PackageRef As Package, _
                                         ByRef PreferredServicesRef As ServiceCollection, _
                                         ByRef ExcludedResourcesRef As List(Of Integer), _
                                         ByRef DomainServicesRef As ServiceCollection, _
                                         ByRef AffectedDomainLimitsRef As OnlineServiceLimitList, _
                                         ByRef DomainRef As Domain) As Result

        'Declare variables
        Dim lopResult As Result = Nothing
        ' Same role as in the plan-template overload: a failed selection is returned as this
        ' method's result without change.
        Dim lopSelectResult As Result = Nothing
        ' Read from the package's parent plan's template rather than passed in by the caller.
        Dim lopDnsTemplates As DnsTemplateCollection
        ' Derived through PackageRef.ParentPlan.ParentTemplate; a Nothing anywhere in that chain
        ' throws a NullReferenceException, which the Catch below turns into a Generic failure.
        Dim lopPlanTemplate As PlanTemplate

        'Notify.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "InstallDomain", _
                                       String.Format("Attempting to install the Domain {0} based upon a Package.", _
                                                     DomainName))

        'Wrap in Try/Catch.
        Try

            'Check permissions.
            'Does the User have permission to choose the Services that are to be used for the domain creation.
            If (Not PreferredServicesRef Is Nothing AndAlso PermissionEngine.GetInstance().CheckPermission("ChooseServices")) OrElse PreferredServicesRef Is Nothing Then

                'Notify.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "InstallDomain", _
                                               "Preparing to select Services to be used in the Domain creation process.")

                'Based upon the Package, select the Services to be used.
                lopPlanTemplate = PackageRef.ParentPlan.ParentTemplate
                ' Unlike the plan-template overload, this condition has no check on
                ' AccountRef.Parent; only the ChooseServices rule for preferred services applies.
                ' The package is passed as the second argument where the other overload passes
                ' Nothing, and DomainServicesRef again goes on to the install step.
                lopSelectResult = OnlineServiceEngine.SelectServices(lopPlanTemplate, _
                                                                     PackageRef, _
                                                                     PreferredServicesRef, _
                                                                     ExcludedResourcesRef, _
                                                                     DomainServicesRef)

                'Check if we got the services.
                If lopSelectResult.Status = ResponseStatus.Success Then

                    'Notify.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   CLASS_NAME, _
                                                   "InstallDomain", _
                                                   "Preparing to install the Domain with the chosen Services.")

                    'Install the Domain.
                    lopPlanTemplate = PackageRef.ParentPlan.ParentTemplate
                    ' The template is read again through the same chain used for selection, so
                    ' selection and installation use the same plan template and its DNS templates.
                    lopDnsTemplates = PackageRef.ParentPlan.ParentTemplate.DnsTemplates
                    ' Passing PackageRef enables, in the private overload, the MaxDomains check,
                    ' package limits on each task, the package id on a newly built Domain and
                    ' package limits on the zone record tasks.
                    lopResult = InstallDomain(DomainName, _
                                              AccountRef, _
                                              lopPlanTemplate, _
                                              lopDnsTemplates, _
                                              DomainServicesRef, _
                                              PackageRef, _
                                              AffectedDomainLimitsRef, _
                                              DomainRef)

                Else

                    'Notify.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   CLASS_NAME, _
                                                   "InstallDomain", _
                                                   String.Format("Failed to install the Domain {0}.", _
                                                                 DomainName))

                    'Return the error result.
                    lopResult = lopSelectResult

                End If

            Else

                'Notify.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "InstallDomain", _
                                               String.Format("The Account Id: {0} has insufficient permissions to select Services for Domain creation.", _
                                                             SystemSetting.CurrentLogin.AccountId))

                'Append Error Information.
                lopResult = New Result()
                ' Raised when preferred services were supplied but the login lacks ChooseServices;
                ' in that case no selection runs.
                lopResult.SetResponse(ResponseStatus.Failure, _
                                      ResultCodeEnum.Failure, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "SecurityError")

            End If

        Catch ex As Exception

            'Notify.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "InstallDomain", _
                                           String.Format("The exception {0} occurred while attempting to install a Domain.", _
                                                         ex.Message))

            'Append Error Information.
            lopResult = New Result()
            ' Exceptions from the package chain, from selection or from installation all become a
            ' Generic failure in a new Result.
            lopResult.SetResponse(ResponseStatus.Failure, _
                                  ResultCodeEnum.Failure, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic")
            ' As in the other overload, the stack trace is kept on the Result and only the message
            ' goes to the log.
            lopResult.AdvancedErrors = String.Format("The following exception occurred while attempting to install a Domain: {0}.", _
                                                     ex.StackTrace)

        End Try

        'Return the result.
        Return lopResult

    End Function

    ''' <summary>
    ''' Installs a Domain based upon the outlined PlanTemplate.
    ''' </summary>
    ''' <param name="DomainName">The Domain name.</param>
    ''' <param name="AccountRef">A reference to the Account purchasing the Plan.</param>
    ''' <param name="PlanTemplateRef">A reference to a Plan.</param>
    ''' <returns>A Result object instance specifying success or failure.</returns>
    ''' <remarks></remarks>
    Private Shared Function InstallDomain(ByVal DomainName As String, _
                                          ByRef AccountRef As Account, _
                                          ByRef PlanTemplateRef As PlanTemplate, _
                                          ByRef DnsTemplatesRef As DnsTemplateCollection, _
                                          ByRef DomainServicesRef As ServiceCollection, _
                                          ByRef PackageRef As Package, _
                                          ByRef AffectedDomainLimitsRef As OnlineServiceLimitList, _
                                          ByRef DomainRef As Domain) As Result

        'Declare variables.
        Dim lopResult As New Result
        ' Holds each broker or limits step in turn; its outcome reaches the caller only when it is
        ' appended to lopResult.
        Dim lopBrokerResult As Result = Nothing
        ' The task most recently built; reused for every task added to lobTasks.
        Dim lobTask As Task = Nothing
        ' The install task of the service now being processed; that service's NS-record and backup
        ' tasks are made to depend on it.
        Dim lobPrimaryDnsServiceTask As Task = Nothing
        ' All tasks for this domain, executed as one batch; each task id is derived from the Count
        ' at the moment the task is built.
        Dim lobTasks As New TaskCollection
        ' Base parameter set for the current service, holding only DomainName; rebuilt for each
        ' service.
        Dim lobPrimaryDnsServiceParameters As ParameterPropertyCollection = Nothing
        ' Public properties of the current service, resolved against the whole DomainServicesRef
        ' and shared by every task built for that service.
        Dim lobPrimaryDnsServiceProperties As Base.Provider.PublicPropertiesCollection = Nothing
        ' Only the DNS-type services. It is tested before tasks are built (primary name server)
        ' and again before the zone is built.
        Dim lobServices As ServiceCollection = Nothing
        ' Taken from the account and passed to PrimaryNameServer and NameServers; how it is
        ' applied is decided by those methods.
        Dim lsNameServerMask As String = Nothing

        'Notify.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "InstallDomain", _
                                       String.Format("Attempting to install the Domain {0}.", _
                                                     DomainName))

        'Get the name server mask if this account has their nameserver defined.
        lsNameServerMask = AccountRef.GetNameServerMask()

        'Do we already have a Domain record?
        If DomainRef Is Nothing Then

            'Do we have a Package Reference?
            If PackageRef Is Nothing Then
                ' A Domain is built only when the caller passed none, so an existing DomainRef is
                ' installed as given. Without a package the package id is
                ' Structures.VoidValue.VoidInteger, which BuildDnsZone and UpdateDnsZone later
                ' test to decide whether package limits apply. The -1 and 1 are passed as they
                ' stand, and both timestamps are set from Date.UtcNow.
                DomainRef = New Domain(-1, 1, DomainName, AccountRef.AccountId, Structures.VoidValue.VoidInteger, PlanTemplateRef.PlanTemplateId, Date.UtcNow, Date.UtcNow)
            Else
                ' With a package, its PackageId is stored, so later zone work can reach the
                ' package through ParentPackage and apply its limits.
                DomainRef = New Domain(-1, 1, DomainName, AccountRef.AccountId, PackageRef.PackageId, PlanTemplateRef.PlanTemplateId, Date.UtcNow, Date.UtcNow)
            End If

        End If

        'Wrap in Try/Catch.
        Try

            'Check limits.
            If Not PackageRef Is Nothing AndAlso PackageRef.CheckLimit("MaxDomains", Guid.Empty, 0, 1, SOLTAVIK.Base.Enumerators.LimitActionType.Add) Then

                'Notify.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "InstallDomain", _
                                               String.Format("Unable to install the Domain {0} as the maximum number of Domains has been reached.", _
                                                         DomainName))

                'Append Error Information.
                lopResult.SetResponse(ResponseStatus.Failure, _
                                      ResultCodeEnum.DomainFailureLimitsReached, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "DomainError", _
                                      String.Format("domainname={0}", _
                                                    DomainName))
            Else

                'Notify.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "InstallDomain", _
                                               "Domain Limit check passed. Creating tasks.")

                'Do we have a DNS Service?
                lobServices = DomainServicesRef.RetrieveType(ProviderTypeEnum.DNS)
                ' Reached when there is no package, or when CheckLimit on MaxDomains returned
                ' False for adding one domain; a True from CheckLimit is treated as the limit
                ' being reached and fails with DomainFailureLimitsReached before any task is
                ' built. When DNS services exist, only the first is asked for a primary name
                ' server under the account's mask. If it has none, the result fails and no tasks
                ' are built.
                If lobServices.Count <> 0 Then

                    'Notify.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   CLASS_NAME, _
                                                   "InstallDomain", _
                                                   "DNS Services will be utilised in Domain creation. Checking for Primary Name Server.")

                    'Check if a Name Server has been set to be deployed in the Dns.Zone.
                    If lobServices(0).PrimaryNameServer(lsNameServerMask) Is Nothing Then

                        'Notify.
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "InstallDomain", _
                                                       String.Format("Cannot create Domain {0} as no Primary Name Server could be found.", _
                                                                     DomainName))

                        'Append Error Information.
                        lopResult.SetResponse(ResponseStatus.Failure, _
                                              ResultCodeEnum.DomainFailurePrimaryNameServerNotFound, _
                                              "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                              "DomainError", _
                                              String.Format("domainname={0}", _
                                                            DomainName))

                    End If

                End If

                'Are we proceeding with the installation.
                If lopResult.Status = ResponseStatus.Success Then

                    'Yes, now look at any Dns Services and create Name Server Tasks.
                    For Each lopService In DomainServicesRef

                        'Get Public Properties.
                        lobPrimaryDnsServiceParameters = New ParameterPropertyCollection()
                        ' Every task for this service starts from this single DomainName entry.
                        ' DNS install and NS-record tasks copy it into their own collections,
                        ' while non-DNS install and backup tasks share this one object.
                        lobPrimaryDnsServiceParameters.Add("DomainName", DomainName)
                        ' Resolved against the full DomainServicesRef rather than the service
                        ' alone, and reused for every task built for this service, including its
                        ' backups.
                        lobPrimaryDnsServiceProperties = ServiceEngine.GetPublicProperties(lopService, _
                                                                                           DomainServicesRef)

                        'Is this a Dns Service?
                        If lopService.Type.Code = ProviderTypeEnum.DNS Then

                            'Prepare the Parameters.
                            Dim lobDnsParameters As New ParameterPropertyCollection
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                           CLASS_NAME, _
                                                           "InstallDomain", _
                                                           "Adding DNS properties for Domain creation.")
                            ' Copying the base entries into a new collection keeps the DNS
                            ' install's parameters apart from the NS-record collections built
                            ' next.
                            lobDnsParameters.AddRange(lobPrimaryDnsServiceParameters)

                            'Install Dns Service.
                            lobTask = New Task((lobTasks.Count + 1).ToString, "Install", lopService, lobDnsParameters, lobPrimaryDnsServiceProperties)
                            ' Binds the task to the domain being installed; every task in this
                            ' method is tied to DomainRef in the same way.
                            lobTask.SetOnlineService(DomainRef)
                            ' Adding the install task before the NS loop gives it the lower id.
                            ' For example, with one earlier task in the batch, the install becomes
                            ' '2' and two NS records become '3' and '4'.
                            lobTasks.Add(lobTask)

                            'Set the Primary Dns Service so we can use it for creating new records.
                            lobPrimaryDnsServiceTask = lobTask

                            'Now create the NS records.
                            For Each lopNameServer In lopService.NameServers(True, _
                                                                             lsNameServerMask)

                                'Add Name Servers.
                                Dim lobNameServerParameters As New ParameterPropertyCollection()
                                ' Each NS task gets its own collection: DomainName plus RecordData
                                ' set to one name server's name. The names come from this DNS
                                ' service's NameServers(True, mask).
                                lobNameServerParameters.AddRange(lobPrimaryDnsServiceParameters)
                                lobNameServerParameters.Add("RecordData", lopNameServer.Name)
                                ' Ids are (Count + 1) as text, so they follow the order in which
                                ' tasks are added and stay unique within the batch.
                                lobTask = New Task((lobTasks.Count + 1).ToString, "CreateNSRecord", lopService, lobNameServerParameters, lobPrimaryDnsServiceProperties)
                                lobTask.SetOnlineService(DomainRef)
                                lobTasks.Add(lobTask)
                                If Not PackageRef Is Nothing Then
                                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                                   CLASS_NAME, _
                                                                   "InstallDomain", _
                                                                   "Setting Limits for Domain creation.")
                                    ' Limits are attached only when installing from a package;
                                    ' plan-template installs run their tasks without them. The DNS
                                    ' install task built above is given no limits at all.
                                    lobTask.SetLimits(PackageRef.GetLimits())
                                End If
                                ' The NS record must wait for this DNS service's install task,
                                ' which was stored just before this loop.
                                lobTask.Dependencies.Add(lobPrimaryDnsServiceTask)

                            Next

                        Else
                            ' A non-DNS service gets a single Install task using the shared base
                            ' parameters and no name-server records.
                            lobTask = New Task((lobTasks.Count + 1).ToString, "Install", lopService, lobPrimaryDnsServiceParameters, lobPrimaryDnsServiceProperties)
                            lobTask.SetOnlineService(DomainRef)
                            lobTasks.Add(lobTask)
                            If Not PackageRef Is Nothing Then
                                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                               CLASS_NAME, _
                                                               "InstallDomain", _
                                                               "Setting Limits for Domain creation.")
                                ' As for NS records, package limits apply only when a package was
                                ' given.
                                lobTask.SetLimits(PackageRef.GetLimits())
                            End If
                            ' Despite the variable name, this makes the non-DNS service's own
                            ' install task the dependency for its backups, just as the DNS branch
                            ' does for its own install task.
                            lobPrimaryDnsServiceTask = lobTask
                        End If

                        'Check for a backup.
                        For Each lobBackup In lopService.Backups

                            'Install the backup Service.
                            lobTask = New Task((lobTasks.Count + 1).ToString, "Install", lobBackup, lobPrimaryDnsServiceParameters, lobPrimaryDnsServiceProperties)
                            ' Backups are installed with the same parameters and public properties
                            ' as the service they belong to.
                            lobTask.SetOnlineService(DomainRef)
                            lobTasks.Add(lobTask)
                            If Not PackageRef Is Nothing Then
                                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                               CLASS_NAME, _
                                                               "InstallDomain", _
                                                               "Setting Limits for Domain creation.")
                                ' Backup tasks carry the package limits too when a package is
                                ' present.
                                lobTask.SetLimits(PackageRef.GetLimits())
                            End If
                            ' Each backup waits for its service's install task; a service with two
                            ' backups has both depend on that one task.
                            lobTask.Dependencies.Add(lobPrimaryDnsServiceTask)

                        Next

                    Next

                    'Execute Domain create tasks.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   CLASS_NAME, _
                                                   "InstallDomain", _
                                                   "Preparing to execute Domain creation tasks...")

                    ' The whole batch, with its dependencies, is handed to the broker in a single
                    ' call.
                    lopBrokerResult = CoreEngine.GetInstance().ExecuteBrokerTasks(lobTasks)
                    ' Appending the broker result here means a failed install shows in
                    ' lopResult.AllStatus at the final check, even though the failure branch below
                    ' only logs.
                    lopResult.AppendChild(lopBrokerResult)

                    'Was the new Domain added successfully?
                    If lopBrokerResult.AllStatus = ResponseStatus.Success Then

                        'Yes, now add new limits.
                        lopBrokerResult.ResetPointers()

                        'Assign the new Domain's Limits list.
                        lopBrokerResult = OnlineServiceEngine.SetLimits(DirectCast(DomainRef, OnlineService), _
                                                                        DomainServicesRef, _
                                                                        lopBrokerResult, _
                                                                        lobTasks, _
                                                                        AffectedDomainLimitsRef, _
                                                                        True)
                        ' Just above, ResetPointers is called on the broker result before
                        ' OnlineServiceEngine.SetLimits reads it together with the task list and
                        ' fills AffectedDomainLimitsRef; the SetLimits result then replaces
                        ' lopBrokerResult. The zone is built only when it succeeds. Otherwise the
                        ' limits failure is appended and the final check marks the install as
                        ' DomainFailureInstall.
                        If lopBrokerResult.Status = ResponseStatus.Success Then

                            'Verify whether there is DNS.
                            If lobServices.Count <> 0 Then

                                'Notify.
                                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                               CLASS_NAME, _
                                                               "InstallDomain", _
                                                               "Preparing to execute DNS Zone creation tasks.")

                                'We have Dns so create our zone.
                                If PackageRef Is Nothing Then
                                    ' Install is False because the DNS install and NS-record tasks
                                    ' already ran in the batch above. Overwrite is False, so no
                                    ' Overwrite entry is added to the record parameters. Without a
                                    ' package, the zone record tasks get no limits.
                                    lopBrokerResult = BuildDnsZone(False, _
                                                                   DomainRef, _
                                                                   DomainServicesRef, _
                                                                   DnsTemplatesRef, _
                                                                   Nothing, _
                                                                   False)
                                    ' The zone result is appended, so a zone failure turns the
                                    ' final AllStatus check into DomainFailureInstall.
                                    lopResult.AppendChild(lopBrokerResult)
                                Else
                                    ' With a package, its limits are passed on so every zone
                                    ' record task carries them.
                                    lopBrokerResult = BuildDnsZone(False, _
                                                                   DomainRef, _
                                                                   DomainServicesRef, _
                                                                   DnsTemplatesRef, _
                                                                   PackageRef.GetLimits(), _
                                                                   False)
                                    lopResult.AppendChild(lopBrokerResult)
                                End If

                            End If

                        Else

                            'Notify.
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                           CLASS_NAME, _
                                                           "InstallDomain", _
                                                           String.Format("Failed to configure Limits for for the creation of Domain {0}.", _
                                                                         DomainName))

                            'Append Broker Error Information.
                            lopResult.AppendChild(lopBrokerResult)

                        End If

                    Else

                        'Notify.
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "InstallDomain", _
                                                       String.Format("Failed to Install Domain {0}.", _
                                                                     DomainName))

                    End If

                    'Did the Domain installation & limits go well?
                    If lopResult.AllStatus = ResponseStatus.Success Then

                        'Yes.
                        lopResult.SetResponse(ResponseStatus.Success, _
                                              ResultCodeEnum.DomainSuccessInstall, _
                                              "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                              "DomainSuccess", _
                                              String.Format("domainname={0}", _
                                                            DomainName))

                        'Notify.
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "InstallDomain", _
                                                       String.Format("Successfully Installed Domain {0}.", _
                                                                     DomainName))

                        'Assign the new Domain's Limits list.
                        For Each lobLimit In AffectedDomainLimitsRef
                            ' Only after full success are the limits gathered by SetLimits copied
                            ' onto the domain's own limit list; AffectedDomainLimitsRef must not
                            ' be Nothing at this point. On failure the domain object gets none of
                            ' them.
                            DomainRef.GetLimits.Add(lobLimit)
                        Next

                    Else

                        'No!
                        lopResult.SetResponse(ResponseStatus.Failure, _
                                              ResultCodeEnum.DomainFailureInstall, _
                                              "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                              "DomainError", _
                                              String.Format("domainname={0}", _
                                                            DomainName))

                    End If

                End If

            End If

        Catch ex As Exception

            'Notify.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "InstallDomain", _
                                           String.Format("The exception {0} occurred while attempting to install a Domain.", _
                                                         ex.Message))

            'Append Error Information.
            lopResult.SetResponse(ResponseStatus.Failure, _
                                  ResultCodeEnum.Failure, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic")
            ' Here the existing lopResult is reused rather than replaced, so children already
            ' appended from broker calls stay attached to the Generic failure.
            lopResult.AdvancedErrors = String.Format("The following exception occurred while attempting to install a Domain: {0}.", _
                                                     ex.StackTrace)

        End Try

        'Return the result.
        Return lopResult

    End Function

#End Region

#Region "GetZone Method"

    ''' <summary>
    ''' Retrieves the DNS Zone file via the Dns Service.
    ''' </summary>
    ''' <param name="DomainRef">A reference to a Domain object instance.</param>
    ''' <param name="ServicesRef">A reference to a ServicesCollection objects instance.</param>
    ''' <returns>A Result object instance specifying success or failure.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetZone(ByRef DomainRef As Domain, _
                                   ByRef ServicesRef As ServiceCollection) As Result

        'Declare variables.
        Dim lopDnsService As Service = Nothing
        ' Only the DNS-type services of ServicesRef; the first of them is treated as the host of
        ' the zone.
        Dim lobDnsServices As ServiceCollection = Nothing
        ' Stays Nothing when ServicesRef holds no DNS service, so in that case callers receive
        ' Nothing rather than a failed Result.
        Dim lopResult As Result = Nothing

        'Wrap in Try/Catch.
        Try

            ' A Nothing ServicesRef throws here, and a Nothing DomainRef throws at Execute; both
            ' are logged and rethrown below.
            lobDnsServices = ServicesRef.RetrieveType(ProviderTypeEnum.DNS)
            If lobDnsServices.Count <> 0 Then

                'We have Dns !! 
                'Get zone.
                lopDnsService = lobDnsServices(0)
                ' The zone request runs through the domain itself, against the provider GUID of
                ' the first DNS service, with the action name GetZone.
                lopResult = DomainRef.Execute(lopDnsService.ProviderGuid, "GetZone")

            End If

        Catch ex As Exception

            'Notify.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "GetZone", _
                                           String.Format("The exception {0} occurred while attempting to get a DNS Zone.", _
                                                         ex))
            ' Unlike the other zone methods, the exception is rethrown after logging, so callers
            ' must handle it; the log gets the whole exception text, not only its message.
            Throw

        End Try

        'Return the result.
        Return lopResult

    End Function

#End Region

#Region "BuildDnsZone Method"

    ''' <summary>
    ''' Builds a DNS Zone via the Dns Service.
    ''' </summary>
    ''' <param name="Install">A boolean value specifying whether or not to install the Dns Service.</param>
    ''' <param name="DomainRef">A reference to the domain.</param> 
    ''' <param name="ServicesRef">A reference to a ServicesCollection objects instance.</param>
    ''' <param name="TemplatesRef">A reference to a DnsTemplateCollection objects instance.</param>
    ''' <returns>A Result object instance specifying success or failure.</returns>
    ''' <remarks></remarks>
    Friend Shared Function BuildDnsZone(ByVal Install As Boolean, _
                                        ByRef DomainRef As Domain, _
                                        ByRef ServicesRef As ServiceCollection, _
                                        ByRef TemplatesRef As DnsTemplateCollection, _
                                        ByRef LimitsRef As PackageLimitCollection, _
                                        ByVal Overwrite As Boolean) As Result

        'Declare variables.
        Dim lopResult As New Result
        ' Holds broker and limits results; only failures are appended to lopResult.
        Dim lopBrokerResult As Result = Nothing
        ' Loop variable of the service-template pass; in the plan-template pass,
        ' ServicesRef.Contains fills it with the matched service.
        Dim lopService As Service = Nothing
        ' The first DNS service; every record task in this batch runs against it.
        Dim lopDnsService As Service = Nothing
        Dim lobDnsServices As ServiceCollection = Nothing
        ' Reused buffer for one record's data; emptied before the next template is handled.
        Dim lsBuilder As New System.Text.StringBuilder
        ' The DNS install task when Install is True; the NS-record tasks depend on it.
        Dim lobTask As Task = Nothing
        ' The NS-record task being built, which is made to depend on lobTask.
        Dim lobTaskDependency As Task = Nothing
        ' One batch for install, NS and record tasks, so ids stay unique across all of them.
        Dim lobTasks As New TaskCollection
        ' Still Nothing when the Install task is created, so that task gets no parameters; every
        ' later task gets a new collection.
        Dim lobParameters As ParameterPropertyCollection = Nothing
        ' Public properties of the DNS service, resolved against all of ServicesRef and shared by
        ' every task in the batch.
        Dim lobProps As Base.Provider.PublicPropertiesCollection = Nothing
        ' Per-template flag. It turns False when a template's resource matches no service, which
        ' skips that record without failing the build.
        Dim lboSuccess As Boolean = False
        ' A new local list for SetLimits during the install step; the limits it collects are not
        ' passed back to any caller.
        Dim lobServiceLimits As OnlineServiceLimitList = Nothing

        'Notify.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "BuildDnsZone", _
                                       String.Format("Attempting to build the DNS Zone for Domain {0}.", _
                                                     DomainRef.Name))

        'Wrap in Try/Catch.
        Try

            ' A Nothing ServicesRef throws here and becomes a Generic failure in the Catch.
            lobDnsServices = ServicesRef.RetrieveType(ProviderTypeEnum.DNS)
            ' With no DNS service the method fails with DomainFailureDnsServiceNotFound and builds
            ' no tasks.
            If lobDnsServices.Count <> 0 Then

                'We have Dns !! 
                lopDnsService = lobDnsServices(0)
                lobProps = ServiceEngine.GetPublicProperties(lopDnsService, ServicesRef)

                'Add a Dns record.
                If Install Then

                    'Notify.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   CLASS_NAME, _
                                                   "BuildDnsZone", _
                                                   String.Format("Preparing to perform Install on DNS Service {0} on Domain {1}.", _
                                                                 lopDnsService.Key, _
                                                                 DomainRef.Key))

                    'Install Dns Service.
                    lobTask = New Task((lobTasks.Count + 1).ToString, "Install", lopDnsService, lobParameters, lobProps)
                    ' Install is True only for callers that have not yet installed DNS;
                    ' InstallDomain passes False because its own batch already did so.
                    lobTask.SetOnlineService(DomainRef)
                    ' Added first, so the install task takes the lowest id in this batch, '1'.
                    lobTasks.Add(lobTask)

                    'Now create the NS records.
                    For Each lopNameServer In lopDnsService.NameServers(True, _
                                                                        DomainRef.ParentPlanTemplate.ParentAccount.GetNameServerMask())

                        'Add Name Servers.
                        lobParameters = New ParameterPropertyCollection()
                        ' Unlike InstallDomain's NS tasks, these parameters hold only RecordData
                        ' and no DomainName. The name-server mask comes from
                        ' DomainRef.ParentPlanTemplate.ParentAccount, so that chain must be set.
                        lobParameters.Add("RecordData", lopNameServer.Name)
                        ' Ids continue after the install task, for example '2' and '3' for two
                        ' name servers.
                        lobTaskDependency = New Task((lobTasks.Count + 1).ToString, "CreateNSRecord", lopDnsService, lobParameters, lobProps)
                        lobTaskDependency.SetOnlineService(DomainRef)
                        lobTasks.Add(lobTaskDependency)
                        ' A domain whose package id is not VoidInteger gets its package's limits
                        ' on each NS task; plan-only domains get none.
                        If DomainRef.PackageId <> Structures.VoidValue.VoidInteger Then
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                           CLASS_NAME, _
                                                           "BuildDnsZone", _
                                                           "Setting Limits for Domain creation.")
                            lobTaskDependency.SetLimits(DomainRef.ParentPackage.GetLimits())
                        End If

                        ' Each NS task waits for the DNS install task built above.
                        lobTaskDependency.Dependencies.Add(lobTask)

                    Next

                    'Execute create tasks.
                    lopBrokerResult = CoreEngine.GetInstance().ExecuteBrokerTasks(lobTasks)
                    ' Status, not AllStatus, decides whether limits are recorded. On failure the
                    ' broker result is appended, which makes the AllStatus check below stop the
                    ' zone build with DomainFailureBuildZone.
                    If lopBrokerResult.Status = ResponseStatus.Success Then

                        'Now add limits.

                        'Assign the new Domain's Limits list.
                        lopBrokerResult.ResetPointers()
                        ' A new local list, so limits found here are not returned to the caller.
                        lobServiceLimits = New OnlineServiceLimitList()
                        ' Limits are worked out against the domain's own Services, not the
                        ' ServicesRef argument used for the tasks.
                        lopBrokerResult = OnlineServiceEngine.SetLimits(DirectCast(DomainRef, OnlineService), _
                                                                        DirectCast(DomainRef, OnlineService).Services, _
                                                                        lopBrokerResult, _
                                                                        lobTasks, _
                                                                        lobServiceLimits, _
                                                                        True)
                        ' Only a SetLimits result of Fail is appended; any other status lets the
                        ' record pass go ahead.
                        If lopBrokerResult.Status = ResponseStatus.Fail Then
                            lopResult.AppendChild(lopBrokerResult)
                        End If

                    Else

                        'No limits to add.
                        lopResult.AppendChild(lopBrokerResult)

                    End If

                End If

                'Are we proceeding with the installation.
                If lopResult.AllStatus = ResponseStatus.Success Then

                    'Add remaining DNS records.
                    'Loop through the services collection to find a match that provides an IP Address.
                    'We need to link this service to the respective DNS record type (iteration, A, CName, etc...).
                    For Each lopService In ServicesRef

                        'Create A and CName records.
                        For Each lopTemplate As ServiceDnsTemplate In lopService.DnsTemplates

                            'Create params.
                            lobParameters = New ParameterPropertyCollection()
                            ' Service DNS templates carry their record data directly; using the
                            ' buffer lets an empty value be caught by its length.
                            lsBuilder.Append(lopTemplate.DnsRecordData)
                            ' Templates with empty record data produce no task.
                            If lsBuilder.Length <> 0 Then

                                lobParameters.Add("RecordName", lopTemplate.DnsRecordName)
                                lobParameters.Add("RecordData", lsBuilder.ToString())
                                ' The Overwrite entry is added only when Overwrite is True;
                                ' otherwise the key is simply absent.
                                If Overwrite Then lobParameters.Add("Overwrite", "True")
                                ' Service templates always use the Create action here.
                                ' CreateZoneRecordTask adds DomainName and picks the record kind
                                ' from the template type.
                                CreateZoneRecordTask(DnsZoneActionEnum.Create, _
                                                     DomainRef, _
                                                     DirectCast(lopTemplate, Template), _
                                                     lopDnsService, _
                                                     lobTasks, _
                                                     lobParameters, _
                                                     lobProps, _
                                                     LimitsRef)
                                ' Cleared only after a record is made; an empty buffer has nothing
                                ' to clear.
                                lsBuilder.Remove(0, lsBuilder.Length)

                            End If
                        Next

                    Next

                    'Create other records.
                    For Each lopDnsTemplate In TemplatesRef

                        'Created expected parameters.
                        lobParameters = New ParameterPropertyCollection()
                        ' Reset for each plan template, so an unmatched resource skips only its
                        ' own record.
                        lboSuccess = True

                        'Try to lookup an ip address or record data.
                        If lopDnsTemplate.ResourceId = Structures.VoidValue.VoidInteger Then
                            ' A template without a resource (ResourceId equal to VoidInteger) uses
                            ' its stored record data.
                            lsBuilder.Append(lopDnsTemplate.DnsRecordData)
                        Else
                            ' With a resource, the service is matched by the resource's provider
                            ' GUID, and Contains writes the match into lopService through ByRef.
                            If ServicesRef.Contains(lopDnsTemplate.Resource.ProviderGuid, _
                                                    lopService) Then
                                ' The matched service's IP address becomes the record data. A
                                ' service that needs no IP, or has no IpAddress property, fails
                                ' the whole build with DomainFailureIpAddressNotFound. The Exit
                                ' For below then leaves the plan-template loop, and the Status
                                ' check after the loop keeps the batch from running.
                                If lopService.IsIpRequired AndAlso Not lopService.GetProperty("IpAddress") Is Nothing Then
                                    lsBuilder.Append(lopService.GetProperty("IpAddress").Value)
                                Else

                                    'Notify.
                                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                                   CLASS_NAME, _
                                                                   "BuildDnsZone", _
                                                                   String.Format("Unable to retrieve an IP Address from Service {0} based upon the Dns Template Resource {1}.", _
                                                                                 lopService.Key, _
                                                                                 lopDnsTemplate.Resource.Key))

                                    'Append Error Information.
                                    lopResult.SetResponse(ResponseStatus.Failure, _
                                                          ResultCodeEnum.DomainFailureIpAddressNotFound, _
                                                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                          "DomainError", _
                                                          String.Format("dnsrecordname={0}|resourcename={1}|servicename={2}", _
                                                                        lopDnsTemplate.DnsRecordName, _
                                                                        lopDnsTemplate.Resource.Name, _
                                                                        lopService.Name))

                                    'We must quit.
                                    Exit For

                                End If
                            Else

                                'Notify.
                                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                               CLASS_NAME, _
                                                               "BuildDnsZone", _
                                                               String.Format("Unable to match a Service based upon the Dns Template Resource {0}.", _
                                                                             lopDnsTemplate.Resource.Key))
                                ' An unmatched resource is only logged: the record is skipped, the
                                ' loop goes on and the result stays successful.
                                lboSuccess = False

                            End If
                        End If

                        If lboSuccess Then

                            lobParameters.Add("RecordName", lopDnsTemplate.DnsRecordName)
                            ' RecordData can be empty here, for example for a template with no
                            ' resource and no stored data; the length test below then skips the
                            ' task.
                            lobParameters.Add("RecordData", lsBuilder.ToString())
                            If Overwrite Then lobParameters.Add("Overwrite", "True")

                            'Do we have any to create records?
                            If lsBuilder.Length <> 0 Then CreateZoneRecordTask(DnsZoneActionEnum.Create, DomainRef, DirectCast(lopDnsTemplate, Template), lopDnsService, lobTasks, lobParameters, lobProps, LimitsRef)

                        End If
                        ' Cleared for every template, including skipped ones, so data never
                        ' carries over into the next record.
                        lsBuilder.Remove(0, lsBuilder.Length)

                    Next

                    'Are we proceeding with the installation.
                    If lopResult.Status = ResponseStatus.Success Then

                        'Notify.
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "BuildDnsZone", _
                                                       String.Format("Preparing to execute tasks on the Broker to build the DNS Zone for Domain {0}.", _
                                                                     DomainRef.Name))

                        'Go on to perform the batch process.
                        lopBrokerResult = CoreEngine.GetInstance().ExecuteBrokerTasks(lobTasks)

                        'Did we succeed? If not, then we errored.
                        If lopBrokerResult.Status = ResponseStatus.Fail Then

                            'Notify.
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                           CLASS_NAME, _
                                                           "BuildDnsZone", _
                                                           String.Format("Failed to build the DNS Zone via the Broker for Domain {0}.", _
                                                                         DomainRef.Name))

                            ' Only a broker status of Fail is appended; either way, the AllStatus
                            ' check that follows sets the final response code.
                            lopResult.AppendChild(lopBrokerResult)

                        End If

                        'Verify the response.
                        If lopBrokerResult.AllStatus = ResponseStatus.Success Then

                            'Notify.
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                           CLASS_NAME, _
                                                           "BuildDnsZone", _
                                                           String.Format("Successfully created DNS Zone for Domain {0}.", _
                                                                         DomainRef.Name))

                            'Append Success Information.
                            lopResult.SetResponse(ResponseStatus.Success, _
                                                  ResultCodeEnum.DomainSuccessBuildZone, _
                                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                  "DomainSuccess", _
                                                  String.Format("domainname={0}", _
                                                                DomainRef.Name))

                        Else

                            'Notify.
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                           CLASS_NAME, _
                                                           "BuildDnsZone", _
                                                           String.Format("Failed to create DNS Zone for Domain {0}.", _
                                                                         DomainRef.Name))

                            'Append Error Information.
                            lopResult.SetResponse(ResponseStatus.Failure, _
                                                  ResultCodeEnum.DomainFailureBuildZone, _
                                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                  "DomainError", _
                                                  String.Format("domainname={0}", _
                                                                DomainRef.Name))
                        End If

                    End If

                Else
                    'Notify.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                     CLASS_NAME, _
                                                     "BuildDnsZone", _
                                                     String.Format("Failed to Install the DNS Zone for Domain {0}.", _
                                                                   DomainRef.Name))

                    'Append Error Information.
                    lopResult.SetResponse(ResponseStatus.Failure, _
                                          ResultCodeEnum.DomainFailureBuildZone, _
                                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                          "DomainError", _
                                          String.Format("domainname={0}", _
                                                        DomainRef.Name))

                End If

            Else

                'Notify.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "BuildDnsZone", _
                                               String.Format("Unable to create DNS Zone for Domain {0} as no DNS Services were used to create the Domain.", _
                                                             DomainRef.Name))

                'Append Error Information.
                lopResult.SetResponse(ResponseStatus.Failure, _
                                      ResultCodeEnum.DomainFailureDnsServiceNotFound, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "DomainError", _
                                      String.Format("domainname={0}", _
                                                    DomainRef.Name))

            End If

        Catch ex As Exception

            'Notify.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "BuildDnsZone", _
                                           String.Format("The exception {0} occurred while attempting to build a DNS Zone.", _
                                                         ex.Message))

            'Append Error Information.
            lopResult.SetResponse(ResponseStatus.Failure, _
                                  ResultCodeEnum.Failure, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic")
            ' As elsewhere, the existing lopResult is reused, so children appended earlier stay
            ' attached to the Generic failure.
            lopResult.AdvancedErrors = String.Format("The following exception occurred while attempting to build a DNS Zone: {0}.", _
                                                     ex.StackTrace)

        End Try

        'Return the result.
        Return lopResult

    End Function

    ''' <summary>
    ''' Compares the records the templates would produce with a zone XML document, instead of
    ''' building tasks. Service and plan DNS templates are looked up by record type and name, and
    ''' the names not found are gathered into the result's string. IP lookups for plan templates
    ''' follow the same rules as in BuildDnsZone, so a template whose service cannot supply an IP
    ''' ends the check with DomainFailureIpAddressNotFound.
    ''' </summary>
    Friend Shared Function CheckDnsZone(ByVal Install As Boolean, _
                                        ByRef DomainRef As Domain, _
                                        ByRef ServicesRef As ServiceCollection, _
                                        ByRef TemplatesRef As DnsTemplateCollection, _
                                        ByRef LimitsRef As PackageLimitCollection, _
                         ByRef Zone As System.Xml.XmlDocument) As Result

        'Declare variables.
        Dim lopResult As New Result
        ' Loop variable of the service-template pass; in the plan-template pass,
        ' ServicesRef.Contains fills it with the matched service.
        Dim lopService As Service = Nothing
        Dim lopDnsService As Service = Nothing
        Dim lobDnsServices As ServiceCollection = Nothing
        ' Holds the resolved data for one plan template; the XML lookup itself uses only the type
        ' and the name.
        Dim lsBuilder As New System.Text.StringBuilder
        Dim lobProps As Base.Provider.PublicPropertiesCollection = Nothing
        Dim lboSuccess As Boolean = False
        ' Collects the names of records not found in Zone, each followed by a separator.
        Dim sbMissing As New System.Text.StringBuilder
        Dim lopNode As System.Xml.XmlNode

        'Notify.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "CheckDnsZone", _
                                       String.Format("Attempting to check the DNS Zone for Domain {0}.", _
                                                     DomainRef.Name))

        'Wrap in Try/Catch.
        Try

            lobDnsServices = ServicesRef.RetrieveType(ProviderTypeEnum.DNS)
            ' With no DNS service the check fails with DomainFailureDnsServiceNotFound and Zone is
            ' never read.
            If lobDnsServices.Count <> 0 Then

                'We have Dns !! 
                lopDnsService = lobDnsServices(0)
                lobProps = ServiceEngine.GetPublicProperties(lopDnsService, ServicesRef)

                'Loop through the services collection to find a match that provides an IP Address.
                'We need to link this service to the respective DNS record type (iteration, A, CName, etc...).
                For Each lopService In ServicesRef

                    'root checks
                    For Each lopTemplate As ServiceDnsTemplate In lopService.DnsTemplates

                        ' The XPath is built from the template type's enum name and the record
                        ' name; for example, type Host and name www give
                        ' Zone/HostRecords/HostRecord[@name='www']. No node means the record is
                        ' missing. Service templates are checked whether or not their record data
                        ' is empty.
                        lopNode = Zone.SelectSingleNode(String.Format("Zone/{0}Records/{0}Record[@name='{1}']", lopTemplate.TemplateType.ToString(), lopTemplate.DnsRecordName))
                        If lopNode Is Nothing Then
                            ' Only the record name is kept, not its type, so missing records of
                            ' different types with the same name each appear under that one name.
                            sbMissing.Append(lopTemplate.DnsRecordName).Append("\n")
                        End If

                    Next

                Next

                'Check other records.
                For Each lopDnsTemplate In TemplatesRef

                    ' Reset for each plan template; an unmatched resource skips the lookup for
                    ' that template only.
                    lboSuccess = True

                    'Try to lookup an ip address or record data.
                    If lopDnsTemplate.ResourceId = Structures.VoidValue.VoidInteger Then
                        lsBuilder.Append(lopDnsTemplate.DnsRecordData)
                    Else
                        ' Same resource matching as in BuildDnsZone: Contains sets lopService
                        ' through ByRef to the service with the resource's provider GUID.
                        If ServicesRef.Contains(lopDnsTemplate.Resource.ProviderGuid, _
                                                lopService) Then
                            ' A matched service that needs no IP, or lacks IpAddress, sets
                            ' DomainFailureIpAddressNotFound, and the Exit For below ends the
                            ' plan-template loop.
                            If lopService.IsIpRequired AndAlso Not lopService.GetProperty("IpAddress") Is Nothing Then
                                lsBuilder.Append(lopService.GetProperty("IpAddress").Value)
                            Else

                                'Notify.
                                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                               CLASS_NAME, _
                                                               "CheckDnsZone", _
                                                               String.Format("Unable to retrieve an IP Address from Service {0} based upon the Dns Template Resource {1}.", _
                                                                             lopService.Key, _
                                                                             lopDnsTemplate.Resource.Key))

                                'Append Error Information.
                                lopResult.SetResponse(ResponseStatus.Failure, _
                                                      ResultCodeEnum.DomainFailureIpAddressNotFound, _
                                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                      "DomainError", _
                                                      String.Format("dnsrecordname={0}|resourcename={1}|servicename={2}", _
                                                                    lopDnsTemplate.DnsRecordName, _
                                                                    lopDnsTemplate.Resource.Name, _
                                                                    lopService.Name))

                                'We must quit.
                                Exit For

                            End If
                        Else

                            'Notify.
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                           CLASS_NAME, _
                                                           "CheckDnsZone", _
                                                           String.Format("Unable to match a Service based upon the Dns Template Resource {0}.", _
                                                                         lopDnsTemplate.Resource.Key))
                            ' An unmatched resource is neither reported as missing nor treated as
                            ' a failure; the template is just skipped.
                            lboSuccess = False

                        End If

                    End If

                    If lboSuccess Then
                        ' Same XPath form as above; for example, a Text template named mail is
                        ' looked up at Zone/TextRecords/TextRecord[@name='mail'].
                        lopNode = Zone.SelectSingleNode(String.Format("Zone/{0}Records/{0}Record[@name='{1}']", lopDnsTemplate.TemplateType.ToString(), lopDnsTemplate.DnsRecordName))
                        If lopNode Is Nothing Then
                            ' For example, if plan records www and ftp are absent, this part of
                            ' sbMissing ends as 'www,ftp,'.
                            sbMissing.Append(lopDnsTemplate.DnsRecordName).Append(",")
                        End If

                    End If
                    ' Cleared on every pass, so each template starts with an empty buffer.
                    lsBuilder.Remove(0, lsBuilder.Length)

                Next

                ' An IP failure recorded in the loop is returned at once, before the
                ' missing-record outcome could overwrite it.
                If lopResult.Status <> ResponseStatus.Success Then
                    Return lopResult
                End If

                ' Any missing name sets Fail with DomainFailureMissingRecords and puts the list on
                ' the result through SetString.
                If sbMissing.ToString().Length > 0 Then
                    lopResult.Status = ResponseStatus.Fail
                    lopResult.StatusCode = ResultCodeEnum.DomainFailureMissingRecords
                    lopResult.SetString(sbMissing.ToString())
                Else
                    ' Status is set directly here, not through SetResponse, so a passing check
                    ' carries no message code.
                    lopResult.Status = ResponseStatus.Success
                End If

            Else

                'Notify.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "CheckDnsZone", _
                                               String.Format("Unable to create DNS Zone for Domain {0} as no DNS Services were used to create the Domain.", _
                                                             DomainRef.Name))

                'Append Error Information.
                lopResult.SetResponse(ResponseStatus.Failure, _
                                      ResultCodeEnum.DomainFailureDnsServiceNotFound, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "DomainError", _
                                      String.Format("domainname={0}", _
                                                    DomainRef.Name))

            End If

        Catch ex As Exception

            'Notify.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "CheckDnsZone", _
                                           String.Format("The exception {0} occurred while attempting to build a DNS Zone.", _
                                                         ex.Message))

            'Append Error Information.
            lopResult.SetResponse(ResponseStatus.Failure, _
                                  ResultCodeEnum.Failure, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic")
            lopResult.AdvancedErrors = String.Format("The following exception occurred while attempting to build a DNS Zone: {0}.", _
                                                     ex.StackTrace)

        End Try

        'Return the result.
        Return lopResult

    End Function

    ''' <summary>
    ''' Builds one record task and appends it to TasksRef. The template type picks an A (Host),
    ''' CNAME (Alias), MX or TXT (Text) record, and Action picks the create or remove method name.
    ''' DomainName is added to the caller's Parameters collection, which is why every caller passes
    ''' a new collection per record. The task id is TasksRef.Count + 1, continuing the caller's
    ''' numbering.
    ''' </summary>
    Private Shared Sub CreateZoneRecordTask(ByVal Action As DnsZoneActionEnum, _
                                            ByRef DomainRef As Domain, _
                                            ByRef TemplateRecordRef As Template, _
                                            ByRef PrimaryDnsServiceRef As Service, _
                                            ByRef TasksRef As TaskCollection, _
                                            ByRef Parameters As ParameterPropertyCollection, _
                                            ByRef PublicProperties As Base.Provider.PublicPropertiesCollection, _
                                            ByRef LimitsRef As PackageLimitCollection)

        'Declare variables.
        Dim lobTask As Task = Nothing

        'Add Domain name.
        Parameters.Add("DomainName", DomainRef.Name)

        'Perform Dns Action.
        Select Case TemplateRecordRef.TemplateType

            ' Host templates map to A records.
            Case Enumerators.DnsTemplateTypeEnum.Host

                Select Case Action
                    Case DnsZoneActionEnum.Create
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "CreateZoneRecordTask", _
                                                       String.Format("Attempting to create Task to create A Record for Domain {0}.", _
                                                                     DomainRef.Name))
                        ' For example, with three tasks already in TasksRef, this task gets the id
                        ' '4'.
                        lobTask = New Task((TasksRef.Count + 1).ToString, "CreateARecord", PrimaryDnsServiceRef, Parameters, PublicProperties)

                    Case DnsZoneActionEnum.Remove
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "CreateZoneRecordTask", _
                                                       String.Format("Attempting to create Task to remove A Record for Domain {0}.", _
                                                                     DomainRef.Name))
                        lobTask = New Task((TasksRef.Count + 1).ToString, "RemoveARecord", PrimaryDnsServiceRef, Parameters, PublicProperties)

                End Select
                lobTask.SetOnlineService(DomainRef)
                TasksRef.Add(lobTask)

            ' Alias templates map to CNAME records.
            Case Enumerators.DnsTemplateTypeEnum.Alias
                Select Case Action
                    Case DnsZoneActionEnum.Create
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "CreateZoneRecordTask", _
                                                       String.Format("Attempting to create Task to create CName Record for Domain {0}.", _
                                                                     DomainRef.Name))
                        lobTask = New Task((TasksRef.Count + 1).ToString, "CreateCNAMERecord", PrimaryDnsServiceRef, Parameters, PublicProperties)

                    Case DnsZoneActionEnum.Remove
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "CreateZoneRecordTask", _
                                                       String.Format("Attempting to create Task to Remove CName Record for Domain {0}.", _
                                                                     DomainRef.Name))
                        lobTask = New Task((TasksRef.Count + 1).ToString, "RemoveCNAMERecord", PrimaryDnsServiceRef, Parameters, PublicProperties)

                End Select
                lobTask.SetOnlineService(DomainRef)
                TasksRef.Add(lobTask)

            ' MX is the only kind that adds RecordPriority, taken as text from the template's
            ' DnsRecordPreference, for both create and remove.
            Case Enumerators.DnsTemplateTypeEnum.MX
                Select Case Action
                    Case DnsZoneActionEnum.Create
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "CreateZoneRecordTask", _
                                                       String.Format("Attempting to create Task to create MX Record for Domain {0}.", _
                                                                     DomainRef.Name))
                        Parameters.Add("RecordPriority", TemplateRecordRef.DnsRecordPreference.ToString())
                        lobTask = New Task((TasksRef.Count + 1).ToString, "CreateMXRecord", PrimaryDnsServiceRef, Parameters, PublicProperties)

                    Case DnsZoneActionEnum.Remove
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "CreateZoneRecordTask", _
                                                       String.Format("Attempting to create Task to Remove MX Record for Domain {0}.", _
                                                                     DomainRef.Name))
                        Parameters.Add("RecordPriority", TemplateRecordRef.DnsRecordPreference.ToString())
                        lobTask = New Task((TasksRef.Count + 1).ToString, "RemoveMXRecord", PrimaryDnsServiceRef, Parameters, PublicProperties)

                End Select
                lobTask.SetOnlineService(DomainRef)
                TasksRef.Add(lobTask)

            ' Text templates map to TXT records.
            Case Enumerators.DnsTemplateTypeEnum.Text
                Select Case Action
                    Case DnsZoneActionEnum.Create
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "CreateZoneRecordTask", _
                                                       String.Format("Attempting to create Task to create TXT Record for Domain {0}.", _
                                                                     DomainRef.Name))
                        lobTask = New Task((TasksRef.Count + 1).ToString, "CreateTXTRecord", PrimaryDnsServiceRef, Parameters, PublicProperties)

                    Case DnsZoneActionEnum.Remove
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "CreateZoneRecordTask", _
                                                       String.Format("Attempting to create Task to remove TXT Record for Domain {0}.", _
                                                                     DomainRef.Name))
                        lobTask = New Task((TasksRef.Count + 1).ToString, "RemoveTXTRecord", PrimaryDnsServiceRef, Parameters, PublicProperties)

                End Select
                lobTask.SetOnlineService(DomainRef)
                TasksRef.Add(lobTask)

        End Select
        ' Record tasks carry package limits only when the caller passes them; InstallDomain and
        ' UpdateDnsZone pass Nothing for domains without a package.
        If Not LimitsRef Is Nothing Then
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "CreateZoneRecordTask", _
                                           "Setting Limits.")
            lobTask.SetLimits(LimitsRef)
        End If

    End Sub

#End Region

#Region "UpdateDnsZone Method"

    ''' <summary>
    ''' Updates a Domains' DNS Zone.
    ''' </summary>
    ''' <param name="DomainRef">A reference to the domain.</param> 
    ''' <param name="DomainServiceRef">A reference to the updated DomainService.</param>
    ''' <returns>A Result object instance specifying success or failure.</returns>
    ''' <remarks></remarks>
    Friend Shared Function UpdateDnsZone(ByRef DomainRef As Domain, _
                                         ByRef DomainServiceRef As DomainService) As Result

        'Declare variables.
        Dim lopResult As New Result
        ' Holds the broker result; it is appended to lopResult only when its status is Fail.
        Dim lopBrokerResult As Result = Nothing
        ' The domain's first DNS service; every removal task runs against it.
        Dim lopDnsService As DomainService = Nothing
        Dim lobDnsServices As DomainServiceCollection = Nothing
        ' Buffer for one record's data, emptied after each task is built.
        Dim lsBuilder As New System.Text.StringBuilder
        ' Loop variable of the first pass. In the second pass, Services.Contains fills it with the
        ' service that matches a template's resource.
        Dim lopService As DomainService = Nothing
        Dim lobTasks As New TaskCollection
        Dim lobParameters As ParameterPropertyCollection = Nothing
        ' Stays Nothing for domains without a package, so removal tasks then carry no limits.
        Dim lobLimits As PackageLimitCollection = Nothing

        'Notify.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "UpdateDnsZone", _
                                       String.Format("Attempting to update the DNS Zone for Domain {0} for the Domain Service {1}, which is being removed from the Domain.", _
                                                     DomainRef.Key, _
                                                     DomainServiceRef.Key))

        'Wrap in Try/Catch.
        Try

            ' Works from the domain's own Services, not from a collection passed in; the service
            ' being removed is identified only through DomainServiceRef.
            lobDnsServices = DomainRef.Services.RetrieveType(ProviderTypeEnum.DNS)
            ' A domain without DNS has no zone to change, so the Else branch reports
            ' DomainSuccessBuildZone rather than a failure.
            If lobDnsServices.Count <> 0 Then

                'We have Dns !! 
                lopDnsService = lobDnsServices(0)
                ' A package id other than VoidInteger marks a package-based domain, and its
                ' package's Limits then go on every removal task.
                If DomainRef.PackageId <> Structures.VoidValue.VoidInteger Then lobLimits = DomainRef.ParentPackage.Limits

                'Loop through the services collection to find a match that provides an IP Address.
                'We need to link this service to the respective DNS record type (iteration, A, CName, etc...).
                For Each lopService In DomainRef.Services

                    'Only the Domain Service being removed.
                    If String.Compare(lopService.Key, DomainServiceRef.Key, False, CultureInfo.InvariantCulture) = 0 Then
                        ' Only the service whose Key equals DomainServiceRef.Key, compared
                        ' case-sensitively with the invariant culture, has its own templates
                        ' removed.
                        For Each lopTemplate As ServiceDnsTemplate In lopService.DnsTemplates

                            'Create params.
                            lobParameters = New ParameterPropertyCollection()
                            lsBuilder.Append(lopTemplate.DnsRecordData)
                            ' Templates with empty data produce no remove task, just as
                            ' BuildDnsZone created none for them.
                            If lsBuilder.Length <> 0 Then
                                lobParameters.Add("RecordName", lopTemplate.DnsRecordName)
                                lobParameters.Add("RecordData", lsBuilder.ToString())
                                ' Public properties come from the service being removed, resolved
                                ' against the domain's services, while the task itself runs on the
                                ' DNS service.
                                CreateZoneRecordTask(DnsZoneActionEnum.Remove, _
                                                     DomainRef, _
                                                     DirectCast(lopTemplate, Template), _
                                                     DirectCast(lopDnsService, Service), _
                                                     lobTasks, _
                                                     lobParameters, _
                                                     OnlineServiceEngine.GetPublicProperties(DirectCast(lopService, OnlineServiceService), _
                                                                                             DirectCast(DomainRef, OnlineService).Services), _
                                                                                             lobLimits)
                                lsBuilder.Remove(0, lsBuilder.Length)
                            End If
                        Next
                    End If

                Next

                'Remove other records.
                For Each lopDnsTemplate In DomainRef.ParentPlanTemplate.DnsTemplates

                    ' A plan-template record is removed only when its resource's provider GUID
                    ' equals that of the service being removed; templates without a resource are
                    ' never touched.
                    If Not lopDnsTemplate.Resource Is Nothing AndAlso DomainServiceRef.ProviderGuid.CompareTo(lopDnsTemplate.Resource.ProviderGuid) = 0 Then

                        'Created expected parameters.
                        lobParameters = New ParameterPropertyCollection()
                        ' When no domain service matches, the buffer stays empty and the remove
                        ' task is still built, with an empty RecordData.
                        If DomainRef.Services.Contains(lopDnsTemplate.Resource.ProviderGuid, lopService) Then
                            If lopService.IsIpRequired AndAlso Not lopService.GetProperty("IpAddress") Is Nothing Then
                                lsBuilder.Append(lopService.GetProperty("IpAddress").Value)
                            Else

                                'Notify.
                                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                                CLASS_NAME, _
                                                                "UpdateDnsZone", _
                                                                String.Format("Unable to retrieve an IP Address from Service {0} based upon the Dns Template Resource {1}.", _
                                                                              lopService.Key, _
                                                                              lopDnsTemplate.Resource.Key))

                                'Append Error Information.
                                lopResult.SetResponse(ResponseStatus.Failure, _
                                                        ResultCodeEnum.DomainFailureIpAddressNotFound, _
                                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                        "DomainError", _
                                                        String.Format("dnsrecordname={0}|resourcename={1}|servicename={2}", _
                                                                      lopDnsTemplate.DnsRecordName, _
                                                                      lopDnsTemplate.Resource.Name, _
                                                                      lopService.Name))
                                ' Ends the plan-template loop. The failure status then keeps the
                                ' batch from being executed, so no removal task runs at all.
                                Exit For

                            End If
                        End If

                        'Do we have any records to remove?
                        lobParameters.Add("RecordName", lopDnsTemplate.DnsRecordName)
                        lobParameters.Add("RecordData", lsBuilder.ToString())
                        ' Here the public properties come from lopService, the service matched
                        ' through the template's resource.
                        CreateZoneRecordTask(DnsZoneActionEnum.Remove, DomainRef, DirectCast(lopDnsTemplate, Template), DirectCast(lopDnsService, Service), lobTasks, lobParameters, OnlineServiceEngine.GetPublicProperties(DirectCast(lopService, OnlineServiceService), _
                                                                                                                                                                                                                            DirectCast(DomainRef, OnlineService).Services), lobLimits)
                        lsBuilder.Remove(0, lsBuilder.Length)

                    End If

                Next

                'Were all domain services updated?
                If lopResult.Status = ResponseStatus.Success Then

                    'Notify.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   CLASS_NAME, _
                                                   "UpdateDnsZone", _
                                                   String.Format("Preparing to execute tasks on the Broker to update the DNS Zone for Domain {0}.", _
                                                                 DomainRef.Key))

                    'Go on to perform the batch process.
                    lopBrokerResult = CoreEngine.GetInstance().ExecuteBrokerTasks(lobTasks)

                    'Did we succeed? If not, then we errored.
                    If lopBrokerResult.Status = ResponseStatus.Fail Then

                        'Notify.
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "UpdateDnsZone", _
                                                       String.Format("Failed to update the DNS Zone via the Broker for Domain {0}.", _
                                                                     DomainRef.Key))

                        ' The broker's failure detail is kept as a child, while the check below
                        ' sets the response code to DomainFailureBuildZone.
                        lopResult.AppendChild(lopBrokerResult)

                    End If

                    'Verify the response.
                    If lopBrokerResult.AllStatus = ResponseStatus.Success Then

                        'Notify.
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "UpdateDnsZone", _
                                                       String.Format("Successfully updated DNS Zone for Domain {0}.", _
                                                                     DomainRef.Name))

                        'Append Success Information.
                        lopResult.SetResponse(ResponseStatus.Success, _
                                              ResultCodeEnum.DomainSuccessBuildZone, _
                                              "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                              "DomainSuccess", _
                                              String.Format("domainname={0}", _
                                                            DomainRef.Name))

                    Else

                        'Notify.
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                       CLASS_NAME, _
                                                       "UpdateDnsZone", _
                                                       String.Format("Failed to update DNS Zone for Domain {0}.", _
                                                                     DomainRef.Name))

                        'Append Error Information.
                        lopResult.SetResponse(ResponseStatus.Failure, _
                                              ResultCodeEnum.DomainFailureBuildZone, _
                                              "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                              "DomainError", _
                                              String.Format("domainname={0}", _
                                                            DomainRef.Name))
                    End If

                End If

            Else

                'Notify.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "UpdateDnsZone", _
                                               String.Format("Unable to update DNS Zone for Domain {0} as no DNS Services were used to create the Domain.", _
                                                             DomainRef.Key))

                'Append Success Information.
                lopResult.SetResponse(ResponseStatus.Success, _
                                      ResultCodeEnum.DomainSuccessBuildZone, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "DomainSuccess", _
                                      String.Format("domainname={0}", _
                                                    DomainRef.Name))

            End If

        Catch ex As Exception

            'Notify.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "UpdateDnsZone", _
                                           String.Format("The exception {0} occurred while attempting to update a DNS Zone.", _
                                                         ex.Message))

            'Append Error Information.
            lopResult.SetResponse(ResponseStatus.Failure, _
                                  ResultCodeEnum.Failure, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic")
            ' Exceptions mark the existing result as a Generic failure, keeping any children
            ' already appended.
            lopResult.AdvancedErrors = String.Format("The following exception occurred while attempting to update a DNS Zone: {0}.", _
                                                     ex.StackTrace)

        End Try

        'Return the result.
        Return lopResult

    End Function

#End Region

#Region "Usage Methods"

#Region "GetHostedDomainsCount Method"

    ''' <summary>
    ''' Gets the count of active Hosted Domains.
    ''' </summary>
    ''' <returns>The number of Hosted Domains.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetHostedDomainCount() As Integer

        ' Declare Variables
        Dim lobHelmConnection As New SqlClient.SqlConnection
        ' Disposed in the Finally block whatever the outcome.
        Dim lobHelmCommand As New SqlClient.SqlCommand
        ' Nothing assigned to an Integer is 0, so 0 is returned when the query fails with a
        ' SqlException.
        Dim result As Integer = Nothing

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       CLASS_NAME, _
                                       "GetHostedDomainsCount", _
                                       "Attempting to retrieve the Hosted Domain usage from the database.")

        ' Create & Open Connection
        lobHelmConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        ' Only SqlException is caught; other exceptions propagate after the Finally block runs.
        Try

            ' Opened inside the Try, so a failure to connect is logged the same way as a query
            ' error.
            lobHelmConnection.Open()

            'Build Helm query.
            lobHelmCommand.Connection = lobHelmConnection
            ' Counts OnlineService rows joined to a property row named Status whose value equals
            ' @Status; the vbTab only separates SELECT from COUNT.
            lobHelmCommand.CommandText = "SELECT" & vbTab & "COUNT(OS.OnlineServiceId) FROM OnlineService OS INNER JOIN OnlineServiceProperty OSP ON Os.OnlineServiceId = OSP.OnlineServiceId WHERE OSP.PropertyName = 'Status' AND OSP.PropertyValue = @Status"
            ' The status value is bound as a parameter rather than concatenated, and is compared
            ' as a string with PropertyValue.
            lobHelmCommand.Parameters.AddWithValue("@Status", "0")
            lobHelmCommand.CommandType = CommandType.Text

            'Return the number of Hosted Domains.
            result = CInt(lobHelmCommand.ExecuteScalar())

        Catch ex As SqlClient.SqlException

            ' A summary line is logged first, then one line for each SQL error.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "GetHostedDomainsCount", _
                                           "Failed to retrieve the Hosted Domain Count with the following exceptions...")

            'Write out errors from SQL Server
            Dim lopError As SqlClient.SqlError
            ' One SqlException can carry several errors; each is logged with its procedure, number
            ' and message.
            For Each lopError In ex.Errors

                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                               CLASS_NAME, _
                                               "GetHostedDomainsCount", _
                                               String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                             lopError.Procedure, _
                                                             lopError.Number, _
                                                             lopError.Message))
            Next

        Finally

            'Close and dispose the Helm connection.
            lobHelmCommand.Dispose()
            ' Close and Dispose run only when the connection is in the Open state.
            If lobHelmConnection.State = System.Data.ConnectionState.Open Then
                lobHelmConnection.Close()
                lobHelmConnection.Dispose()
            End If

        End Try

        ' 0 after a SQL failure; otherwise the scalar count converted with CInt.
        Return result

    End Function

#End Region

#End Region

End Class
