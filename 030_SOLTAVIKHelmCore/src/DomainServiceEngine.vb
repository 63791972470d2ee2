' Drives domain service changes through the broker: each operation builds a TaskCollection of Task
' objects, passes it to CoreEngine.GetInstance.ExecuteBrokerTasks and turns the outcome into a
' Result. Backups are sent one task per broker call, and each returned XML document is written
' under a root folder read from the registry. Switching a domain service between IP-based and
' name-based sends one switch task plus remove/create DNS record task pairs on the first DNS
' service of the same online service, and each pair waits on the switch task. After broker success
' the MaxIpAddresses usage of the online service is released or increased by one, so the two
' switch methods keep that count in step with the domain's mode.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Registry
Imports System.Xml
Imports System.IO

'*****************************************************************
Friend NotInheritable Class DomainServiceEngine

#Region " Private Members "
    Private Shared _engine As DomainServiceEngine
    ''' <summary>
    ''' Class name passed to each Log call in this class, so its log lines can be filtered by it.
    ''' </summary>
    Private Const CLASS_NAME As String = "DomainServiceEngine"
#End Region

#Region " Constructors "

    '************************************************************************
    Shared Sub New()

        ' A shared constructor runs once, before the first use of any shared member, so this
        ' message is logged once per application domain rather than once per call.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Friend Functions "

    ''' <summary>
    ''' Runs each backup of the domain service as its own broker task and saves the returned XML
    ''' to disk. The return value is the result of the first failed backup, or of the last
    ''' backup when none failed. With no backups it returns a new Success result.
    ''' TimeStamp becomes a folder name, so it must be a valid path segment.
    ''' </summary>
    Friend Shared Function ExecuteDomainServiceBackups(ByRef DomainServiceRef As DomainService, _
            ByVal TimeStamp As String) As Result

        ' DomainServiceRef.Key is read before any check, so DomainServiceRef must not be Nothing.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteDomainServiceBackups", _
         String.Format("Attempting to initiate a backup on the Backup Services of Domain Service {0}.", DomainServiceRef.Key))

        '************************************************************************
        ' Prepare the return value.
        '************************************************************************
        Dim result As Result = Nothing
        ' RunTaskResult holds the broker result of the current backup, while result holds the
        ' value to return and is chosen after each backup finishes.
        Dim RunTaskResult As Result = Nothing
        Dim Task As Task = Nothing
        ' Tasks is reused for every backup but holds at most one task at a time, because the task
        ' is removed again right after its broker call.
        Dim Tasks As New TaskCollection
        Dim parameters As ParameterPropertyCollection = Nothing
        Dim XmlDoc As XmlDocument = Nothing
        ' One StringBuilder is reused for every backup, and its text is cleared before each path
        ' is built.
        Dim path As New System.Text.StringBuilder
        Dim DirInfo As DirectoryInfo = Nothing

        '************************************************************************
        ' Prepare to capture the XML data from the Broker.
        '************************************************************************
        If DomainServiceRef.Backups.Count <> 0 Then
            ' Each backup is handled completely, from broker call to file save, before the next
            ' starts, so a later failure does not touch files already saved.
            For Each ServiceBackup As ServiceBackup In DomainServiceRef.Backups
                ' Each task gets a fresh parameter set that carries only the domain name under the
                ' key DomainName.
                parameters = New ParameterPropertyCollection
                parameters.Add(New ParameterProperty("DomainName", DomainServiceRef.Name))
                ' The id is CStr(Tasks.Count + 1), and Tasks is empty at this point on every pass,
                ' so every backup task is sent with id "1". DirectCast throws InvalidCastException
                ' when Parent is not an OnlineService, and nothing in this method catches it.
                Task = New Task(CStr(Tasks.Count + 1), "Backup", ServiceBackup, parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRef, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                ' Binds the task to the online service that owns this domain service.
                Task.SetOnlineService(DomainServiceRef.Parent)
                '************************************************************************
                ' Add the current task to the collection of tasks. The collection of 
                ' tasks will be sent to the Broker at once.
                '************************************************************************
                Tasks.Add(Task)
                '************************************************************************
                ' Execute the function on the Broker in order to retrieve the XML data 
                ' that we need to store.
                '************************************************************************
                RunTaskResult = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)
                ' AndAlso stops GetXml from being read when the status is not Success, so the file
                ' is saved only when the broker succeeded and also returned a document.
                If RunTaskResult.Status = ResponseStatus.Success AndAlso RunTaskResult.GetXml IsNot Nothing Then
                    '************************************************************************
                    ' Retrieve the XML that was sent back by the Broker.
                    '************************************************************************
                    XmlDoc = RunTaskResult.GetXml

                    '**************************************************************************
                    ' Build the path to the directory that we are going to store the file in.
                    '**************************************************************************
                    path.Length = 0
                    ' The root folder comes from the BackUpPath registry value, and the file ends
                    ' up at Root\N\G\TimeStamp\data.xml, where N is the parent online service name
                    ' and G is the provider GUID. Each provider therefore gets its own folder
                    ' under each domain.
                    path.Append(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "BackUpPath"))
                    ' Guid.ToString produces lower-case hex, so ToUpper makes the GUID folder name
                    ' upper case.
                    path.AppendFormat("\{0}\{1}", DomainServiceRef.Parent.Name, ServiceBackup.ProviderGuid.ToString.ToUpper)
                    DirInfo = New DirectoryInfo(path.ToString)
                    ' DirectoryInfo.Create also creates any missing parent folders, so the domain
                    ' and GUID levels both appear on the first backup.
                    If Not DirInfo.Exists Then
                        DirInfo.Create()
                    End If
                    ' CreateSubdirectory does not fail when the TimeStamp folder already exists,
                    ' so two runs with the same TimeStamp write to the same folder.
                    DirInfo.CreateSubdirectory(TimeStamp)
                    ' The file name is appended only after the folder exists, so from here on the
                    ' builder holds the file path and not the folder path.
                    path.AppendFormat("\{0}\data.xml", TimeStamp)
                    ' Only the save is guarded, and only against IOException. An exception
                    ' from the registry read or from creating folders leaves the method and
                    ' skips the remaining backups. A failed save is logged as an error and
                    ' marks the result as failed.
                    Try
                        ' XmlDocument.Save overwrites an existing data.xml at this path.
                        XmlDoc.Save(path.ToString)
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteDomainServiceBackups", String.Format("Successfully backed up data for Domain Service {0} on Service Backup {1}.", DomainServiceRef.Key, ServiceBackup.Key))
                    Catch ex As IOException
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteDomainServiceBackups", String.Format("Failed to back up data for Domain Service {0} on Service Backup {1}.", DomainServiceRef.Key, ServiceBackup.Key))
                        ' This changes the status of the broker result object itself, which is the
                        ' object that may be returned, so a save failure reaches the caller even
                        ' though the broker call succeeded.
                        RunTaskResult.Status = ResponseStatus.Failure
                    End Try
                Else
                    ' This branch is also reached when the broker succeeded but returned no XML.
                    ' In that case RunTaskResult keeps its Success status and no file is written.
                    ' The message is logged at Debug level, not as an error.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteDomainServiceBackups", String.Format("Failed to back up data for for Domain Service {0} on Service Backup {1} due to an error in the Broker.", DomainServiceRef.Key, ServiceBackup.Key))
                End If
                ' Removes the task that was just sent, so Tasks is empty again and the next broker
                ' call carries only the next backup's task.
                Tasks.RemoveAt(0)
                ' The first failed backup is kept; otherwise the last backup decides the
                ' returned status.
                If result Is Nothing OrElse result.Status = ResponseStatus.Success Then
                    ' Example with three backups that return Success, Failure and Success: result
                    ' first takes the Success, then the Failure replaces it, and the third result
                    ' is ignored, so Failure is returned.
                    result = RunTaskResult
                End If
            Next
        Else
            ' With no backups the broker is never called, and a new Result marked Success is
            ' returned.
            result = New Result
            result.Status = ResponseStatus.Success
        End If

        '************************************************************************
        ' Return the result.
        '************************************************************************
        Return result

    End Function

    '************************************************************************
    Friend Shared Function SetNameBased(ByRef DomainServiceRef As DomainService) As Result

        ' Moves an IP-based domain service to name-based. It sends one SetNameBased task and, for
        ' each matching DNS template, a RemoveARecord/CreateARecord pair on the first DNS service,
        ' all in one broker call. On success it releases one unit of MaxIpAddresses usage. A
        ' service that is already name-based gets Success with no broker work.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetNameBased", _
        String.Format("Attempting to configure Domain Service (Domain Id: {0}, Service Id: {1}) to be Name-based.", DomainServiceRef.OnlineServiceId, DomainServiceRef.ServiceId))

        '************************************************************************
        ' Prepare the return value.
        '************************************************************************
        Dim result As Result = Nothing
        ' result2 holds the outcome of the limit update and is attached to result only when it
        ' fails.
        Dim result2 As Result = Nothing
        Dim task As Task = Nothing
        ' prevTask keeps the mode-switch task so that every record removal can depend on it.
        Dim prevTask As Task = Nothing
        ' deleteARecordTask keeps the most recent removal so that the creation that follows
        ' depends on it.
        Dim deleteARecordTask As Task = Nothing
        Dim tasks As New TaskCollection
        Dim Parameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing
        Dim Services As DomainServiceCollection = Nothing
        Dim DomainServiceRecord As DomainService = Nothing

        '************************************************************************
        ' Based on the DomainServiceType, determine whether or not the operation
        ' has already been successfully completed.
        '************************************************************************
        Select Case DomainServiceRef.Based
            ' When the service is already name-based nothing is sent and the limit is untouched,
            ' so a repeated call does not release the IP count twice.
            Case DomainServiceTypeEnum.NameBased
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetNameBased", _
                String.Format("The Domain Service (Domain Id: {0}, Service Id: {1}) is already set to Name-based.", DomainServiceRef.OnlineServiceId, DomainServiceRef.ServiceId))
                result = New Result
                ' The friendly name and domain name are passed as pipe-separated key=value pairs.
                result.SetResponse(ResponseStatus.Success, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainservicefriendlyname={0}|domainname={1}", DomainServiceRef.FriendlyName, DomainServiceRef.Parent.Name))
            ' Only IPBased does any work. Any other Based value matches no case, so result stays
            ' Nothing and the method returns Nothing.
            Case DomainServiceTypeEnum.IPBased
                Try
                    Parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                    ' tasks is still empty here, so the switch task gets id "1". Each later task's
                    ' id is one more than the count before it is added.
                    task = New Task(CStr(tasks.Count + 1), "SetNameBased", DomainServiceRef, Parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRef, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                    task.SetOnlineService(DomainServiceRef.Parent)
                    prevTask = task
                    tasks.Add(task)
                    '************************************************************************
                    ' Retrieve the DNS Service that has the DomainService as the parent.
                    '************************************************************************
                    Services = DomainServiceRef.Parent.Services.RetrieveType(ProviderTypeEnum.DNS)
                    If Services.Count <> 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetNameBased", "Creating task to set Domain to Name-based for DNS Service.")
                        '************************************************************************
                        ' Retrieve the Domain Service that the DnsService has as the parent.
                        '************************************************************************
                        DomainServiceRecord = Services(0)
                        ' Resources are read from the plan template of the DNS service's parent.
                        ' Record tasks are built only for resources whose ProviderGuid equals this
                        ' domain service's ProviderGuid, once per matching resource.
                        For Each Resource As PlanTemplateResource In Services(0).Parent.ParentPlanTemplate.Resources
                            If Resource.ProviderGuid.CompareTo(DomainServiceRef.ProviderGuid) = 0 Then
                                '************************************************************************
                                ' Setup the tasks for the service DNS templates.
                                '************************************************************************
                                '************************************************************************
                                ' First, build the tasks for the A records, then the tasks for the
                                ' AAAA records. This needs to be done separately so we can link them
                                ' in the task dependency list.
                                '************************************************************************
                                For Each DnsTemplateIterator As ServiceDnsTemplate In DomainServiceRef.DnsTemplates
                                    ' Templates that belong to other services are skipped.
                                    If DnsTemplateIterator.ServiceId = DomainServiceRef.ServiceId Then
                                        Parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                                        Parameters.Add("RecordName", DnsTemplateIterator.DnsRecordName)
                                        ' The removed record carries the domain service's current
                                        ' IP, and the created record carries the template's own
                                        ' data, so the IP entry is replaced by the template entry.
                                        Parameters.Add("RecordData", DomainServiceRef.IpAddress.Ip)
                                        task = New Task(CStr(tasks.Count + 1), "RemoveARecord", DomainServiceRecord, Parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRecord, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                                        task.SetOnlineService(DomainServiceRecord.Parent)
                                        ' Every removal depends on the switch task, so DNS changes
                                        ' are linked to the service switch.
                                        task.Dependencies.Add(prevTask)
                                        deleteARecordTask = task
                                        tasks.Add(task)

                                        Parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                                        Parameters.Add("RecordName", DnsTemplateIterator.DnsRecordName)
                                        Parameters.Add("RecordData", DnsTemplateIterator.DnsRecordData)
                                        task = New Task(CStr(tasks.Count + 1), "CreateARecord", DomainServiceRecord, Parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRecord, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                                        task.SetOnlineService(DomainServiceRecord.Parent)
                                        ' Each creation depends only on its own removal. Example
                                        ' with two matching templates: task 1 is SetNameBased, 2
                                        ' removes (after 1), 3 creates (after 2), 4 removes (after
                                        ' 1) and 5 creates (after 4). The two pairs do not wait on
                                        ' each other.
                                        task.Dependencies.Add(deleteARecordTask)
                                        tasks.Add(task)
                                    End If
                                Next
                                '************************************************************************
                                ' Next, build the tasks for the AAAA records if there is support for them.
                                '************************************************************************
                                For Each DnsTemplateIterator As DnsTemplate In DomainServiceRef.Parent.ParentPlanTemplate.DnsTemplates
                                    ' Plan-level templates are matched by the ResourceId of the
                                    ' matching resource, not by service id.
                                    If DnsTemplateIterator.ResourceId = Resource.ResourceId Then
                                        Parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                                        Parameters.Add("RecordName", DnsTemplateIterator.DnsRecordName)
                                        Parameters.Add("RecordData", DomainServiceRef.IpAddress.Ip)
                                        task = New Task(CStr(tasks.Count + 1), "RemoveARecord", DomainServiceRecord, Parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRecord, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                                        task.SetOnlineService(DomainServiceRecord.Parent)
                                        task.Dependencies.Add(prevTask)
                                        tasks.Add(task)
                                        deleteARecordTask = task

                                        Parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                                        Parameters.Add("RecordName", DnsTemplateIterator.DnsRecordName)
                                        ' Here the created record takes its data from the value of
                                        ' the domain service's IpAddress property, not from the
                                        ' template.
                                        Parameters.Add("RecordData", DomainServiceRef.GetProperty("IpAddress").Value)
                                        task = New Task(CStr(tasks.Count + 1), "CreateARecord", DomainServiceRecord, Parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRecord, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                                        task.SetOnlineService(DomainServiceRecord.Parent)
                                        task.Dependencies.Add(deleteARecordTask)
                                        tasks.Add(task)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' All tasks go to the broker in one call, with the dependencies set above
                    ' attached to them.
                    result = CoreEngine.GetInstance.ExecuteBrokerTasks(tasks)
                    If result.Status = ResponseStatus.Success Then
                        ' One unit of MaxIpAddresses usage is released on the parent online
                        ' service only after broker success. The broker work has already been sent
                        ' by then, and this method does not undo it when the release fails; it
                        ' only marks the result failed.
                        result2 = DomainServiceRef.Parent.GetLimit("MaxIpAddresses", Guid.Empty, 0).SetUsage(1, LimitActionType.Release, True)
                        If result2.Status = ResponseStatus.Failure Then
                            result.Status = ResponseStatus.Failure
                            ' The limit failure is attached as a child of the broker result so the
                            ' caller sees both outcomes.
                            result.AppendChild(result2)
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception, including one from the limit update after broker success,
                    ' replaces result with a generic failure. The log gets only the message, while
                    ' the stack trace goes into AdvancedErrors.
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetNameBased", String.Format("The exception {0} occurred while attempting to set a Domain Service to be Name Based.", ex.Message))
                    result = New Result
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to set a Domain to be Name Based: {0}.", ex.StackTrace)
                End Try
        End Select

        Return result

    End Function

    '************************************************************************
    Friend Shared Function SetIpBased(ByRef DomainServiceRef As DomainService, ByRef IpAddressRef As InternetProtocolAddress) As Result

        ' Moves a name-based domain service to IP-based using IpAddressRef. It first checks the
        ' package IP limit, then sends a SetIPBased task and DNS record remove/create pairs in one
        ' broker call, and on success increases MaxIpAddresses usage by one. A service that is
        ' already IP-based gets Success with no broker work.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetIpBased", _
        String.Format("Attempting to configure Domain Service (Domain Id {0}, Service Id: {1}) to be IP-based.", DomainServiceRef.OnlineServiceId, DomainServiceRef.ServiceId))

        '************************************************************************
        ' Prepare the return value.
        '************************************************************************
        Dim result As Result = Nothing
        Dim result2 As Result = Nothing
        Dim task As Task = Nothing
        Dim prevTask As Task = Nothing
        Dim deleteARecordTask As Task = Nothing
        Dim tasks As New TaskCollection
        Dim parameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing
        Dim services As DomainServiceCollection = Nothing
        Dim DomainServiceRecord As DomainService = Nothing
        ' IpLimit is fetched once and used both for the package check and for the usage increase.
        Dim IpLimit As OnlineServiceLimit = Nothing

        '************************************************************************
        ' Based on the DomainServiceType, determine whether or not the operation
        ' has already been successfully completed.
        '************************************************************************
        Select Case DomainServiceRef.Based
            Case DomainServiceTypeEnum.NameBased
                Try
                    ' The limit is read inside the Try, so an exception while reading it becomes
                    ' the generic failure result.
                    IpLimit = DomainServiceRef.Parent.GetLimit("MaxIpAddresses", Guid.Empty, 0)
                    ' Returns a failure without any broker work when the online service has no
                    ' package (PackageId equals VoidInteger) or the package refuses one more unit
                    ' of this limit. OrElse keeps ParentPackage from being called when there is no
                    ' package.
                    If DomainServiceRef.Parent.PackageId = Structures.VoidValue.VoidInteger OrElse Not DomainServiceRef.Parent.ParentPackage().CheckLimit(IpLimit.Name, 1) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetIpBased", String.Format("Unable to set Domain Service (Domain Id {0}, Service Id: {1}) to be IP-based as the limit {2} has been reached.", DomainServiceRef.OnlineServiceId, DomainServiceRef.ServiceId, IpLimit.Name))
                        result = New Result
                        result.SetResponse(ResponseStatus.Failure, 80, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("friendlyname={0}", DomainServiceRef.FriendlyName))
                    Else
                        parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                        ' The switch task receives both the IP and its NAT address.
                        parameters.Add("IpAddress", IpAddressRef.Ip)
                        parameters.Add("IpNatAddress", IpAddressRef.NatAddress)
                        task = New Task(CStr(tasks.Count + 1), "SetIPBased", DomainServiceRef, parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRef, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                        task.SetOnlineService(DomainServiceRef.Parent)
                        prevTask = task
                        tasks.Add(task)
                        services = DomainServiceRef.Parent.Services.RetrieveType(ProviderTypeEnum.DNS)
                        If services.Count <> 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetIpBased", "Creating task to set Domain to IP-based for DNS Service.")
                            ' As in SetNameBased, the first DNS service owns every record task,
                            ' removals depend on the switch task, and each creation depends on its
                            ' own removal.
                            DomainServiceRecord = services(0)
                            For Each Resource As PlanTemplateResource In services(0).Parent.ParentPlanTemplate.Resources
                                '************************************************************************
                                ' The ProviderGuid for the DnsDomainService is the same as the 
                                ' ProviderGuid for the Resource.
                                '************************************************************************
                                If Resource.ProviderGuid.CompareTo(DomainServiceRef.ProviderGuid) = 0 Then
                                    '************************************************************************
                                    ' Setup the tasks for the service DNS templates.
                                    '************************************************************************
                                    '************************************************************************
                                    ' First, build the tasks for the A records, then the tasks for the
                                    ' AAAA records. This needs to be done separately so we can link them
                                    ' in the task dependency list.
                                    '************************************************************************
                                    For Each DnsTemplateIterator As ServiceDnsTemplate In DomainServiceRef.DnsTemplates
                                        If DnsTemplateIterator.ServiceId = DomainServiceRef.ServiceId Then
                                            parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                                            parameters.Add("RecordName", DnsTemplateIterator.DnsRecordName)
                                            ' The roles are reversed from SetNameBased: the
                                            ' template's record data is removed and a record
                                            ' pointing at IpAddressRef.Ip is created.
                                            parameters.Add("RecordData", DnsTemplateIterator.DnsRecordData)
                                            task = New Task(CStr(tasks.Count + 1), "RemoveARecord", DomainServiceRecord, parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRecord, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                                            task.SetOnlineService(DomainServiceRecord.Parent)
                                            task.Dependencies.Add(prevTask)
                                            deleteARecordTask = task
                                            tasks.Add(task)

                                            parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                                            parameters.Add("RecordName", DnsTemplateIterator.DnsRecordName)
                                            parameters.Add("RecordData", IpAddressRef.Ip)
                                            task = New Task(CStr(tasks.Count + 1), "CreateARecord", DomainServiceRecord, parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRecord, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                                            task.SetOnlineService(DomainServiceRecord.Parent)
                                            task.Dependencies.Add(deleteARecordTask)
                                            tasks.Add(task)
                                        End If
                                    Next
                                    '************************************************************************
                                    ' Next, build the tasks for the AAAA records if there is support for them.
                                    '************************************************************************
                                    For Each DnsTemplateIterator As DnsTemplate In DomainServiceRef.Parent.ParentPlanTemplate.DnsTemplates
                                        If DnsTemplateIterator.ResourceId = Resource.ResourceId Then
                                            parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                                            parameters.Add("RecordName", DnsTemplateIterator.DnsRecordName)
                                            ' The plan-level removal targets the value of the
                                            ' domain service's IpAddress property, and the
                                            ' creation below uses the new IP.
                                            parameters.Add("RecordData", DomainServiceRef.GetProperty("IpAddress").Value)
                                            task = New Task(CStr(tasks.Count + 1), "RemoveARecord", DomainServiceRecord, parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRecord, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                                            task.SetOnlineService(DomainServiceRecord.Parent)
                                            task.Dependencies.Add(prevTask)
                                            deleteARecordTask = task
                                            tasks.Add(task)

                                            parameters = New SOLTAVIK.Base.ParameterPropertyCollection
                                            parameters.Add("RecordName", DnsTemplateIterator.DnsRecordName)
                                            parameters.Add("RecordData", IpAddressRef.Ip)
                                            task = New Task(CStr(tasks.Count + 1), "CreateARecord", DomainServiceRecord, parameters, OnlineServiceServiceEngine.GetPublicProperties(DomainServiceRecord, DirectCast(DomainServiceRef.Parent, OnlineService).Services))
                                            task.SetOnlineService(DomainServiceRecord.Parent)
                                            task.Dependencies.Add(deleteARecordTask)
                                            tasks.Add(task)
                                        End If
                                    Next
                                End If
                            Next
                        End If
                        ' The whole collection goes to the broker in one call, and the limit is
                        ' changed only when the broker reports Success.
                        result = CoreEngine.GetInstance.ExecuteBrokerTasks(tasks)
                        If result.Status = ResponseStatus.Success Then
                            ' Counts one more IP against the limit, the reverse of the release in
                            ' SetNameBased. A failure here marks the result failed but does not
                            ' undo the broker work.
                            result2 = IpLimit.SetUsage(1, LimitActionType.Increase, True)
                            If result2.Status = ResponseStatus.Failure Then
                                result.Status = ResponseStatus.Failure
                                result.AppendChild(result2)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' As in SetNameBased, any exception replaces result with a generic failure,
                    ' and the stack trace goes into AdvancedErrors.
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetIpBased", String.Format("The exception {0} occurred while attempting to set a Domain Service to be IP-Based.", ex.Message))
                    result = New Result
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to set a Domain to be IP-Based: {0}.", ex.StackTrace)
                End Try
            ' When the service is already IP-based there is no broker call and no limit change,
            ' and IpAddressRef is not used.
            Case DomainServiceTypeEnum.IPBased
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetIpBased", _
                String.Format("The Domain Service (Domain Id: {0}, Service Id: {1}) is already set to Name-based.", DomainServiceRef.OnlineServiceId, DomainServiceRef.ServiceId))
                result = New Result
                result.SetResponse(ResponseStatus.Success, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainservicefriendlyname={0}|domainname={1}", DomainServiceRef.FriendlyName, DomainServiceRef.Parent.Name))
        End Select

        ' A Based value outside both cases leaves result as Nothing, and Nothing is returned.
        Return result

    End Function

#End Region

End Class
'*****************************************************************
