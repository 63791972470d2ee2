' Builds and maintains the scheduler's in-memory timed method calls from scheduled-task XML nodes
' and runs them. CreateTimedMethodCall turns a task node into a new Scheduler.TimedMethodCall
' bound to an entity object. UpdateTimedMethodCall refreshes an existing call from a node, and
' UpdateScheduledTask writes a call's state back into the node, so node attributes and call
' properties mirror each other field for field. RunScheduler repeatedly walks the shared
' _scheduledTasks list and starts each due task on its own thread through ExecuteTask, until every
' task is handled or _isAborting is set. AddScheduledTaskResults turns a Result tree into a result
' element tagged with its run date.
Option Strict On
Imports System.Threading
Imports System.IO
Imports System.Xml
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Utility
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Base.Variables
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.OrderingSystem
Imports SOLTAVIK.Helm.Core.DomainRegistration
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Core.Installer

Partial Public NotInheritable Class CoreEngine


#Region "Constants"

#End Region

#Region "Member Variables"

#Region "Private Shared"

#End Region

#End Region


#Region "Methods"

#Region "Private"



    ''' <summary>
    ''' Builds a detached result element owned by OwnerDocument, which the caller must append. The
    ''' run_date goes in as an attribute, and status, status_code, the three translation fields and
    ''' advanced_errors go in as child text elements. Status is written as the ResponseStatus member
    ''' name, not its number. On any exception both a debug and an error entry are logged and
    ''' Nothing is returned, so callers appending the return value must allow for Nothing.
    ''' </summary>
    Private Shared Function AddScheduledTaskResults(ByVal RunDate As String, ByRef OwnerDocument As XmlDocument, ByRef ResultRef As Result) As XmlNode

        Dim oChildResult As Result = Nothing
        Dim oNodeResult As XmlNode = Nothing
        Dim oNodeAttribute As XmlAttribute = Nothing

        Dim oNodeStatus As XmlNode = Nothing
        Dim oNodeTranslationFile As XmlNode = Nothing
        Dim oNodeTranslationCategory As XmlNode = Nothing
        Dim oNodeTranslationVariables As XmlNode = Nothing
        Dim oNodeAdvancedErrors As XmlNode = Nothing

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddScheduledTaskResults", "Creating Scheduled Task Results.")
        Try


            oNodeResult = OwnerDocument.CreateElement("result")
            oNodeAttribute = OwnerDocument.CreateAttribute("run_date")
            oNodeAttribute.Value = RunDate
            oNodeResult.Attributes.Append(oNodeAttribute)

            oNodeStatus = OwnerDocument.CreateElement("status")
            oNodeStatus.AppendChild(OwnerDocument.CreateTextNode([Enum].GetName(GetType(ResponseStatus), ResultRef.Status)))
            oNodeResult.AppendChild(oNodeStatus)

            oNodeStatus = OwnerDocument.CreateElement("status_code")
            oNodeStatus.AppendChild(OwnerDocument.CreateTextNode(ResultRef.StatusCode.ToString()))
            oNodeResult.AppendChild(oNodeStatus)

            oNodeTranslationFile = OwnerDocument.CreateElement("translation_file")
            oNodeTranslationFile.AppendChild(OwnerDocument.CreateTextNode(ResultRef.TranslationFile))
            oNodeResult.AppendChild(oNodeTranslationFile)

            oNodeTranslationCategory = OwnerDocument.CreateElement("translation_category")
            oNodeTranslationCategory.AppendChild(OwnerDocument.CreateTextNode(ResultRef.TranslationCategory))
            oNodeResult.AppendChild(oNodeTranslationCategory)

            oNodeTranslationVariables = OwnerDocument.CreateElement("translation_variables")
            oNodeTranslationVariables.AppendChild(OwnerDocument.CreateTextNode(ResultRef.TranslationVariables))
            oNodeResult.AppendChild(oNodeTranslationVariables)

            oNodeAdvancedErrors = OwnerDocument.CreateElement("advanced_errors")
            oNodeAdvancedErrors.AppendChild(OwnerDocument.CreateTextNode(ResultRef.AdvancedErrors))
            oNodeResult.AppendChild(oNodeAdvancedErrors)

            ' Drains ResultRef.NextChild until it returns Nothing. Only children whose Status is
            ' Exception are recursed into and nested under this element with the same RunDate, so
            ' a nested result is recorded only if every result above it is also an Exception.
            Do
                oChildResult = ResultRef.NextChild

                If oChildResult IsNot Nothing Then

                    If oChildResult.Status = ResponseStatus.Exception Then
                        oNodeResult.AppendChild(AddScheduledTaskResults(RunDate, OwnerDocument, oChildResult))
                    End If
                End If
            Loop While oChildResult IsNot Nothing

        Catch ex As Exception
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddScheduledTaskResults", String.Format("schedtask:The exception {0} occurred while attempting to create the Scheduled Task Results.", ex.Message))
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddScheduledTaskResults", String.Format("schedtask:The exception {0} occurred while attempting to create the Scheduled Task Results.", ex.Message))
            ' Discards the partly built element so a failed build returns Nothing rather than a
            ' half-filled result.
            oNodeResult = Nothing
        Finally

        End Try

        Return oNodeResult
    End Function


    ''' <summary>
    ''' Checks a task node, not a TimedMethodCall, against the rules RunScheduler applies to calls:
    ''' enabled must convert to True and end_date (ticks) must not be earlier than the current local
    ''' clock. If either iteration attribute is absent there is no limit. Otherwise iterations = 0
    ''' also means no limit, else the run count must be below it: iterations 3 with no_of_iterations
    ''' 2 passes, and with 3 it fails. The name, id, enabled and end_date attributes must exist,
    ''' since nothing here catches the exception a missing one causes.
    ''' </summary>
    Private Function CanTaskExecute(ByRef NodeRef As XmlNode) As Boolean

        Dim lblnOK As Boolean = False

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CanTaskExecute", String.Format("[schedtask:{0}] Checking if Task Id: {1} can be executed.", NodeRef.Attributes("name").Value, NodeRef.Attributes("id").Value))
        'Check if the Scheduled Task hasn't passed any restrictions
        If CBool(NodeRef.Attributes("enabled").Value) AndAlso Long.Parse(NodeRef.Attributes("end_date").Value) >= Date.Now.Ticks Then

            If NodeRef.Attributes("iterations") Is Nothing Then
                lblnOK = True
            ElseIf NodeRef.Attributes("no_of_iterations") Is Nothing Then
                lblnOK = True
            ElseIf Integer.Parse(NodeRef.Attributes("iterations").Value) = 0 OrElse Integer.Parse(NodeRef.Attributes("no_of_iterations").Value) < Integer.Parse(NodeRef.Attributes("iterations").Value) Then
                lblnOK = True
            End If

        End If

        Return lblnOK
    End Function

    ''' <summary>
    ''' Turns a scheduled-task node into a new TimedMethodCall bound to the object its entity child
    ''' names. Returns Nothing when the node is not enabled, when the entity cannot be resolved, or
    ''' when any parse or lookup throws (logged, not rethrown). The node must carry the date,
    ''' interval, credential, last_run_date, id and execute_now attributes and an entity element
    ''' with a method child.
    ''' </summary>
    Private Function CreateTimedMethodCall(ByVal Node As XmlNode) As Scheduler.TimedMethodCall

        Dim llngEndDate As Long = 0L
        Dim llngStartDate As Long = 0L
        Dim llngLastExecuted As Long = 0L
        Dim lintInterval As Integer = 0
        Dim lenumScheduledTaskInterval As ScheduledTaskIntervalEnum
        Dim lstrCredentials As String = String.Empty

        Dim lstrEntityKey As String = String.Empty
        Dim lobjEntity As Object = Nothing

        Dim lintIteration As Integer = 0
        Dim lintIterations As Integer = 0

        Dim xmlNodeMethod As XmlNode = Nothing
        Dim xmlNodeParameter As XmlNode
        Dim xmlNodesParameters As XmlNodeList = Nothing

        Dim oTimedMethodCall As Scheduler.TimedMethodCall = Nothing

        Dim oResult As Result = Nothing
        Dim objServer As Server
        Dim objDomain As Domain

        Dim oNodeEntity As XmlNode = Nothing
        Dim lstrNodeEntityName As String = String.Empty


        Try
            'Check if the Scheduled Task hasn't passed any restrictions
            If String.Compare(Node.Attributes("enabled").Value, Boolean.TrueString, True) = 0 Then

                oNodeEntity = Node.SelectSingleNode("./entity")
                lstrNodeEntityName = oNodeEntity.Attributes("name").Value

                'Get the method information
                llngStartDate = Long.Parse(Node.Attributes("start_date").Value)
                llngEndDate = Long.Parse(Node.Attributes("end_date").Value)
                lintInterval = Integer.Parse(Node.Attributes("interval").Value)
                lenumScheduledTaskInterval = CType(CByte(Node.Attributes("interval_type").Value), ScheduledTaskIntervalEnum)

                ' Packs the three credential attributes into one string separated by ¬, in the
                ' order user name, account name, password. UpdateTimedMethodCall builds the same
                ' form, and UpdateScheduledTask reads Credentials back by index 0, 1, 2 in that
                ' order.
                lstrCredentials = Node.Attributes("user_name").Value & "¬" & _
                                  Node.Attributes("account_name").Value & "¬" & _
                                  Node.Attributes("password").Value

                ' An empty last_run_date leaves llngLastExecuted at 0, for a task never run. A
                ' missing attribute would throw and be caught below.
                If Node.Attributes("last_run_date").Value <> String.Empty Then
                    llngLastExecuted = Long.Parse(Node.Attributes("last_run_date").Value)
                End If

                ' The key is optional in the XML, but server and domain parse it as Integer, so
                ' for those entities a missing key leaves an empty string and the parse throws
                ' into the catch.
                If Not oNodeEntity.Attributes("key") Is Nothing Then
                    lstrEntityKey = oNodeEntity.Attributes("key").Value
                End If

                'Get the entity
                Select Case lstrNodeEntityName.ToLower()
                    Case "server"
                        objServer = Nothing
                        oResult = ServerEngine.GetServer(Integer.Parse(lstrEntityKey), objServer)
                        If oResult.Status = ResponseStatus.Success Then
                            lobjEntity = objServer
                        End If
                    Case "system"
                        lobjEntity = New SystemSetting()
                    Case "domain"
                        objDomain = Nothing
                        oResult = DomainEngine.GetDomain(Integer.Parse(lstrEntityKey), objDomain)
                        If oResult.Status = ResponseStatus.Success Then
                            lobjEntity = objDomain
                        End If
                    Case "billing"
                        lobjEntity = SOLTAVIK.Helm.Core.Billing.BillingEngine.GetInstance()
                    Case "domainregistration"
                        lobjEntity = SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationEngine.GetInstance()
                    Case "overusage"
                        lobjEntity = PackageLimitEngine.GetInstance()
                End Select

                ' No entity means no call: the function falls through and returns Nothing with
                ' only a debug log line.
                If lobjEntity Is Nothing Then
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTimedMethodCall", String.Format("schedtask:Failed to find the Entity for {0}.", lstrNodeEntityName))
                Else

                    'Create the timed method call
                    xmlNodeMethod = oNodeEntity.SelectSingleNode("./method")
                    ' Absent iteration attributes leave 0, which RunScheduler reads as unlimited
                    ' iterations and zero runs so far.
                    If Not Node.Attributes("iterations") Is Nothing Then
                        lintIterations = Integer.Parse(Node.Attributes("iterations").Value)
                    End If
                    If Not Node.Attributes("no_of_iterations") Is Nothing Then
                        lintIteration = Integer.Parse(Node.Attributes("no_of_iterations").Value)
                    End If
                    ' execute_now goes through Boolean.Parse, which accepts only True or False
                    ' text in any case, unlike the CBool used on the same attribute in
                    ' UpdateTimedMethodCall.
                    oTimedMethodCall = New Scheduler.TimedMethodCall(Integer.Parse(Node.Attributes("id").Value), _
                                                               lstrCredentials, xmlNodeMethod.Attributes("name").Value, _
                                                               lobjEntity, llngStartDate, llngEndDate, _
                                                               lintInterval, lenumScheduledTaskInterval, _
                                                               llngLastExecuted, Boolean.Parse(Node.Attributes("execute_now").Value), _
                                                               lintIterations, lintIteration)
                    'Load parameters
                    xmlNodesParameters = xmlNodeMethod.SelectNodes("./parameters/parameter")
                    ' Each parameter's value is the text of its first child node. A parameter
                    ' element with no child has FirstChild Nothing, which throws and makes the
                    ' whole result Nothing.
                    For Each xmlNodeParameter In xmlNodesParameters
                        oTimedMethodCall.AddParameter(xmlNodeParameter.Attributes("name").Value, xmlNodeParameter.FirstChild.Value)
                    Next
                End If
            End If
            ' Logged even when the task was disabled or its entity was missing.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTimedMethodCall", String.Format("schedtask:Created parameters for Entity {0}.", lstrNodeEntityName))

        Catch ex As Exception
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTimedMethodCall", String.Format("schedtask:The exception {0} occurred while attempting to create the Timed Method Call.", ex.Message))
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTimedMethodCall", String.Format("schedtask:The exception {0} occurred while attempting to create the Timed Method Call.", ex.Message))
            oTimedMethodCall = Nothing
        End Try

        Return oTimedMethodCall
    End Function

    ''' <summary>
    ''' Writes a call's current state back into its task node, the reverse of UpdateTimedMethodCall.
    ''' Credentials must hold at least three entries, and the node needs the
    ''' entity/method/parameters path. Neither is checked here, so failures propagate to the caller.
    ''' </summary>
    Private Sub UpdateScheduledTask(ByRef NodeRef As XmlNode, ByRef TimedMethodCallRef As Scheduler.TimedMethodCall)

        Dim lastrCredentials() As String = TimedMethodCallRef.Credentials

        Dim lnodeParameters As XmlNode = Nothing
        Dim lelemParameter As XmlElement = Nothing

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:Updating Scheduled Task from Scheduled Method {0}.", TimedMethodCallRef.Id))

        NodeRef.Attributes("user_name").Value = lastrCredentials(0)
        NodeRef.Attributes("account_name").Value = lastrCredentials(1)
        NodeRef.Attributes("password").Value = lastrCredentials(2)
        NodeRef.Attributes("start_date").Value = TimedMethodCallRef.StartDate.Ticks.ToString()
        NodeRef.Attributes("end_date").Value = TimedMethodCallRef.EndDate.Ticks.ToString()
        NodeRef.Attributes("interval").Value = TimedMethodCallRef.Interval.ToString()
        ' Dates are stored as raw tick counts and the interval type as its byte value, the forms
        ' that CreateTimedMethodCall and UpdateTimedMethodCall parse.
        NodeRef.Attributes("interval_type").Value = Convert.ToString(CByte(TimedMethodCallRef.IntervalType))

        ' no_of_iterations may be absent from a node, so it is created on first write. The other
        ' attributes written here are assumed to exist.
        If NodeRef.Attributes("no_of_iterations") Is Nothing Then
            Dim lnodeIterations As XmlAttribute = NodeRef.OwnerDocument.CreateAttribute("no_of_iterations")
            lnodeIterations.Value = TimedMethodCallRef.IterationCount.ToString()
            NodeRef.Attributes.Append(lnodeIterations)
        Else
            NodeRef.Attributes("no_of_iterations").Value = TimedMethodCallRef.IterationCount.ToString()
        End If

        NodeRef.Attributes("enabled").Value = TimedMethodCallRef.IsEnabled.ToString()
        NodeRef.Attributes("execute_now").Value = TimedMethodCallRef.IsExecuteNow.ToString()

        lnodeParameters = NodeRef.SelectSingleNode("entity/method/parameters")
        ' RemoveAll clears both the child parameter elements and any attributes of the parameters
        ' element, so the list is rebuilt from the call alone and removed parameters do not
        ' survive.
        lnodeParameters.RemoveAll()
        ' Parameters with a Nothing value are dropped rather than written as empty elements, so
        ' they vanish from the node on the next round trip.
        For Each lpropParameter As ParameterProperty In TimedMethodCallRef.Parameters
            'Create a parameter element 
            If Not lpropParameter.Value Is Nothing Then
                lelemParameter = NodeRef.OwnerDocument.CreateElement("parameter")
                lelemParameter.SetAttribute("name", lpropParameter.Name)
                lelemParameter.InnerText = lpropParameter.Value
                lnodeParameters.AppendChild(lelemParameter)
            End If
        Next

        ' ParameterProperties go into the same parameters element with their names prefixed by
        ' #%PARAM%#, which keeps them apart from plain parameters of the same name.
        ' UpdateTimedMethodCall reads both kinds back together, prefix included.
        For Each lpropParameter As ParameterProperty In TimedMethodCallRef.ParameterProperties
            'Create a parameter element 
            lelemParameter = NodeRef.OwnerDocument.CreateElement("parameter")
            lelemParameter.SetAttribute("name", "#%PARAM%#" & lpropParameter.Name)
            lelemParameter.InnerText = lpropParameter.Value
            lnodeParameters.AppendChild(lelemParameter)
        Next

    End Sub

    ''' <summary>
    ''' Refreshes an existing call in place from its task node, so a call already held in
    ''' _scheduledTasks picks up node edits without being rebuilt. The entity and method name are
    ''' not touched.
    ''' </summary>
    Private Sub UpdateTimedMethodCall(ByRef TimedMethodRef As Scheduler.TimedMethodCall, ByRef NodeRef As XmlNode)

        Dim lnodeParameter As XmlNode
        Dim lcolParameters As New ParameterPropertyCollection()

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateTimedMethodCall", String.Format("[schedtask:{0} Updating Scheduled Method {1}.", TimedMethodRef.Name, TimedMethodRef.Id))

        TimedMethodRef.SetCredentials(NodeRef.Attributes("user_name").Value + "¬" + NodeRef.Attributes("account_name").Value + "¬" + NodeRef.Attributes("password").Value)
        ' Ticks are taken as stored and labelled Utc with no time-zone conversion. RunScheduler
        ' labels the current local clock the same way, so its comparisons are between raw tick
        ' counts.
        TimedMethodRef.StartDate = New Date(Long.Parse(NodeRef.Attributes("start_date").Value), DateTimeKind.Utc)
        TimedMethodRef.EndDate = New Date(Long.Parse(NodeRef.Attributes("end_date").Value), DateTimeKind.Utc)
        TimedMethodRef.Interval = Integer.Parse(NodeRef.Attributes("interval").Value)
        TimedMethodRef.IntervalType = CType(CByte(NodeRef.Attributes("interval_type").Value), ScheduledTaskIntervalEnum)
        ' The success attribute holds a StatusReturned value as a byte. Only Aborted sets
        ' IsAborted, which makes RunScheduler skip the task.
        TimedMethodRef.IsAborted = (CByte(NodeRef.Attributes("success").Value) = StatusReturned.Aborted)

        ' Missing iteration attributes reset both counts to 0, which RunScheduler treats as no
        ' iteration limit.
        If NodeRef.Attributes("iterations") Is Nothing Then
            TimedMethodRef.Iterations = 0
        Else
            TimedMethodRef.Iterations = Integer.Parse(NodeRef.Attributes("iterations").Value)
        End If
        If NodeRef.Attributes("no_of_iterations") Is Nothing Then
            TimedMethodRef.IterationCount = 0
        Else
            TimedMethodRef.IterationCount = Integer.Parse(NodeRef.Attributes("no_of_iterations").Value)
        End If
        TimedMethodRef.IsEnabled = CBool(NodeRef.Attributes("enabled").Value)
        TimedMethodRef.IsExecuteNow = CBool(NodeRef.Attributes("execute_now").Value)

        'Load parameters
        For Each lnodeParameter In NodeRef.SelectNodes("entity/method/parameters/parameter")
            ' Every parameter element is loaded with its stored name, including the #%PARAM%#
            ' prefixed ones that UpdateScheduledTask writes, and all of them go to SetParameters
            ' as one collection.
            lcolParameters.Add(New ParameterProperty(lnodeParameter.Attributes("name").Value, lnodeParameter.InnerText))
        Next

        TimedMethodRef.SetParameters(lcolParameters)

    End Sub

    ''' <summary>
    ''' Polls _scheduledTasks until every task has been handled once in this run, or until
    ''' _isAborting is set. larlTasksExecuted records the Ids of tasks that were started, found
    ''' running, aborted, expired, exhausted or deleted, and those are skipped on later passes.
    ''' Tasks not yet due stay unhandled and are rechecked on the next pass. The ManualResetEvent is
    ''' registered in _activeWaitHandlers for the whole run and is removed even after an exception,
    ''' since the catch sits inside.
    ''' </summary>
    Private Sub RunScheduler()

        Dim lstrLogFileName As String = String.Empty
        Dim lfilinfLogFile As FileInfo = Nothing
        Dim llngCurrentDate As Date
        Dim ldatExecutionDate As Date
        Dim lblnStopRunning As Boolean = False
        Dim lthrdTask As Thread = Nothing
        Dim loSchedTaskExecuted As Scheduler.TimedMethodCall = Nothing
        Dim larlTasksExecuted As New List(Of Integer)
        Dim lintIndex As Integer = 0
        Dim lnewEventWaitHandle As New ManualResetEvent(False)


        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", "schedtask:Starting scheduler.")

        'Add the wait handle to the active wait handlers collection
        _activeWaitHandlers.Add(lnewEventWaitHandle)

        ' With no tasks the scheduler finishes at once, after registering and removing its wait
        ' handle.
        If _scheduledTasks.Count = 0 Then
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", "schedtask:No executed Scheduled Task exist.")
        Else
            Try
                Do
                    ' Walks the list by index, so each pass sees tasks in list order. The index is
                    ' reset to 0 between passes.
                    Do While lintIndex < _scheduledTasks.Count

                        loSchedTaskExecuted = _scheduledTasks.Item(lintIndex)

                        'Check if the there are tasks which did not executed.
                        If Not larlTasksExecuted.Contains(loSchedTaskExecuted.Id) Then

                            ' An aborted task is logged and marked as handled without being
                            ' started.
                            If loSchedTaskExecuted.IsAborted Then
                                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("The Scheduled Task Id {0} has been aborted.", loSchedTaskExecuted.Id))
                                larlTasksExecuted.Add(loSchedTaskExecuted.Id) 'Add the task as executed tasks.
                            ElseIf loSchedTaskExecuted.IsExecuting Then
                                larlTasksExecuted.Add(loSchedTaskExecuted.Id)
                                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("[schedtask:{1}] Task Id {0} is running now .", loSchedTaskExecuted.Id, loSchedTaskExecuted.Name))
                            Else
                                ' Each task's XML file lives at ScheduledTasksLocation\<Id>.xml.
                                ' If it is gone, the task is treated as deleted and handled
                                ' without running.
                                lstrLogFileName = String.Format("{0}\{1}.xml", ScheduledTasksLocation, loSchedTaskExecuted.Id)
                                lfilinfLogFile = New FileInfo(lstrLogFileName)
                                If lfilinfLogFile.Exists Then

                                    llngCurrentDate = Date.Now
                                    ' Keeps the local clock's ticks but marks them Utc, matching
                                    ' how UpdateTimedMethodCall builds StartDate and EndDate from
                                    ' stored ticks.
                                    ldatExecutionDate = New Date(llngCurrentDate.Ticks, DateTimeKind.Utc)

                                    ' Same limit rule as CanTaskExecute: Iterations 0 means
                                    ' unlimited, otherwise IterationCount must be below it. For
                                    ' example, with Iterations 5 the task runs while
                                    ' IterationCount is 0 to 4.
                                    If loSchedTaskExecuted.IsEnabled AndAlso (loSchedTaskExecuted.Iterations = 0 OrElse loSchedTaskExecuted.IterationCount < loSchedTaskExecuted.Iterations) Then

                                        ' A task whose end date has passed is not started, but
                                        ' it is marked as handled.
                                        If loSchedTaskExecuted.EndDate.Ticks >= ldatExecutionDate.Ticks Then

                                            ' IsExecuteNow bypasses the schedule. Otherwise the
                                            ' task is due once the rounded current time reaches
                                            ' the rounded NextRunDate, so both sides use
                                            ' RoundDate's precision.
                                            If loSchedTaskExecuted.IsExecuteNow OrElse (RoundDate(ldatExecutionDate).Ticks >= RoundDate(loSchedTaskExecuted.NextRunDate).Ticks) Then

                                                lthrdTask = New Thread(AddressOf ExecuteTask)
                                                lthrdTask.Name = String.Format("Scheduled Task [{0}|{1}]", loSchedTaskExecuted.Id, loSchedTaskExecuted.Name)
                                                ' The Id is recorded before Start, so the task
                                                ' counts as handled even though ExecuteTask runs on
                                                ' its own thread. The thread is not joined and may
                                                ' still be running when this method returns.
                                                larlTasksExecuted.Add(loSchedTaskExecuted.Id) 'Add the task as executed tasks.
                                                lthrdTask.Start(loSchedTaskExecuted)

                                            Else
                                                If loSchedTaskExecuted.LastExecuted IsNot Nothing Then
                                                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("[schedtask:{1}] Task Id {0} is not due to be executed. Current Date: {2}, Next Run Date: {3}..", loSchedTaskExecuted.Id, loSchedTaskExecuted.Name, RoundDate(ldatExecutionDate), RoundDate(loSchedTaskExecuted.NextRunDate)))
                                                Else
                                                    ' For a task never run, the log shows the remainder
                                                    ' of the rounded time since StartDate divided by
                                                    ' NextInterval, for diagnosis only.
                                                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("[schedtask:{0}]  is not due to be executed. Remainder = {1}, Next Run Date: {2}.", _
                                                                                                                       loSchedTaskExecuted.Name, _
                                                                                                                       Decimal.Remainder(New Decimal(RoundDate(ldatExecutionDate).Ticks - RoundDate(loSchedTaskExecuted.StartDate).Ticks), New Decimal(loSchedTaskExecuted.NextInterval)), _
                                                                                                                       RoundDate(loSchedTaskExecuted.NextRunDate)))
                                                End If
                                                ' Each not-due task pauses the whole loop for 10
                                                ' seconds, so a pass over N not-due tasks takes at
                                                ' least 10 times N seconds. This sleep is the
                                                ' scheduler's only polling delay.
                                                System.Threading.Thread.Sleep(10000)
                                            End If
                                        Else
                                            ' Past its end date: the task is marked handled and
                                            ' never started.
                                            larlTasksExecuted.Add(loSchedTaskExecuted.Id) 'Add the task as executed tasks.
                                        End If
                                    Else
                                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("[schedtask:{0}]  cannot execute [Enabled: {1}, Iterations: {2}, Iteration Count: {3}].", lfilinfLogFile.FullName, loSchedTaskExecuted.IsEnabled, loSchedTaskExecuted.Iterations, loSchedTaskExecuted.IterationCount))
                                        larlTasksExecuted.Add(loSchedTaskExecuted.Id) 'Add the task as executed tasks.
                                    End If
                                Else
                                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("[schedtask:{1}]  has been deleted. Info {0}", lfilinfLogFile.FullName, loSchedTaskExecuted.Name))
                                    larlTasksExecuted.Add(loSchedTaskExecuted.Id) 'Add the task as executed tasks.
                                End If
                            End If

                            ' Checked only after a task not yet handled. Exit Do leaves just the
                            ' inner loop, and the outer loop then sees _isAborting and stops.
                            If _isAborting Then
                                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("[schedtask:{1}]  has been deleted. Info {0}", lfilinfLogFile.FullName, loSchedTaskExecuted.Name))
                                Exit Do
                            End If

                        End If

                        lintIndex += 1
                    Loop

                    If _isAborting Then
                        lblnStopRunning = True
                    Else
                        lintIndex = 0
                        ' The run ends when the count of handled Ids reaches the task count, which
                        ' is read afresh each pass. A single not-due task keeps the loop polling
                        ' until it becomes due or its end date passes.
                        lblnStopRunning = (larlTasksExecuted.Count >= _scheduledTasks.Count)
                    End If
                Loop While Not lblnStopRunning


            Catch ex As Exception
                ' Any exception ends the whole run, not only the current task. Tasks already
                ' started keep running on their own threads.
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("schedtask: The exception {0} occurred while running the Task Scheduler.", ex.Message))
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", String.Format("[schedtask:{1}] The exception {0} occurred while running the Task Scheduler.", ex.Message, loSchedTaskExecuted.Name))
            End Try
        End If

        'Remove the active event wait handler
        _activeWaitHandlers.Remove(lnewEventWaitHandle)

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RunScheduler", "schedtask: Scheduler finished.")
    End Sub

#End Region

#End Region

End Class
