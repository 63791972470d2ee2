' Holds the shared routines that create, load, save and delete Services and their related data.
' Most routines open their own SqlConnection from HelmData's connection string and run one stored
' procedure through Helm4DB. Each maps the reader columns or output values into domain objects and
' reports the outcome as a Result, which is set to Success only when the procedure returns zero.
' Create is the main chain: it updates the Provider, saves a new Service, builds its methods and
' parameters, then calls UpdateServiceLimits, which may pull in GetTemplateLimits, and finally
' registers the Service in the configuration file. GetExtensions instead asks the remote server
' through a broker task and parses the XML it returns. Dates travel to and from the database as
' tick counts and are read back as UTC.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Response.ResponseStatus
Imports SOLTAVIK.Helm.Response.AdvancedErrorType
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics.Log
Imports SOLTAVIK.Base.Utility
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Broker.Task
Imports System.Data
Imports System.Data.SqlClient


''' <summary>
''' Gathers every Service routine as Shared members with no instance state, so callers use the class
''' name directly and all working data lives in the objects passed by reference.
''' </summary>
Friend NotInheritable Class ServiceEngine

#Region "Class Variables"

    ''' <summary>
    ''' Passed as the class argument of every Debug and Error log call below, so entries from all
    ''' methods here share one source name.
    ''' </summary>
    Private Const CLASS_NAME As String = "ServiceEngine"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Runs once, before the first use of any Shared member, and only writes a debug entry; no
    ''' state is prepared here.
    ''' </summary>
    Shared Sub New()
        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates and persists a new Service for the given server from a Provider, then builds one
    ''' Service Method per Provider method and Service Method Parameters for the parameters that
    ''' match by name. ServiceRef is replaced with the new object as soon as the Provider update
    ''' succeeds, so the caller holds it even when a later step fails. Each failing step appends its
    ''' Result as a child of serviceResult, and the final response is chosen from
    ''' serviceResult.AllStatus once all steps have run.
    ''' </summary>
    Friend Shared Function Create(ByRef ServerRef As Server, ByVal [FriendlyName] As String, ByRef ProviderRef As Provider, _
                                  ByRef ServiceRef As Service) As Result

        ' Collects the Results of failed steps as children; it only gets its own response at the
        ' end of the Try block.
        Dim serviceResult As New Result
        ' Reused for every step's outcome; the later checks read whichever step ran last, and that
        ' decides whether limits and the configuration file are handled.
        Dim updateResult As Result = Nothing
        ' Taken once so the new Service's creation and last-modified times are identical.
        Dim dtTimestamp As Date = Date.UtcNow
        Dim moduleMethod As ModuleMethod = Nothing
        Dim serviceMethod As ServiceMethod = Nothing
        Dim providerMethodParameter As ProviderMethodParameter = Nothing
        Dim serviceMethodParameter As ServiceMethodParameter = Nothing

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a Service.")

        Try

            'Call the Provider Update method to update or create the Provider.
            updateResult = ProviderEngine.UpdateProvider(ProviderRef, ServerRef)

            'Check to ensure that the Provider was Updated.
            If updateResult.Status = ResponseStatus.Success Then

                ' Built with -1 for the identity; the database row is only created by the Save
                ' call that follows. Name, Guid, type codes, version and the IP requirement are
                ' copied from the Provider that UpdateProvider has just processed, while
                ' FriendlyName comes from the caller.
                ServiceRef = New Service(-1, ServerRef.ServerId, ProviderRef.Name, [FriendlyName], ProviderRef.ProviderGuid, ProviderRef.Type.Code, _
                                         ProviderRef.OnlineServiceType.Code, ProviderRef.Version, True, ProviderRef.GetFriendlyName(False), ProviderRef.IsIpAddressRequired, _
                                         dtTimestamp, dtTimestamp)

                ' Methods and parameters are only created after this save reports Success, so
                ' method creation never runs for a Service whose save failed.
                updateResult = ServiceRef.Save
                If updateResult.Status = ResponseStatus.Success Then

                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Attempting to create methods for Service Id {0}.", ServiceRef.ServiceId))

                    'Loop through each method that belong to the Provider 
                    'trying to do create a new Service Method.
                    For Each providerMethod As ProviderMethod In ProviderRef.Methods

                        'Retrieve the Module Method.
                        updateResult = ModuleMethodEngine.GetInstance.GetMethod(ProviderRef.ProviderGuid, providerMethod.Name, moduleMethod)
                        ' A Provider method with no Module Method, looked up by Provider Guid and
                        ' method name, stops the whole method loop; methods created earlier stay
                        ' in place.
                        If updateResult.Status = ResponseStatus.Success Then

                            ' The new Service Method takes the Provider method's sub-domain and
                            ' domain-alias list flags and comes back through serviceMethod, which
                            ' the parameter loop below then uses.
                            updateResult = ServiceMethodEngine.GetInstance.Create(ServiceRef, moduleMethod, providerMethod.IsSubDomainListRequired, _
                                                                                  providerMethod.IsDomainAliasListRequired, serviceMethod)

                            If updateResult.Status = ResponseStatus.Success Then

                                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Attempting to create parameters for method {0} on Service Id {1}.", providerMethod.Name, ServiceRef.ServiceId))

                                ' Parameters are matched by name against the Module Method fetched
                                ' above rather than created from the Provider parameter itself.
                                For Each providerParameter As ProviderMethodParameter In providerMethod.Parameters

                                    ' Find fills providerMethodParameter with the Module Method's
                                    ' parameter of the same name; a Provider parameter with no
                                    ' such name is skipped without any error. For example, if the
                                    ' Provider lists A, B and C and the Module Method only has A
                                    ' and C, two Service Method Parameters are made.
                                    If moduleMethod.Parameters.Find(providerParameter.Name, providerMethodParameter) Then

                                        ' Each Service Method Parameter is built from the Service
                                        ' Method created above and the Module Method's parameter
                                        ' found by Find.
                                        updateResult = ServiceMethodParameterEngine.GetInstance.Create(serviceMethod, providerMethodParameter, serviceMethodParameter)
                                        ' Only an explicit Fail stops the parameter loop; any
                                        ' other status lets it continue.
                                        If updateResult.Status = ResponseStatus.Fail Then

                                            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create parameters for method {0} on Service Id {1}.", providerMethod.Name, ServiceRef.ServiceId))

                                            serviceResult.AppendChild(updateResult)
                                            ' Leaves only the parameter loop; the method loop goes
                                            ' on with the next Provider method, and the appended
                                            ' child still turns the final response into a failure.
                                            Exit For

                                        End If

                                    End If

                                Next providerParameter

                            Else

                                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create method {0} on Service Id {1}.", providerMethod.Name, ServiceRef.ServiceId))

                                serviceResult.AppendChild(updateResult)
                                ' A failed Service Method leaves the method loop at once, so
                                ' updateResult stays a failure and the limit and configuration
                                ' steps below are skipped.
                                Exit For

                            End If

                        Else

                            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to retrieve method {0} on Service Id {1}.", providerMethod.Name, ServiceRef.ServiceId))

                            serviceResult.AppendChild(updateResult)
                            ' The same exit as for a failed method creation: the remaining
                            ' Provider methods are not processed.
                            Exit For

                        End If

                    Next providerMethod

                    ' Checks the last step that ran. With no Provider methods this is still the
                    ' Service save result; otherwise it is the last method or parameter creation.
                    ' Limits are synchronised only on Success.
                    If updateResult.Status = ResponseStatus.Success Then

                        ' Passes the new Service so UpdateServiceLimits creates a Service Limit
                        ' for each Provider limit it does not already have; a Fail here also
                        ' blocks the configuration step because updateResult is reused.
                        updateResult = UpdateServiceLimits(ProviderRef, ServiceRef)
                        If updateResult.Status = ResponseStatus.Fail Then
                            serviceResult.AppendChild(updateResult)
                        End If

                    End If

                    If updateResult.Status = ResponseStatus.Success Then

                        ' Registers the Service's Provider Guid and version in the server's
                        ' configuration file, with True, False and -1 passed as they stand; only
                        ' an explicit Fail is recorded.
                        updateResult = CoreEngine.AddServiceToConfigFile(ServerRef, ServiceRef.ProviderGuid, ServiceRef.Version, True, False, -1)
                        If updateResult.Status = ResponseStatus.Fail Then

                            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to add Service Id {0} to the configuration file.", ServiceRef.ServiceId))

                            serviceResult.AppendChild(updateResult)

                        End If

                    End If

                Else

                    ' Reached when the Service save fails; no methods, limits or configuration
                    ' entries are attempted.
                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Failed to create Service.")

                    serviceResult.AppendChild(updateResult)

                End If

            Else

                ' When UpdateProvider fails, no Service is built, so ServiceRef keeps its incoming
                ' value.
                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Failed to update the Provider.")

                serviceResult.AppendChild(updateResult)

            End If

            'Return the appropriate result back to the calling method.
            If serviceResult.AllStatus = Success Then

                ' Whether this branch runs depends on serviceResult.AllStatus, and by now
                ' serviceResult carries only the children appended by failing steps.
                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Service (Identity: {0}, Name: {1}).", ServiceRef.ServiceId, ServiceRef.Name))

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")

            Else

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Service {0}.", [FriendlyName]))

                serviceResult.SetResponse(Fail, Invalid, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")

            End If

        Catch ex As Exception

            ' Any exception, including one thrown inside the engines called above, is logged by
            ' its message and turned into an Unexpected failure.
            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a Service.", ex.Message))

            serviceResult.SetResponse(Fail, Unexpected, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The stack trace goes to AdvancedErrors so the caller can report it, while the log
            ' holds only the message.
            serviceResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Service: {0}.", ex.StackTrace)

        End Try

        ' ServiceRef may hold the new Service even when this result reports failure, so callers
        ' should check the status before using it.
        Return serviceResult

    End Function

    ''' <summary>
    ''' Returns the domains attached to a Service. It loads all the Service's online services and
    ''' keeps those whose type code is DOMAIN, converting each into a Domain object that is added to
    ''' DomainsRef. DomainsRef must already exist, because entries are appended, not assigned. The
    ''' Result returned is the one from GetOnlineServices, so its status and errors pass straight
    ''' through.
    ''' </summary>
    Friend Shared Function GetDomains(ByVal ServiceId As Integer, ByVal IsExtension As Boolean, ByRef DomainsRef As DomainCollection) As Result

        Dim serviceResult As Result = Nothing
        ' A local list is used so that online services of other types never reach the caller.
        Dim onlineServicesRef As New HelmObjectList(Of OnlineService)

        serviceResult = GetOnlineServices(ServiceId, IsExtension, onlineServicesRef)
        ' On failure nothing is added to DomainsRef; any rows read before a SQL error stay in the
        ' local list and go no further.
        If serviceResult.Status = ResponseStatus.Success Then
            For Each onlineServiceItem As OnlineService In onlineServicesRef
                If onlineServiceItem.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN Then

                    ' Copies the identity, type code, name, account, package and plan template ids
                    ' and both UTC dates one to one.
                    DomainsRef.Add(New Domain(onlineServiceItem.OnlineServiceId, onlineServiceItem.OnlineServiceType.Code, onlineServiceItem.Name, onlineServiceItem.AccountId, onlineServiceItem.PackageId, onlineServiceItem.PlanTemplateId, _
                                              onlineServiceItem.CreationDateUTC, onlineServiceItem.LastModifiedDateUTC))

                End If
            Next onlineServiceItem
        End If

        Return serviceResult

    End Function

    ''' <summary>
    ''' Appends one OnlineService per row returned by OnlineServicesGetByServiceId for the given
    ''' Service to the caller's list, without clearing the list first. IsExtension is passed to the
    ''' procedure unchanged. The response is set to Success only when the procedure returns zero; a
    ''' non-zero return leaves serviceResult with no response set, and a SqlException sets
    ''' ConnectionError.
    ''' </summary>
    Friend Shared Function GetOnlineServices(ByVal ServiceId As Integer, ByVal IsExtension As Boolean, ByRef OnlineServicesRef As HelmObjectList(Of OnlineService)) As Result

        ' Created before the Try so the SqlException handler can fill it in and it can be returned
        ' on every normal exit.
        Dim serviceResult As New Result
        Dim onlineServicesConn As New SqlConnection
        ' Starts as Nothing so the Finally block can tell whether the procedure produced a reader.
        Dim onlineServicesDR As IDataReader = Nothing
        Dim retVal As Integer
        Dim onlineServiceRef As OnlineService = Nothing

        Dim onlineServiceId As Integer
        Dim onlineTypeCode As Integer
        Dim name As String
        Dim accountId As Integer
        Dim packageId As Integer
        Dim planTemplateId As Integer
        Dim creationDate As Date
        Dim lastModifiedDate As Date

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", "Attempting to retrieve the Online Services from the database.")

        ' The connection string is assigned outside the Try, so an exception raised while it is
        ' fetched reaches the caller directly.
        onlineServicesConn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            onlineServicesConn.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", String.Format("Executing stored procedure OnlineServicesGetByServiceId with parameters (@ServiceId: {0}, @IsExtension: {1}).", ServiceId, IsExtension))

            ' The reader comes back through the ByRef argument; retVal is the procedure's return
            ' code, and only zero counts as success.
            retVal = Helm4DB.OnlineServicesGetByServiceId(onlineServicesConn, ServiceId, IsExtension, onlineServicesDR)
            If retVal = 0 Then
                Do While onlineServicesDR.Read()

                    ' Each column is converted with CInt, CStr or CLng. Only SqlException is
                    ' caught below, so a NULL or wrongly typed column raises an exception that
                    ' leaves this method once the Finally block has run.
                    onlineServiceId = CInt(onlineServicesDR.Item("OnlineServiceId"))
                    onlineTypeCode = CInt(onlineServicesDR.Item("OnlineServiceTypeCode"))
                    name = CStr(onlineServicesDR.Item("Name"))
                    accountId = CInt(onlineServicesDR.Item("AccountId"))
                    packageId = CInt(onlineServicesDR.Item("PackageId"))
                    planTemplateId = CInt(onlineServicesDR.Item("PlanTemplateId"))
                    ' Dates are stored as tick counts and rebuilt as UTC values; a stored value of
                    ' 864000000000, for instance, becomes one day after Date.MinValue, marked as
                    ' UTC.
                    creationDate = (New Date(CLng(onlineServicesDR.Item("CreationDate")), DateTimeKind.Utc))
                    lastModifiedDate = (New Date(CLng(onlineServicesDR.Item("LastModifiedDate")), DateTimeKind.Utc))

                    onlineServiceRef = New OnlineService(onlineServiceId, onlineTypeCode, name, accountId, packageId, planTemplateId, creationDate, lastModifiedDate)
                    ' Appended to the caller's list, so calling twice with the same list
                    ' duplicates every entry.
                    OnlineServicesRef.Add(onlineServiceRef)

                Loop

                ' Closed before the Success response is set; the Finally block still disposes the
                ' reader on every path where one was produced.
                onlineServicesDR.Close()

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", "The stored procedure OnlineServicesGetByServiceId executed successfully.")

                ' The extra argument names the stored procedure in the same key=value form used by
                ' every database method here.
                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServicesGetByServiceId")

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", "The stored procedure OnlineServicesGetByServiceId failed with the following exceptions...")

            ' ConnectionError is used for every SqlException, whatever its cause, and the
            ' procedure name is attached as in the success case.
            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServicesGetByServiceId")
            ' Each SqlError carried by the exception is logged separately with its procedure,
            ' number and message, because one exception can hold several.
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Online Services created with Service (Service Id: {0}): {1}", ServiceId, sqlEx.StackTrace)

        Finally

            ' Runs on every path, including after an uncaught conversion exception, so the reader
            ' and connection are released before control leaves.
            If onlineServicesDR IsNot Nothing Then

                onlineServicesDR.Dispose()

            End If

            ' The connection is closed and disposed only while it is still open; a connection that
            ' never opened is left as it is.
            If onlineServicesConn.State = ConnectionState.Open Then

                onlineServicesConn.Close()
                onlineServicesConn.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Loads the Service chosen by LatestServiceGet for the given Provider Guid and method name and
    ''' hands it back through ServiceRef. Only the first row is read. If the procedure returns zero
    ''' but no row, ServiceRef keeps whatever it held on entry and the result still reports Success,
    ''' so callers must check ServiceRef as well as the status.
    ''' </summary>
    Friend Shared Function GetLatestServiceUsingMethod(ByVal ProviderGuid As Guid, ByVal Name As String, ByRef ServiceRef As Service) As Result

        Dim serviceResult As New Result
        Dim serviceConnection As New SqlConnection
        Dim serviceDR As IDataReader = Nothing
        Dim retVal As Integer

        Dim serviceId As Integer
        Dim serverId As Integer
        Dim serviceName As String
        Dim serviceFriendlyName As String
        Dim serviceProviderGuid As Guid
        Dim serviceProviderTypeCode As Integer
        Dim serviceOnlineServiceTypeCode As Integer
        Dim serviceVersion As String
        Dim serviceIsInstalled As Boolean
        Dim serviceProviderFriendlyName As String
        Dim serviceIsIpRequired As Boolean
        Dim serviceCreationDate As Date
        Dim serviceLastModifiedDate As Date

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", String.Format("Attempting to retrieve the latest Service containing the method {0}.", Name))

        serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            serviceConnection.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", String.Format("Executing stored procedure LatestServiceGet with parameters (@ProviderGuid: {0}, @METHOD_NAME: {1}).", ProviderGuid.ToString(), Name))

            retVal = Helm4DB.LatestServiceGet(serviceConnection, ProviderGuid, Name, serviceDR)
            If retVal = 0 Then
                ' A single row is expected, so If is used instead of a loop; any further rows are
                ' ignored.
                If serviceDR.Read() Then

                    serviceId = CInt(serviceDR.Item("ServiceId"))
                    serverId = CInt(serviceDR.Item("ServerId"))
                    serviceName = CStr(serviceDR.Item("Name"))
                    serviceFriendlyName = CStr(serviceDR.Item("FriendlyName"))
                    ' CType converts the column object straight to Guid, so the column must hold a
                    ' Guid value rather than text.
                    serviceProviderGuid = CType(serviceDR.Item("ProviderGuid"), Guid)
                    serviceProviderTypeCode = CInt(serviceDR.Item("ProviderTypeCode"))
                    serviceOnlineServiceTypeCode = CInt(serviceDR.Item("OnlineServiceTypeCode"))
                    serviceVersion = CStr(serviceDR.Item("ProviderVersion"))
                    ' CBool takes the bit column as a Boolean; IsIpRequired is converted the same
                    ' way below.
                    serviceIsInstalled = CBool(serviceDR.Item("IsInstalled"))
                    serviceProviderFriendlyName = CStr(serviceDR.Item("ProviderFriendlyName"))
                    serviceIsIpRequired = CBool(serviceDR.Item("IsIpRequired"))
                    serviceCreationDate = (New Date(CLng(serviceDR.Item("CreationDate")), DateTimeKind.Utc))
                    serviceLastModifiedDate = (New Date(CLng(serviceDR.Item("LastModifiedDate")), DateTimeKind.Utc))

                    ' The argument order matches Create and every other loader here, so a change
                    ' to the Service constructor has to be repeated in all of them.
                    ServiceRef = New Service(serviceId, serverId, serviceName, serviceFriendlyName, serviceProviderGuid, serviceProviderTypeCode, _
                                             serviceOnlineServiceTypeCode, serviceVersion, serviceIsInstalled, serviceProviderFriendlyName, serviceIsIpRequired, _
                                             serviceCreationDate, serviceLastModifiedDate)

                    ' Closed only when a row was read; when no row came back, the reader is still
                    ' released by Dispose in the Finally block.
                    serviceDR.Close()

                End If

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", "The stored procedure LatestServiceGet executed successfully.")

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestServiceGet")

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", "The stored procedure LatestServiceGet failed with the following exceptions...")

            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestServiceGet")
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestServiceUsingMethod", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a the latest Service using method (Name: {0}): {1}", [Name], sqlEx.StackTrace)

        Finally

            If serviceDR IsNot Nothing Then

                serviceDR.Dispose()

            End If

            If serviceConnection.State = ConnectionState.Open Then

                serviceConnection.Close()
                serviceConnection.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Loads one Service by identity through ServiceGet, passing IncludeExtensions to the procedure
    ''' unchanged. It reads the same columns as GetLatestServiceUsingMethod and has the same edge
    ''' case: an unknown ServiceId with a zero return code gives Success and leaves ServiceRef
    ''' untouched.
    ''' </summary>
    Friend Shared Function GetService(ByVal ServiceId As Integer, ByVal IncludeExtensions As Boolean, ByRef ServiceRef As Service) As Result

        Dim serviceResult As New Result
        Dim serviceConnection As New SqlConnection
        Dim serviceDR As IDataReader = Nothing
        Dim retVal As Integer

        Dim serviceServiceId As Integer
        Dim serviceServerId As Integer
        Dim serviceName As String
        Dim serviceFriendlyName As String
        Dim serviceProviderGuid As Guid
        Dim serviceProviderTypeCode As Integer
        Dim serviceOnlineServiceTypeCode As Integer
        Dim serviceVersion As String
        Dim serviceIsInstalled As Boolean
        Dim serviceProviderFriendlyName As String
        Dim serviceIsIpRequired As Boolean
        Dim serviceCreationDate As Date
        Dim serviceLastModifiedDate As Date

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", "Attempting to retrieve a Service from the database.")

        serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            serviceConnection.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", String.Format("Executing stored procedure ServiceGet with parameters (@ServiceId: {0}, @IncludeExtensions: {1}).", ServiceId, IncludeExtensions))

            retVal = Helm4DB.ServiceGet(serviceConnection, ServiceId, IncludeExtensions, serviceDR)
            If retVal = 0 Then
                ' Only the first row is mapped; the reader is closed inside this branch and
                ' disposed in Finally either way.
                If serviceDR.Read() Then

                    serviceServiceId = CInt(serviceDR.Item("ServiceId"))
                    serviceServerId = CInt(serviceDR.Item("ServerId"))
                    serviceName = CStr(serviceDR.Item("Name"))
                    serviceFriendlyName = CStr(serviceDR.Item("FriendlyName"))
                    serviceProviderGuid = CType(serviceDR.Item("ProviderGuid"), Guid)
                    serviceProviderTypeCode = CInt(serviceDR.Item("ProviderTypeCode"))
                    serviceOnlineServiceTypeCode = CInt(serviceDR.Item("OnlineServiceTypeCode"))
                    serviceVersion = CStr(serviceDR.Item("ProviderVersion"))
                    serviceIsInstalled = CBool(serviceDR.Item("IsInstalled"))
                    serviceProviderFriendlyName = CStr(serviceDR.Item("ProviderFriendlyName"))
                    serviceIsIpRequired = CBool(serviceDR.Item("IsIpRequired"))
                    serviceCreationDate = (New Date(CLng(serviceDR.Item("CreationDate")), DateTimeKind.Utc))
                    serviceLastModifiedDate = (New Date(CLng(serviceDR.Item("LastModifiedDate")), DateTimeKind.Utc))

                    ServiceRef = New Service(serviceServiceId, serviceServerId, serviceName, serviceFriendlyName, serviceProviderGuid, serviceProviderTypeCode, _
                                             serviceOnlineServiceTypeCode, serviceVersion, serviceIsInstalled, serviceProviderFriendlyName, serviceIsIpRequired, _
                                             serviceCreationDate, serviceLastModifiedDate)

                    serviceDR.Close()

                End If

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", "The stored procedure ServiceGet executed successfully.")

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceGet")

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", "The stored procedure ServiceGet failed with the following exceptions...")

            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceGet")
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Service: {0}", sqlEx.StackTrace)

        Finally

            If serviceDR IsNot Nothing Then

                serviceDR.Dispose()

            End If

            If serviceConnection.State = ConnectionState.Open Then

                serviceConnection.Close()
                serviceConnection.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Appends to ServicesRef every Service that ServicesGetByIpAddress returns for the given IP
    ''' address string, which is passed as it is with no parsing or validation. The collection is
    ''' not cleared first. The per-row mapping matches the single-Service loaders, so all Service
    ''' readers here depend on the same column names.
    ''' </summary>
    Friend Shared Function GetServices(ByVal IpAddress As String, ByRef ServicesRef As ServiceCollection) As Result

        Dim serviceResult As New Result
        Dim serviceConnection As New SqlConnection
        Dim serviceDR As IDataReader = Nothing
        Dim retVal As Integer
        Dim serviceRef As Service = Nothing

        'Declare the Service Properties.
        Dim serviceServiceId As Integer
        Dim serviceServerId As Integer
        Dim serviceName As String
        Dim serviceFriendlyName As String
        Dim serviceProviderGuid As Guid
        Dim serviceProviderTypeCode As Integer
        Dim serviceOnlineServiceTypeCode As Integer
        Dim serviceVersion As String
        Dim serviceIsInstalled As Boolean
        Dim serviceProviderFriendlyName As String
        Dim serviceIsIpRequired As Boolean
        Dim serviceCreationDate As Date
        Dim serviceLastModifiedDate As Date

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "Attempting to retrieve Services from the database.")

        serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            serviceConnection.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", String.Format("Executing stored procedure ServicesGetByIpAddress with parameters (@IpAddress: {0}).", IpAddress))

            retVal = Helm4DB.ServicesGetByIpAddress(serviceConnection, IpAddress, serviceDR)
            If retVal = 0 Then
                ' An empty result set leaves ServicesRef as it was and still reports Success.
                Do While serviceDR.Read()

                    'Retrieve the Service Properties from the Reader.
                    serviceServiceId = CInt(serviceDR.Item("ServiceId"))
                    serviceServerId = CInt(serviceDR.Item("ServerId"))
                    serviceName = CStr(serviceDR.Item("Name"))
                    serviceFriendlyName = CStr(serviceDR.Item("FriendlyName"))
                    serviceProviderGuid = CType(serviceDR.Item("ProviderGuid"), Guid)
                    serviceProviderTypeCode = CInt(serviceDR.Item("ProviderTypeCode"))
                    serviceOnlineServiceTypeCode = CInt(serviceDR.Item("OnlineServiceTypeCode"))
                    serviceVersion = CStr(serviceDR.Item("ProviderVersion"))
                    serviceIsInstalled = CBool(serviceDR.Item("IsInstalled"))
                    serviceProviderFriendlyName = CStr(serviceDR.Item("ProviderFriendlyName"))
                    serviceIsIpRequired = CBool(serviceDR.Item("IsIpRequired"))
                    serviceCreationDate = (New Date(CLng(serviceDR.Item("CreationDate")), DateTimeKind.Utc))
                    serviceLastModifiedDate = (New Date(CLng(serviceDR.Item("LastModifiedDate")), DateTimeKind.Utc))

                    'Create a new service object and append it to the collection.
                    serviceRef = New Service(serviceServiceId, serviceServerId, serviceName, serviceFriendlyName, serviceProviderGuid, serviceProviderTypeCode, _
                                             serviceOnlineServiceTypeCode, serviceVersion, serviceIsInstalled, serviceProviderFriendlyName, serviceIsIpRequired, _
                                             serviceCreationDate, serviceLastModifiedDate)

                    ' serviceRef is reassigned for each row, so each entry added to the collection
                    ' is a separate Service object.
                    ServicesRef.Add(serviceRef)

                Loop

                serviceDR.Close()

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "The stored procedure ServicesGetByIpAddress executed successfully.")

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicesGetByIpAddress")

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "The stored procedure ServicesGetByIpAddress failed with the following exceptions...")

            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicesGetByIpAddress")
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Services: {0}", sqlEx.StackTrace)

        Finally

            If serviceDR IsNot Nothing Then

                serviceDR.Dispose()

            End If

            If serviceConnection.State = ConnectionState.Open Then

                serviceConnection.Close()
                serviceConnection.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Overload of GetServices that selects by server identity through ServicesGet instead of by IP
    ''' address. IncludeExtensions goes to the procedure unchanged. Rows are mapped and appended
    ''' exactly as in the IP overload, with the same Success, ConnectionError and no-response
    ''' outcomes.
    ''' </summary>
    Friend Shared Function GetServices(ByVal ServerId As Integer, ByVal IncludeExtensions As Boolean, ByRef ServicesRef As ServiceCollection) As Result

        Dim serviceResult As New Result
        Dim serviceConnection As New SqlConnection
        Dim serviceDR As IDataReader = Nothing
        Dim retVal As Integer
        Dim serviceRef As Service = Nothing

        'Declare the Service Properties.
        Dim serviceServiceId As Integer
        Dim serviceServerId As Integer
        Dim serviceName As String
        Dim serviceFriendlyName As String
        Dim serviceProviderGuid As Guid
        Dim serviceProviderTypeCode As Integer
        Dim serviceOnlineServiceTypeCode As Integer
        Dim serviceVersion As String
        Dim serviceIsInstalled As Boolean
        Dim serviceProviderFriendlyName As String
        Dim serviceIsIpRequired As Boolean
        Dim serviceCreationDate As Date
        Dim serviceLastModifiedDate As Date

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "Attempting to retrieve Services from the database.")

        serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            serviceConnection.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", String.Format("Executing stored procedure ServicesGet with parameters (@ServerId: {0}, @IncludeExtensions: {1}).", ServerId, IncludeExtensions))

            retVal = Helm4DB.ServicesGet(serviceConnection, ServerId, IncludeExtensions, serviceDR)
            If retVal = 0 Then
                ' Like the IP overload, this appends to whatever ServicesRef already holds, so an
                ' empty server leaves it unchanged and still reports Success.
                Do While serviceDR.Read()

                    'Retrieve the Service Properties from the Reader.
                    serviceServiceId = CInt(serviceDR.Item("ServiceId"))
                    serviceServerId = CInt(serviceDR.Item("ServerId"))
                    serviceName = CStr(serviceDR.Item("Name"))
                    serviceFriendlyName = CStr(serviceDR.Item("FriendlyName"))
                    serviceProviderGuid = CType(serviceDR.Item("ProviderGuid"), Guid)
                    serviceProviderTypeCode = CInt(serviceDR.Item("ProviderTypeCode"))
                    serviceOnlineServiceTypeCode = CInt(serviceDR.Item("OnlineServiceTypeCode"))
                    serviceVersion = CStr(serviceDR.Item("ProviderVersion"))
                    serviceIsInstalled = CBool(serviceDR.Item("IsInstalled"))
                    serviceProviderFriendlyName = CStr(serviceDR.Item("ProviderFriendlyName"))
                    serviceIsIpRequired = CBool(serviceDR.Item("IsIpRequired"))
                    serviceCreationDate = (New Date(CLng(serviceDR.Item("CreationDate")), DateTimeKind.Utc))
                    serviceLastModifiedDate = (New Date(CLng(serviceDR.Item("LastModifiedDate")), DateTimeKind.Utc))

                    'Create a new service object and append it to the collection.
                    serviceRef = New Service(serviceServiceId, serviceServerId, serviceName, serviceFriendlyName, serviceProviderGuid, serviceProviderTypeCode, _
                                             serviceOnlineServiceTypeCode, serviceVersion, serviceIsInstalled, serviceProviderFriendlyName, serviceIsIpRequired, _
                                             serviceCreationDate, serviceLastModifiedDate)

                    ServicesRef.Add(serviceRef)

                Loop

                serviceDR.Close()

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "The stored procedure ServicesGet executed successfully.")

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicesGet")

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "The stored procedure ServicesGet failed with the following exceptions...")

            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicesGet")
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Services: {0}", sqlEx.StackTrace)

        Finally

            If serviceDR IsNot Nothing Then

                serviceDR.Dispose()

            End If

            If serviceConnection.State = ConnectionState.Open Then

                serviceConnection.Close()
                serviceConnection.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Fetches a Service's extension configuration from its parent server in real time, not from
    ''' the database. A GetProviderExtensions broker task carries the upper-cased Provider Guid and
    ''' the Service version, and the XML reply is parsed into ServiceExtension objects with their
    ''' limits, which are appended to ServiceExtensionsRef. IsSynchronising is passed to the task
    ''' collection unchanged. If the broker task fails, its Result is returned as it is; a parse
    ''' failure returns a new Unexpected failure, while extensions added before the failure stay in
    ''' the collection.
    ''' </summary>
    Friend Shared Function GetExtensions(ByRef ServiceRef As Service, ByRef ServiceExtensionsRef As ServiceExtensionCollection, ByVal IsSynchronising As Boolean) As Result

        ' One timestamp is shared by all limits built in this call, so they carry identical
        ' creation and modification times.
        Dim dtTimestamp As Date = Date.UtcNow
        Dim xmlConfigurationNode As Xml.XmlNode

        'Configuration Document Properties.
        Dim configCreationDate As Date
        Dim configName As String
        Dim configFullyQualifiedName As String
        Dim configGuid As Guid
        Dim configTypeCode As Integer
        Dim configOnlineServiceTypeCode As Integer
        Dim configVersion As String
        Dim configFriendlyName As String
        Dim configCulture As String
        Dim configPublicKeyToken As String
        Dim configEntryPoint As String
        Dim configLastModifiedDate As Date

        Dim serviceResult As Result = Nothing
        Dim parameters As New ParameterPropertyCollection
        Dim brokerTasks As New TaskCollection
        Dim xmlDocumentNode As Xml.XmlNode
        Dim xmlDocumentRef As Xml.XmlDocument = Nothing
        Dim parentNodes As Xml.XmlNodeList = Nothing
        Dim dataNodes As Xml.XmlNodeList
        Dim serviceExtensionRef As ServiceExtension = Nothing
        Dim serviceLimitRef As ServiceLimit = Nothing

        'Limit Properties.
        Dim configLimitName As String
        Dim configLimitFriendlyName As String
        Dim configLimitType As String
        Dim providerLimitPassThrough As Boolean

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", String.Format("Attempting to retrieve Extensions in real-time for Service Id {0}.", ServiceRef.ServiceId))

        'Add the required parameters.
        parameters.Add("ProviderGuid", ServiceRef.ProviderGuid.ToString.ToUpper)
        ' Both values travel as strings in the task parameters, with the Guid upper-cased just
        ' above.
        parameters.Add("Version", ServiceRef.Version)

        'Create a broker task to retrieve the Provider configuration.
        brokerTasks.Add("GetProviderExtensions", ServiceRef.ParentServer, parameters, IsSynchronising)

        'Run the broker task and if the result is successful, 
        'convert the payload to an XML Document otherwise return 
        'the result so that the calling method can report the error.
        serviceResult = CoreEngine.GetInstance.ExecuteBrokerTasks(brokerTasks)
        ' Only a successful broker run is parsed; on any other status serviceResult, still the
        ' broker's own Result, is returned unchanged.
        If serviceResult.Status = ResponseStatus.Success Then

            'Convert the byte array returned by the broker task 
            'into an XML Document.
            xmlDocumentRef = Response.Result.ConvertByteArrayToXml(serviceResult.GetBytes)

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", String.Format("Attempting to Process the Provider Extensions configuration document for Service Id {0}.", ServiceRef.ServiceId))

            ' Each provider_extension element under provider_extensions, at any depth in the
            ' document, becomes one ServiceExtension; an empty node list leaves the collection
            ' unchanged and the broker's Success is returned.
            parentNodes = xmlDocumentRef.SelectNodes("//provider_extensions/provider_extension")
            ' The Try covers only the parsing. A missing attribute or node makes a member access
            ' on Nothing throw, and the handler turns that into an Unexpected failure.
            Try

                'Loop through each XML Node and retrieve the Module Extension information.
                For Each parentNode As Xml.XmlNode In parentNodes

                    'Load Data Nodes.
                    xmlConfigurationNode = parentNode.SelectSingleNode("./configuration/assembly")

                    'Load Configuration Document Properties.
                    configName = xmlConfigurationNode.Attributes("Name").Value
                    configFullyQualifiedName = xmlConfigurationNode.Attributes("FullyQualifiedName").Value
                    ' The Guid attribute must be in a format that Guid's string constructor
                    ' accepts, or a FormatException stops the parse.
                    configGuid = New Guid(xmlConfigurationNode.Attributes("Guid").Value)
                    ' Each setting is read from a property element whose Name attribute matches
                    ' and whose Value attribute holds the data; Type must parse as an integer.
                    configTypeCode = Integer.Parse(xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='Type']").Attributes("Value").Value)
                    configVersion = xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='Version']").Attributes("Value").Value
                    configFriendlyName = xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='FriendlyName']").Attributes("Value").Value
                    configCulture = xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='Culture']").Attributes("Value").Value
                    configPublicKeyToken = xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='PublicKeyToken']").Attributes("Value").Value
                    configEntryPoint = xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='EntryPoint']").Attributes("Value").Value
                    ' These dates are tick counts, but unlike the database loaders they are built
                    ' without DateTimeKind.Utc, so their Kind is Unspecified.
                    configCreationDate = New Date(Long.Parse(xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='CreationDate']").Attributes("Value").Value))
                    configLastModifiedDate = New Date(Long.Parse(xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='LastModifiedDate']").Attributes("Value").Value))

                    ' OnlineServiceTypeCode is the only optional property: when its element is
                    ' absent, the extension gets the DOMAIN type.
                    If xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='OnlineServiceTypeCode']") IsNot Nothing Then
                        configOnlineServiceTypeCode = Integer.Parse(xmlConfigurationNode.SelectSingleNode("./properties/property[@Name='OnlineServiceTypeCode']").Attributes("Value").Value)
                    Else
                        configOnlineServiceTypeCode = OnlineServiceType.Types.DOMAIN
                    End If

                    'Create a Service Extension object and set the relevant property values.
                    serviceExtensionRef = New ServiceExtension(-1, ServiceRef.ServiceId, ServiceRef.ServerId, configName, configFriendlyName, configGuid, configTypeCode, configOnlineServiceTypeCode, configVersion, True, configFriendlyName, False, _
                                                               configCreationDate, configLastModifiedDate)

                    'Locate the service default limits.
                    dataNodes = parentNode.SelectNodes("./configuration/settings/limits/limit")
                    ' Count is converted to Boolean, so any non-zero number of limit elements
                    ' enters the block and zero skips it.
                    If dataNodes.Count Then

                        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", "Processing Provider Extension Limits.")

                        'Loop through each XML Node and retrieve the Module Extension Limit information.
                        For Each limitNode As Xml.XmlNode In dataNodes

                            'Retrieve data XML Node.
                            configLimitName = limitNode.Attributes("Name").Value
                            configLimitFriendlyName = limitNode.Attributes("FriendlyName").Value
                            configLimitType = limitNode.Attributes("Type").Value
                            ' IsPassThrough must read true or false, in any letter case, as
                            ' Boolean.Parse requires; any other text stops parsing for all
                            ' remaining extensions.
                            providerLimitPassThrough = Boolean.Parse(limitNode.Attributes("IsPassThrough").Value)

                            ' A pass-through limit yields exactly one ServiceLimit with an empty
                            ' method name; any other limit yields one ServiceLimit per child of
                            ' its methods element. For example, a limit with three method children
                            ' adds three entries that share a name but differ in method and
                            ' action.
                            If providerLimitPassThrough Then

                                ' The type text is mapped through DataType.ConvertToDataType, and
                                ' the Provider Guid and type codes are taken from the extension
                                ' just built.
                                serviceLimitRef = New ServiceLimit(configLimitName, configLimitFriendlyName, DataType.ConvertToDataType(configLimitType), serviceExtensionRef.ProviderGuid, serviceExtensionRef.Type.Code, serviceExtensionRef.OnlineServiceType.Code, String.Empty, LimitActionType.PassThrough, dtTimestamp, dtTimestamp)
                                ' Parent links the limit back to its extension before it is added
                                ' to that extension's Limits.
                                serviceLimitRef.Parent = serviceExtensionRef
                                serviceExtensionRef.Limits.Add(serviceLimitRef)

                            Else

                                'Retrieve the appropriate methods nodes.
                                xmlDocumentNode = limitNode.SelectSingleNode("./methods")
                                ' A limit that is not pass-through must have a methods element;
                                ' without one, ChildNodes is read on Nothing and the parse fails.
                                ' Every child node is treated as a method, so each one needs Name
                                ' and Action attributes.
                                For Each methodNode As Xml.XmlNode In xmlDocumentNode.ChildNodes

                                    ' The Action text is parsed by name into LimitActionType with
                                    ' case-sensitive matching; an unknown name throws and ends the
                                    ' parse.
                                    serviceLimitRef = New ServiceLimit(configLimitName, configLimitFriendlyName, DataType.ConvertToDataType(configLimitType), serviceExtensionRef.ProviderGuid, serviceExtensionRef.Type.Code, serviceExtensionRef.OnlineServiceType.Code, methodNode.Attributes("Name").Value, _
                                                                       CType([Enum].Parse(GetType(LimitActionType), methodNode.Attributes("Action").Value), LimitActionType), dtTimestamp, dtTimestamp)
                                    serviceLimitRef.Parent = serviceExtensionRef
                                    serviceExtensionRef.Limits.Add(serviceLimitRef)

                                Next methodNode

                            End If

                        Next limitNode

                        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", "Completed Processing Provider Extension Limits.")

                    End If

                    'Finally append the service extension to the service extension collection.
                    ServiceExtensionsRef.Add(serviceExtensionRef)

                Next parentNode

            Catch ex As Exception

                ' ex.Message is logged, while the stack trace is handed back in AdvancedErrors.
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", String.Format("The exception {0} occurred while attempting to retrieve the Extensions in real-time for Service Id {1}.", ex.Message, ServiceRef.ServiceId))

                ' A fresh Result replaces the broker's successful one, so the caller sees the
                ' failure instead of the earlier Success.
                serviceResult = New Result
                serviceResult.SetResponse(Fail, Unexpected, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                serviceResult.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve Service Extensions in real-time: {0}.", ex.StackTrace)

            End Try

        End If

        Return serviceResult

    End Function

    ''' <summary>
    ''' Brings the stored limits of a Service or extension into line with a Provider's limit list.
    ''' Each Provider limit, matched by name and method, is either created as a new saved
    ''' ServiceLimit or, when the Provider version is at least the Service version, updated in place
    ''' with the Provider's action and friendly name. Every matched or created key is remembered. If
    ''' every save succeeded and the version check holds, stored limits whose keys were not kept are
    ''' deleted.
    ''' </summary>
    Friend Shared Function UpdateServiceLimits(ByRef ProviderRef As Provider, ByRef ServiceBaseRef As ServiceBase) As Result

        Dim serviceResult As New Result
        ' Holds the outcome of the most recent limit save or delete; this is the Result attached
        ' as a child when ok ends up False.
        Dim limitResult As Result = Nothing
        Dim serviceLimitRef As ServiceLimit = Nothing
        Dim dtTimestamp As Date = Date.UtcNow
        ' Starts True and is only ever set to False, so one failed save or delete fails the whole
        ' update while the remaining Provider limits are still processed.
        Dim ok As Boolean = True
        ' Keys of limits matched or created in this run; any limit in ServiceBaseRef.Limits
        ' outside this list is a candidate for deletion.
        Dim keptLimitKeys As New List(Of String)

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("Starting update of Service Limits for Service (Service Id: {0}) based upon remote Provider {1}.", _
                                                                             ServiceBaseRef.ServiceId, ProviderRef.ProviderGuid.ToString))

        Try

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("Retrieved {0} Limits from remote Provider.", ProviderRef.Limits.Count))

            ' Provider type codes of 999 or below also take the template limits stored for the
            ' Service's online service type, appended to the Provider's own list before matching.
            If ProviderRef.Type.Code <= 999 Then

                ' AddRange changes the caller's Provider object, so a second call with the same
                ' Provider appends the template limits again.
                ProviderRef.Limits.AddRange(GetTemplateLimits(ServiceBaseRef))

            End If

            ' Count is used as a Boolean, so an empty limit list skips straight to the removal
            ' step, where every stored limit then counts as no longer applying.
            If ProviderRef.Limits.Count Then

                For Each providerLimit As ProviderLimit In ProviderRef.Limits

                    'Check to see if the provider limit exists.
                    serviceLimitRef = ServiceBaseRef.GetLimit(providerLimit.Name, providerLimit.Method)
                    ' Nothing means the Service has no limit with this name and method, so a new
                    ' one is built and saved.
                    If serviceLimitRef Is Nothing Then

                        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("The Provider Limit {0} does not exist as a Service Limit. A new Service Limit will be created.", providerLimit.Name))

                        'Create a new service limit to represent the new limit.
                        serviceLimitRef = New ServiceLimit(providerLimit.Name, providerLimit.GetFriendlyName(False), providerLimit.Type, ServiceBaseRef.ProviderGuid, ServiceBaseRef.Type.Code, ServiceBaseRef.OnlineServiceType.Code, providerLimit.Method, providerLimit.Action, dtTimestamp, dtTimestamp)
                        serviceLimitRef.Parent = ServiceBaseRef
                        serviceLimitRef.IsNew = True
                        ' The new limit joins ServiceBaseRef.Limits and the kept keys only after
                        ' its save succeeds; a failed save leaves it out of both and clears ok.
                        limitResult = serviceLimitRef.Save
                        If limitResult.Status = ResponseStatus.Success Then

                            'Append the Service Limit to the Limit Collection
                            'and append the key to the internal list.
                            ServiceBaseRef.Limits.Add(serviceLimitRef)
                            ' Recording the key keeps the new limit out of the removal pass below.
                            keptLimitKeys.Add(serviceLimitRef.Key)

                        Else

                            ok = False

                        End If

                    Else

                        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("The Provider Limit {0} exists as a Service Limit.", providerLimit.Name))

                        'Append the key to the internal list.
                        keptLimitKeys.Add(serviceLimitRef.Key)

                        'Check whether the Provider version is at least the Service version.
                        If CompareDottedNumber(ProviderRef.Version, ServiceBaseRef.Version) >= 0 Then

                            'Update the Service Limit.
                            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("The Limit {0} for Service (Service Id: {1}, Version: {2}) requires an update based upon remote Provider (Guid: {3}, Version: {4}.", providerLimit.Name, _
                                                                                                 ServiceBaseRef.ServiceId, ServiceBaseRef.Version, ProviderRef.ProviderGuid.ToString, ProviderRef.Version))

                            ' Only the action and friendly name are refreshed from the Provider;
                            ' the name, method and data type stay as stored. This branch runs only
                            ' when CompareDottedNumber reports the Provider version equal to or
                            ' above the Service version, so an older Provider leaves existing
                            ' limits unchanged.
                            serviceLimitRef.SetAction(providerLimit.Action)
                            serviceLimitRef.SetFriendlyName(providerLimit.GetFriendlyName(False))
                            limitResult = serviceLimitRef.Save
                            ' Only an explicit Fail clears ok.
                            If limitResult.Status = ResponseStatus.Fail Then

                                ok = False

                            End If

                        End If

                    End If

                Next providerLimit

            End If

            ' Removal needs both a run with no failures and the same version check as updates, so
            ' a Provider older than the Service never deletes stored limits.
            If ok AndAlso CompareDottedNumber(ProviderRef.Version, ServiceBaseRef.Version) >= 0 Then

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("Attempting to remove Service Limits that no longer apply for for Service (Service Id: {0}).", ServiceBaseRef.ServiceId))

                Dim resultOk As Boolean = True
                ' The count is held in a variable because it is lowered by hand after each delete.
                Dim serviceLimitCount As Integer = ServiceBaseRef.Limits.Count
                Dim i As Integer = 0

                ' Walks the limits by index instead of For Each, so deletions can happen during
                ' the walk.
                Do While i < serviceLimitCount

                    'Retrieve the service limit.
                    serviceLimitRef = ServiceBaseRef.Limits(i)
                    ' With stored limits A, B and C and kept keys A and C, A and C are passed over
                    ' and only B is deleted.
                    If Not keptLimitKeys.Contains(serviceLimitRef.Key) Then

                        limitResult = serviceLimitRef.Delete
                        If limitResult.Status = ResponseStatus.Success Then

                            ' Stepping i back here and forward below leaves it on the same
                            ' position for the next pass, and the lowered count ends the loop one
                            ' item earlier. This fits a collection that shrinks when a limit is
                            ' deleted: with A, B and C and B deleted at position 1, the next pass
                            ' checks position 1 again with a count of 2.
                            i -= 1
                            serviceLimitCount -= 1

                        Else

                            ok = False
                            ' The first failed delete stops the removal pass, and limits after it
                            ' stay in place.
                            Exit Do

                        End If

                    End If

                    i += 1

                Loop

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", "Completed removal of Service Limits that no longer apply.")

            End If

            'Check the status of the OK flag and trhen set the 
            'appropriate result code.
            If ok Then

                ' MethodDeleted is the response code for every successful outcome, whatever mix of
                ' creates, updates and deletes took place.
                serviceResult.SetResponse(Success, MethodDeleted, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("Successfully updated Service Limits for Service (Service Id: {0}).", ServiceBaseRef.ServiceId))

            Else

                serviceResult.SetResponse(Fail, CustomError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                ' The most recent limit result is attached so the caller sees underlying detail
                ' alongside the CustomError response.
                serviceResult.AppendChild(limitResult)
                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("Failed to update Service Limits for Service (Service Id: {0}).", ServiceBaseRef.ServiceId))

            End If

        Catch ex As Exception

            ' An exception, such as one from GetTemplateLimits or a ServiceLimit constructor, is
            ' reported as Unexpected; limits saved or deleted before it stay as they are.
            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateServiceLimits", String.Format("The exception {0} occurred while attempting to update the Limits for Service Id {1}.", ex.Message, ServiceBaseRef.ServiceId))

            serviceResult.SetResponse(Fail, Unexpected, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            serviceResult.AdvancedErrors = String.Format("The following exception occurred while attempting to update the Limits for Service Id {0}: {1}.", ServiceBaseRef.ServiceId, ex.StackTrace)

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Builds the list of public properties that other Services expose to ServiceRef. For each
    ''' Service in ServicesRef that has public properties, it adds that server's NetBiosName and
    ''' IPAddress, then each public property, and does the same for each of the Service's
    ''' extensions. The identical flag marks entries from the same server as ServiceRef. Errors are
    ''' only logged, so the caller receives whatever was gathered before the exception and cannot
    ''' tell a partial list from a complete one.
    ''' </summary>
    Friend Shared Function GetPublicProperties(ByRef ServiceRef As Service, ByRef ServicesRef As ServiceCollection) As PublicPropertiesCollection

        Dim publicProperties As New PublicPropertiesCollection
        Dim serviceProperties As ServicePropertyCollection = Nothing
        Dim extensionPropertyCollection As ServicePropertyCollection = Nothing
        Dim identical As Boolean = False

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Attempting to retrieve Public Properties for Service Id {0}.", ServiceRef.ServiceId))

        Try

            For Each serviceRemote As Service In ServicesRef

                'Get the Public Properties collection.
                serviceProperties = serviceRemote.Properties.GetPublic

                ' A Service with no public properties adds no server entries of its own, but its
                ' extensions are still examined below.
                If serviceProperties.Count Then

                    'Check to see if the remote service entity is identical to the current service entity.
                    identical = (ServiceRef.ServerId = serviceRemote.ServerId)

                    'Remote server name property.
                    publicProperties.Add(New PublicProperty(serviceRemote.Type.Code, "NetBiosName", serviceRemote.ParentServer.Name, identical))
                    ' The server's communication IP is exposed under the IPAddress name, next to
                    ' its name under NetBiosName.
                    publicProperties.Add(New PublicProperty(serviceRemote.Type.Code, "IPAddress", serviceRemote.ParentServer.CommunicationIp, identical))

                    'Loop through each public property and add it to the remote object message.
                    For Each serviceProperty As ServiceProperty In serviceProperties

                        ' When ServiceRef itself appears in ServicesRef, its own properties are
                        ' left out, yet its two server entries above are still added.
                        If ServiceRef.ServiceId <> serviceRemote.ServiceId Then

                            publicProperties.Add(New PublicProperty(serviceRemote.Type.Code, serviceProperty.Name, serviceProperty.Value, identical))

                        End If

                    Next serviceProperty


                End If

                ' Extensions are walked for every Service in ServicesRef, including ServiceRef
                ' itself, and their properties have no self-exclusion.
                For Each serviceExtension As ServiceExtension In serviceRemote.Extensions

                    'Get the Public Properties collection.
                    extensionPropertyCollection = serviceExtension.Properties(False).GetPublic

                    'Check to make sure that Public Properties exist.
                    If extensionPropertyCollection.Count Then

                        ' identical is compared against the extension's own ServerId instead of
                        ' the owning Service's.
                        identical = (ServiceRef.ServerId = serviceExtension.ServerId)

                        'Remote server name property.
                        publicProperties.Add(New PublicProperty(serviceExtension.Type.Code, "NetBiosName", serviceExtension.ParentServer.Name, identical))
                        publicProperties.Add(New PublicProperty(serviceExtension.Type.Code, "IPAddress", serviceExtension.ParentServer.CommunicationIp, identical))

                        'Loop through each public property and add it to the remote object message.
                        For Each serviceProperty As ServiceProperty In extensionPropertyCollection

                            publicProperties.Add(New PublicProperty(serviceExtension.Type.Code, serviceProperty.Name, serviceProperty.Value, identical))

                        Next serviceProperty

                    End If

                Next serviceExtension

            Next serviceRemote

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Successfully retrieved Public Properties for Service Id {0}.", ServiceRef.ServiceId))

        Catch ex As Exception

            ' Only logged; the exception does not reach the caller.
            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("The exception {0} occurred while attempting to retrieve the Public Properties for a Service.", ex.Message))

        End Try

        Return publicProperties

    End Function

    ''' <summary>
    ''' Writes a Service's bandwidth rows between two dates into the caller's XML document as a
    ''' bandwidths element with one bandwidth child per row. StartDate and EndDate are sent as tick
    ''' counts together with both identities. XmlDocument accepts only one document element, so the
    ''' document must not have one yet; the bandwidths element is appended after all rows are read.
    ''' </summary>
    Friend Shared Function GetBandWidth(ByVal StartDate As Date, ByVal EndDate As Date, ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByRef BandWidthDocumentRef As Xml.XmlDocument) As Result

        Dim serviceResult As New Result
        Dim serviceConnection As New SqlConnection
        Dim serviceDR As IDataReader = Nothing
        Dim retVal As Integer

        Dim bandWidthNodeRef As Xml.XmlElement = Nothing
        Dim bandWidthElementRef As Xml.XmlElement = Nothing
        Dim bandWidthAttributeRef As Xml.XmlAttribute = Nothing

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "Attempting to retrieve Service Bandwidth from the database.")

        serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            ' Created from the caller's document so it can be appended to that document; it is not
            ' attached until the rows have been read.
            bandWidthNodeRef = BandWidthDocumentRef.CreateElement("bandwidths")

            serviceConnection.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Executing stored procedure ServiceBandwidthGet with parameters (@StartDate: {0}, @EndDate: {1}, @OnlineServiceID: {2}, @ServiceId: {3}).", _
                                                                           StartDate, EndDate, OnlineServiceId, ServiceId))

            ' Dates go to the procedure as Ticks, matching the tick-count storage used for every
            ' date here; the Kind of the passed dates plays no part.
            retVal = Helm4DB.ServiceBandwidthGet(serviceConnection, StartDate.Ticks, EndDate.Ticks, OnlineServiceId, ServiceId, serviceDR)
            If retVal = 0 Then
                ' An empty result still appends an empty bandwidths element and reports Success.
                Do While serviceDR.Read()

                    'Create a server node and a name attribute.
                    bandWidthElementRef = BandWidthDocumentRef.CreateElement("bandwidth")
                    ' Each row becomes a bandwidth element with four attributes; the date stays a
                    ' raw tick count, so a RetrievalDate of 864000000000 is written as that digit
                    ' string, not as a formatted date.
                    bandWidthAttributeRef = BandWidthDocumentRef.CreateAttribute("date")
                    bandWidthAttributeRef.Value = CLng(serviceDR.Item("RetrievalDate")).ToString
                    bandWidthElementRef.Attributes.Append(bandWidthAttributeRef)
                    bandWidthAttributeRef = BandWidthDocumentRef.CreateAttribute("serviceid")
                    bandWidthAttributeRef.Value = CInt(serviceDR.Item("ServiceId")).ToString
                    bandWidthElementRef.Attributes.Append(bandWidthAttributeRef)
                    bandWidthAttributeRef = BandWidthDocumentRef.CreateAttribute("bytes_in")
                    bandWidthAttributeRef.Value = CLng(serviceDR.Item("BytesIn")).ToString
                    bandWidthElementRef.Attributes.Append(bandWidthAttributeRef)
                    bandWidthAttributeRef = BandWidthDocumentRef.CreateAttribute("bytes_out")
                    bandWidthAttributeRef.Value = CLng(serviceDR.Item("BytesOut")).ToString
                    bandWidthElementRef.Attributes.Append(bandWidthAttributeRef)

                    bandWidthNodeRef.AppendChild(bandWidthElementRef)

                Loop

                ' Appended only after a zero return code; on a non-zero code or a SqlException the
                ' document is left without the element.
                BandWidthDocumentRef.AppendChild(bandWidthNodeRef)
                serviceDR.Close()

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "The stored procedure ServiceBandwidthGet executed successfully.")

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceBandwidthGet")

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "The stored procedure ServiceBandwidthGet failed with the following exceptions...")

            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceBandwidthGet")
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Bandwidth for a Service: {0}", sqlEx.StackTrace)

        Finally

            If serviceDR IsNot Nothing Then

                serviceDR.Dispose()

            End If

            If serviceConnection.State = ConnectionState.Open Then

                serviceConnection.Close()
                serviceConnection.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Returns the latest disk space retrieval date stored for a Service or online service, as a
    ''' tick count carried in the Result through SetLong. Both identities go to
    ''' LatestServiceDiskspaceRetrievalDateGet, which fills the date and a second output by
    ''' reference. No reader is involved, so only the connection needs releasing.
    ''' </summary>
    Friend Shared Function GetLatestDiskspaceRetrievalDate(ByVal OnlineServiceID As Integer, ByVal ServiceId As Integer) As Result

        Dim serviceResult As New Result
        Dim serviceConnection As New SqlConnection
        Dim dtRetrievalDate As Long
        ' The procedure's second output; only the date is placed on the result.
        Dim retvalMeasure As Integer
        Dim retVal As Integer

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestDiskspaceRetrievalDate", "Attempting to retrieve the latest diskspace from the database.")

        serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            serviceConnection.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestDiskspaceRetrievalDate", String.Format("Executing stored procedure LatestServiceDiskspaceRetrievalDateGet with parameters (@OnlineServiceID: {0}, @ServiceId: {1}).", _
                                                                                             OnlineServiceID, ServiceId))

            retVal = Helm4DB.LatestServiceDiskspaceRetrievalDateGet(serviceConnection, OnlineServiceID, ServiceId, dtRetrievalDate, retvalMeasure)
            If retVal = 0 Then

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestDiskspaceRetrievalDate", "The stored procedure LatestServiceDiskspaceRetrievalDateGet executed successfully.")

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestServiceDiskspaceRetrievalDateGet")
                ' The value goes out as a raw Long tick count; nothing here turns it back into a
                ' Date.
                serviceResult.SetLong(dtRetrievalDate)

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestDiskspaceRetrievalDate", "The stored procedure LatestServiceDiskspaceRetrievalDateGet failed with the following exceptions...")

            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestServiceDiskspaceRetrievalDateGet")
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestDiskspaceRetrievalDate", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the latest diskspace retrieval date for Service Id: {0}): {1}", ServiceId, sqlEx.StackTrace)

        Finally

            ' Only the connection is released here, because the procedure returns its values
            ' through output arguments.
            If serviceConnection.State = ConnectionState.Open Then

                serviceConnection.Close()
                serviceConnection.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Follows the same pattern as GetLatestDiskspaceRetrievalDate but calls
    ''' LatestServiceBandwidthRetrievalDateGet. The date comes back as a Long on the result, and a
    ''' SqlException yields ConnectionError with the ServiceId in AdvancedErrors.
    ''' </summary>
    Friend Shared Function GetLatestBandwidthRetrievalDate(ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer) As Result

        Dim serviceResult As New Result
        Dim serviceConnection As New SqlConnection
        Dim dtRetrievalDate As Long
        Dim retvalMeasure As Integer
        Dim retVal As Integer

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestBandwidthRetrievalDate", "Attempting to retrieve the latest bandwidth from the database.")

        serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            serviceConnection.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestBandwidthRetrievalDate", String.Format("Executing stored procedure LatestBandwidthRetrievalDateGet with parameters (@OnlineServiceId: {0}, @ServiceId: {1}).", _
                                                                                             OnlineServiceId, ServiceId))

            retVal = Helm4DB.LatestServiceBandwidthRetrievalDateGet(serviceConnection, OnlineServiceId, ServiceId, dtRetrievalDate, retvalMeasure)
            If retVal = 0 Then

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestBandwidthRetrievalDate", "The stored procedure LatestBandwidthRetrievalDateGet executed successfully.")

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestBandwidthRetrievalDateGet")
                ' As with disk space, only the date output is carried on the result.
                serviceResult.SetLong(dtRetrievalDate)

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestBandwidthRetrievalDate", "The stored procedure LatestBandwidthRetrievalDateGet failed with the following exceptions...")

            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestBandwidthRetrievalDateGet")
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLatestBandwidthRetrievalDate", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the latest bandwidth retrieval date for Service Id: {0}): {1}", ServiceId, sqlEx.StackTrace)

        Finally

            If serviceConnection.State = ConnectionState.Open Then

                serviceConnection.Close()
                serviceConnection.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

    ''' <summary>
    ''' Loads the template limits defined for the Service's online service type and returns them as
    ''' ProviderLimit objects, which UpdateServiceLimits merges into a Provider's limit list. Each
    ''' one is pass-through with an empty method name and takes the Provider Guid and type code from
    ''' the Service. No Result is returned: a SqlException is logged, and the limits read so far,
    ''' possibly none, are returned as if complete.
    ''' </summary>
    Friend Shared Function GetTemplateLimits(ByRef ServiceBaseRef As ServiceBase) As ProviderLimitCollection

        Dim conn As New SqlConnection
        Dim dr As IDataReader = Nothing
        Dim retval As Integer
        ' Returned on every normal exit, so callers get a collection rather than Nothing.
        Dim templateLimitsRef As New ProviderLimitCollection

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTemplateLimits", "Attempting to retrieve Template Service Limits from the database.")

        conn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            conn.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTemplateLimits", String.Format("Executing stored procedure TemplateLimitsGet with parameters (@OnlineServiceTypeCode: {0}).", _
                                                ServiceBaseRef.OnlineServiceType.Code))

            retval = Helm4DB.TemplateLimitsGet(conn, ServiceBaseRef.OnlineServiceType.Code, dr)
            ' A non-zero return code leaves the collection empty without any log entry.
            If retval = 0 Then

                Do While dr.Read

                    ' The DataType column is cast straight to DataTypeEnum, so it must hold the
                    ' enum's numeric value.
                    templateLimitsRef.Add(New ProviderLimit(CStr(dr.Item("LimitName")), _
                                     CStr(dr.Item("FriendlyName")), _
                                     CType(dr.Item("DataType"), DataTypeEnum), _
                                     ServiceBaseRef.ProviderGuid, _
                                     ServiceBaseRef.ProviderTypeCode, _
                                     ServiceBaseRef.OnlineServiceType.Code, _
                                     String.Empty, _
                                     LimitActionType.PassThrough, _
                                     New Date(CLng(dr.Item("CreationDate")), DateTimeKind.Utc), _
                                     New Date(CLng(dr.Item("LastModifiedDate")), DateTimeKind.Utc)))

                Loop

                dr.Close()

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTemplateLimits", "The stored procedure TemplateLimitsGet executed successfully.")

            End If

        Catch sqlEx As SqlException

            ' No Result exists here, so database errors only reach the log.
            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTemplateLimits", "The stored procedure TemplateLimitsGet failed with the following exceptions...")

            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTemplateLimits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError

        Finally

            If dr IsNot Nothing Then

                dr.Dispose()

            End If

            If conn.State = ConnectionState.Open Then

                conn.Close()
                conn.Dispose()

            End If

        End Try

        Return templateLimitsRef

    End Function

    ''' <summary>
    ''' Inserts or updates the database row of a Service or other ServiceBase. A new object is added
    ''' through ServiceAdd, and the new identity goes on the Result through SetInteger rather than
    ''' back onto ServiceBaseRef. A dirty existing object is updated through ServiceUpdate. An
    ''' object that is neither new nor dirty causes no database work and gets a Result with no
    ''' response set.
    ''' </summary>
    Friend Shared Function Save(ByRef ServiceBaseRef As ServiceBase) As Result

        Dim serviceResult As New Result
        Dim retVal As Integer
        Dim serviceConnection As New SqlConnection
        ' Filled by ServiceAdd with the identity of the inserted row.
        Dim serviceId As Integer
        ' Receives a further output argument of the procedures, which this method does not read.
        Dim throwAway As Integer
        ' Builds the parameter text for the debug log only; it is not sent to the database.
        Dim parameters As New System.Text.StringBuilder

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Service data to the database.")

        'Check to see if the service is new or requires updating.
        If ServiceBaseRef.IsNew Then

            'Pre-populate the SQL connection.
            serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

            Try

                'Set the parameters for the stored procedure and then
                'open the database connection.
                parameters.AppendFormat("(@ServerId: {0}, @FriendlyName: {1}, ", ServiceBaseRef.ServerId, ServiceBaseRef.FriendlyName)
                parameters.AppendFormat("@ProviderGuid: {0}, @Version: {1}, ", ServiceBaseRef.ProviderGuid.ToString, ServiceBaseRef.Version)
                ' CreationDateUTC is logged and stored as ticks, the same form the loaders read
                ' back with DateTimeKind.Utc.
                parameters.AppendFormat("@IsInstalled: {0}, @CreationDate: {1})", ServiceBaseRef.IsInstalled, ServiceBaseRef.CreationDateUTC.Ticks)

                serviceConnection.Open()

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure ServiceAdd with parameters {0}.", parameters.ToString))

                ' Only the CreationDateUTC ticks are passed on insert; LastModifiedDateUTC is not
                ' sent.
                retVal = Helm4DB.ServiceAdd(serviceConnection, ServiceBaseRef.ServerId, ServiceBaseRef.FriendlyName, ServiceBaseRef.ProviderGuid, ServiceBaseRef.Version, ServiceBaseRef.IsInstalled, _
                                            ServiceBaseRef.CreationDateUTC.Ticks, serviceId, throwAway)
                If retVal = 0 Then

                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure ServiceAdd executed successfully.")

                    serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceAdd")
                    ' The caller reads the new identity from this result; ServiceBaseRef.ServiceId
                    ' is not changed here.
                    serviceResult.SetInteger(serviceId)

                    ' The exact type is compared, so only a plain Service has IsNew and IsDirty
                    ' cleared; any other ServiceBase type keeps both flags after a successful
                    ' save.
                    If ServiceBaseRef.GetType Is GetType(Service) Then

                        'Change the service state from new to not new and not dirty.
                        ServiceBaseRef.IsNew = False
                        ServiceBaseRef.IsDirty = False

                    End If

                End If

            Catch sqlEx As SqlException

                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure ServiceAdd failed with the following exceptions...")

                serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceAdd")
                For Each sqlError As SqlError In sqlEx.Errors
                    SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next sqlError
                serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a Service: {0}", sqlEx.StackTrace)

            Finally

                ' Runs whether the insert succeeded, returned a non-zero code or threw a
                ' SqlException.
                If serviceConnection.State = ConnectionState.Open Then

                    serviceConnection.Close()
                    serviceConnection.Dispose()

                End If

            End Try

        Else

            'If the Dirty flag is set then continue.
            If ServiceBaseRef.IsDirty Then

                'Pre-populate the SQL connection.
                serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

                Try

                    'Set the parameters for the stored procedure and then
                    'open the database connection.
                    parameters.AppendFormat("(@ServiceId: {0}, @ServerId: {1}, ", ServiceBaseRef.ServiceId, ServiceBaseRef.ServerId)
                    parameters.AppendFormat("@FriendlyName: {0} @ProviderGuid: {1}, ", ServiceBaseRef.FriendlyName, ServiceBaseRef.ProviderGuid.ToString)
                    parameters.AppendFormat("@Version: {0}, @IsInstalled: {1}, ", ServiceBaseRef.Version, ServiceBaseRef.IsInstalled)
                    ' Only LastModifiedDateUTC is sent on update; the creation date is not among
                    ' ServiceUpdate's arguments.
                    parameters.AppendFormat("@LastModifiedDate: {0})", ServiceBaseRef.LastModifiedDateUTC.Ticks)

                    serviceConnection.Open()

                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure ServiceUpdate with parameters {0}.", parameters.ToString()))

                    retVal = Helm4DB.ServiceUpdate(serviceConnection, ServiceBaseRef.ServiceId, ServiceBaseRef.ServerId, ServiceBaseRef.FriendlyName, ServiceBaseRef.ProviderGuid, ServiceBaseRef.Version, ServiceBaseRef.IsInstalled, _
                                              ServiceBaseRef.LastModifiedDateUTC.Ticks, throwAway)
                    If retVal = 0 Then

                        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure ServiceUpdate executed successfully.")

                        serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceUpdate")
                        ' The existing identity is echoed on the result, so insert and update
                        ' callers can read it the same way.
                        serviceResult.SetInteger(ServiceBaseRef.ServiceId)

                        ' The same exact-type check as on the insert path; IsNew is already False
                        ' here, so in effect only IsDirty changes.
                        If ServiceBaseRef.GetType Is GetType(Service) Then

                            'Change the service state from new to not new and not dirty.
                            ServiceBaseRef.IsNew = False
                            ServiceBaseRef.IsDirty = False

                        End If

                    End If

                Catch sqlEx As SqlException

                    SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure ServiceUpdate failed with the following exceptions...")

                    serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceUpdate")
                    For Each sqlError As SqlError In sqlEx.Errors
                        SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next sqlError
                    serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to update a Service: {0}", sqlEx.StackTrace)

                Finally

                    If serviceConnection.State = ConnectionState.Open Then

                        serviceConnection.Close()
                        serviceConnection.Dispose()

                    End If

                End Try

            End If

        End If

        ' After a SqlException the response is ConnectionError; after a non-zero return code, or
        ' for an object that needed no save, no response is set.
        Return serviceResult

    End Function

    ''' <summary>
    ''' Removes a Service row by its identity through ServiceDelete. ServiceBaseRef itself is not
    ''' changed and is not removed from any collection, and the deleted identity is placed on the
    ''' result for the caller. Only SqlException is caught, and a non-zero return code leaves the
    ''' result with no response set.
    ''' </summary>
    Friend Shared Function Delete(ByRef ServiceBaseRef As ServiceBase) As Result

        Dim serviceResult As New Result
        Dim retVal As Integer
        Dim serviceConnection As New SqlConnection
        Dim throwAway As Integer

        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Service from the database.")

        serviceConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            serviceConnection.Open()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure ServiceDelete with parameters (@ServiceId: {0}).", ServiceBaseRef.ServiceId))

            ' throwAway receives the procedure's further output, which is not read here.
            retVal = Helm4DB.ServiceDelete(serviceConnection, ServiceBaseRef.ServiceId, throwAway)
            If retVal = 0 Then

                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure ServiceDelete executed successfully.")

                serviceResult.SetResponse(Success, ConfirmationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceDelete")
                serviceResult.SetInteger(ServiceBaseRef.ServiceId)

            End If

        Catch sqlEx As SqlException

            SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure ServiceDelete failed with the following exceptions...")

            serviceResult.SetResponse(Fail, ConnectionError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceDelete")
            For Each sqlError As SqlError In sqlEx.Errors
                SOLTAVIK.Helm.Diagnostics.Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next sqlError
            serviceResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Service: {0}", sqlEx.StackTrace)

        Finally

            If serviceConnection.State = ConnectionState.Open Then

                serviceConnection.Close()
                serviceConnection.Dispose()

            End If

        End Try

        Return serviceResult

    End Function

#End Region

End Class
