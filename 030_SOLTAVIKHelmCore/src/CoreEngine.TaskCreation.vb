Imports System.Configuration.ConfigurationManager
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Scheduler
Imports SOLTAVIK.Helm.Core.Security
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Notification
Imports SOLTAVIK.Registry

Partial Public NotInheritable Class CoreEngine

#Region "   Declarations    "

#End Region

#Region "   Abort           "
    ''' <summary>
    ''' Sets _isAborting, then waits at most five seconds for every handle in _activeWaitHandlers,
    ''' which ExecuteTask adds for each run and removes when the run ends. The result of WaitAll is
    ''' not checked, so tasks still running after the timeout are handled the same as finished ones.
    ''' Each node in ScheduledTasks whose success attribute still equals InProgress is then set to
    ''' Aborted and written back to its own file. Each write has its own Try, so one failed write
    ''' does not stop the rest.
    ''' </summary>
    Public Sub Abort()

        ' These three are declared outside the loop and reused for every task. The Finally sets
        ' the writer and stream back to Nothing, so a later iteration that fails before opening
        ' its own file does not close the previous ones a second time.
        Dim documentToUpdate As FileInfo = Nothing
        Dim docStream As Stream = Nothing
        Dim xDoc As XmlWriter = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Abort", "schedtask:Attempting to abort all executing proceses...")

        'Indicate that we are aborting.
        _isAborting = True

        'Try to join all the active scheduled tasks.
        If _activeWaitHandlers.Count <> 0 Then Threading.WaitHandle.WaitAll(_activeWaitHandlers.ToArray(), TimeSpan.FromSeconds(5), False)

        'All tasks still in progress should be flagged as aborted.
        Dim tasks As XmlNodeList = ScheduledTasks.SelectNodes(String.Format("scheduled_tasks/scheduled_task[@success='{0}']", CStr(OperationOutcomeEnum.InProgress)))

        'Make sure there are items
        If tasks.Count <> 0 Then

            'Create Xml writer settings.
            Dim xws As New XmlWriterSettings()
            ' With CloseOutput False, closing the XmlWriter leaves the FileStream open, which is
            ' why the Finally closes docStream separately after the writer.
            xws.CloseOutput = False
            xws.Encoding = System.Text.Encoding.UTF8
            xws.Indent = True
            xws.OmitXmlDeclaration = False

            'Loop through each Scheduled Task and mark it as aborted.
            For Each task As XmlNode In tasks
                ' The attribute is changed on the in-memory node first, so ScheduledTasks shows
                ' Aborted even if the file cannot be opened or written afterwards.
                Try

                    'Set the abort flag.
                    task.Attributes("success").Value = OperationOutcomeEnum.Aborted

                    'Find the scheduled task document
                    documentToUpdate = New FileInfo(String.Format("{0}/{1}.xml", ScheduledTasksLocation, task.Attributes("id").Value))

                    'Write the root element to the document.
                    docStream = documentToUpdate.Open(FileMode.Create, FileAccess.Write, FileShare.None)
                    ' The file was opened with FileMode.Create, so its old content is truncated.
                    ' It ends up holding only this node, preceded by an XML declaration because
                    ' OmitXmlDeclaration is False.
                    xDoc = XmlWriter.Create(docStream, xws)

                    ' Write the updated document to the file.
                    task.WriteTo(xDoc)
                Catch ex As Exception
                    ' Failures are only logged. Abort returns nothing, so a caller cannot tell
                    ' which task files were not rewritten.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Abort", String.Format("schedtask:The exception {0} occurred while attempting to abort a scheduled task.", ex.Message))
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Abort", String.Format("schedtask:The exception {0} occurred while attempting to abort a scheduled task.", ex.Message))

                Finally
                    ' The writer is flushed and closed before the stream, so buffered XML reaches
                    ' the stream while it is still open.
                    If xDoc IsNot Nothing Then
                        xDoc.Flush()
                        xDoc.Close()
                        xDoc = Nothing
                    End If
                    If docStream IsNot Nothing Then
                        docStream.Flush()
                        docStream.Close()
                        docStream.Dispose()
                        docStream = Nothing
                    End If
                End Try
            Next
        End If
    End Sub
#End Region

#Region "   CreateScheduledTask     "
    ''' <summary>
    ''' Checks demo status, the CreateScheduledTask permission, name uniqueness in ScheduledTasks
    ''' and the date range. It then writes a new file named after the id and records the id with its
    ''' owners through SetScheduledTaskOwner. Every outcome is reported in the returned Result, and
    ''' exceptions raised while writing become an Error response with the stack trace in
    ''' AdvancedErrors.
    ''' </summary>
    Public Function CreateScheduledTask(ByVal Name As String, _
                                        ByVal StartDate As Int64, _
                                        ByVal EndDate As Int64, _
                                        ByVal Interval As Int32, _
                                        ByVal IntervalType As ScheduledTaskIntervalEnum, _
                                        ByVal Iterations As Integer, _
                                        ByVal Entity As String, _
                                        ByVal Key As String, _
                                        ByVal Method As String, _
                                        ByVal Enabled As Boolean, _
                                        ByVal Parameters As ParameterPropertyCollection) As Response.Result

        Dim result As New Result
        Dim documentToCreate As FileInfo = Nothing
        Dim xDoc As XmlWriter = Nothing
        Dim documentStream As FileStream = Nothing
        ' The same number becomes the file name, the id attribute, and the value that
        ' SetScheduledTaskOwner adds to the owners' scheduledtasks lists.
        Dim Id As Integer = CoreEngine.NextTaskId
        Dim xws As XmlWriterSettings = Nothing
        Dim setOwnerResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", String.Format("schedtask:Attempting to create scheduled task {0}.", Name))

        'If the current login is a demo login, prevent the new scheduled task being created.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", "schedtask:The current Login is for Demonstration only. A Scheduled Task cannot be created.")
            ' A demo login is turned away before the permission check, so nothing is read or
            ' written.
            result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.AccessDenied, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return result
        End If

        'Verify they have the permission for CreateScheduledTask
        If PermissionEngine.GetInstance.CheckPermission("CreateScheduledTask") Then


            'Note scheduled tasks are not limited to accounts.

            'Check whether a scheduled task already exists with that name.
            Dim tasks As XmlNodeList = ScheduledTasks.SelectNodes(String.Format("scheduled_tasks/scheduled_task[@name='{0}']", Name.Replace("'"c, """"c)))
            ' Any existing node in ScheduledTasks with the same name attribute stops the creation
            ' with DuplicateResource.
            If tasks.Count = 0 Then

                ' EndDate must be at least one interval after StartDate, where the interval is the
                ' span GetNextInterval returns with zero as its second argument. For example, with
                ' StartDate 1000 and a returned span of 600, an EndDate of 1599 fails with
                ' DateRangeInvalid and 1600 passes.
                If EndDate < StartDate + TimedMethodCall.GetNextInterval(StartDate, 0, Interval, IntervalType) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", "Start & End Dates are invalid.")
                    result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.DateRangeInvalid, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Else

                    'Does the document exist already.  If so exit as another scheduled task with the same name exists.
                    documentToCreate = New FileInfo(String.Format("{0}/{1}.xml", ScheduledTasksLocation, Id))
                    ' The folder under ScheduledTasksLocation is created on first use, so opening
                    ' the file cannot fail because the directory is missing.
                    If Not documentToCreate.Directory.Exists Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", String.Format("schedtask:Attempting to create directory {0}.", documentToCreate.Directory.FullName))
                        documentToCreate.Directory.Create()
                    End If
                    ' A file already present under this id is also reported as DuplicateResource.
                    ' The method returns before anything is opened, so the existing file is left
                    ' untouched.
                    If documentToCreate.Exists Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", String.Format("schedtask:Unable to create Scheduled Task {0} as a Task of this name already exists.", Name))
                        result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.DuplicateResource, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", Name))
                        Return result
                    End If

                    'Write the root element to the document.
                    documentStream = documentToCreate.Open(FileMode.Create, FileAccess.Write, FileShare.None)

                    'Create Xml writer settings.
                    xws = New XmlWriterSettings()
                    ' CloseOutput False keeps documentStream open after the writer closes. The
                    ' Finally closes the writer first and then the stream.
                    xws.CloseOutput = False
                    xws.Encoding = System.Text.Encoding.UTF8
                    xws.Indent = True
                    xws.OmitXmlDeclaration = False

                    'Write the root element to the document.
                    xDoc = XmlWriter.Create(documentStream, xws)

                    ' The stream and writer are created before this Try, so an exception while
                    ' opening them is not caught here and leaves the method.
                    Try
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", "schedtask:Attempting to create scheduled_task node.")
                        xDoc.WriteStartElement("scheduled_task")
                        xDoc.WriteAttributeString("id", Id.ToString)
                        xDoc.WriteAttributeString("name", Name)
                        ' UpdateScheduledTask rewrites these three credential attributes from the
                        ' current login on every update, so they always reflect the latest login
                        ' that created or updated the task.
                        xDoc.WriteAttributeString("account_name", SymmetricEncryptionLib.Encrypt(SystemSetting.CurrentLogin.ParentAccount.Name))
                        xDoc.WriteAttributeString("user_name", SymmetricEncryptionLib.Encrypt(SystemSetting.CurrentLogin.Name))
                        xDoc.WriteAttributeString("password", SystemSetting.CurrentLogin.Password)
                        xDoc.WriteAttributeString("start_date", StartDate.ToString)
                        xDoc.WriteAttributeString("end_date", EndDate.ToString)
                        xDoc.WriteAttributeString("interval", Interval.ToString)
                        xDoc.WriteAttributeString("interval_type", Convert.ToString(IntervalType))
                        xDoc.WriteAttributeString("iterations", Iterations.ToString)
                        ' no_of_iterations starts at 0. ExecuteTask raises it after each run and
                        ' sets enabled to False once it reaches a non-zero iterations value, so an
                        ' iterations value of 0 means no limit.
                        xDoc.WriteAttributeString("no_of_iterations", "0")
                        xDoc.WriteAttributeString("enabled", Enabled.ToString)
                        ' The initial outcome is Past rather than InProgress, so neither Abort nor
                        ' the running-task check in UpdateScheduledTask treats a new task as
                        ' running.
                        xDoc.WriteAttributeString("success", OperationOutcomeEnum.Past)
                        xDoc.WriteAttributeString("last_run_date", String.Empty)
                        ' next_run_date starts equal to StartDate. last_run_date stays empty until
                        ' ExecuteTask records the first run.
                        xDoc.WriteAttributeString("next_run_date", StartDate.ToString)
                        xDoc.WriteAttributeString("execute_now", Boolean.FalseString)
                        xDoc.WriteStartElement("entity")
                        xDoc.WriteAttributeString("name", Entity)
                        xDoc.WriteAttributeString("key", Key)
                        xDoc.WriteStartElement("method")
                        xDoc.WriteAttributeString("name", Method)
                        xDoc.WriteStartElement("parameters")
                        ' Each parameter becomes a parameter element, with its name as an
                        ' attribute and its value as text, in the collection's order. A Nothing
                        ' collection makes the loop throw, and the Catch turns that into an Error
                        ' response.
                        For Each param As ParameterProperty In Parameters
                            xDoc.WriteStartElement("parameter")
                            xDoc.WriteAttributeString("name", param.Name)
                            xDoc.WriteString(param.Value)
                            xDoc.WriteEndElement()
                        Next
                        ' The four closing calls end, in order, parameters, method, entity and
                        ' scheduled_task.
                        xDoc.WriteEndElement()
                        xDoc.WriteEndElement()
                        xDoc.WriteEndElement()
                        xDoc.WriteEndElement()

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", String.Format("schedtask:Attempting to save scheduled task document {0}.", documentToCreate.FullName))

                        'Add this Scheduled Task Id to the list of Scheduled Tasks they can interact with.
                        setOwnerResult = SetScheduledTaskOwner(Id, Entity, Key)
                        ' A failed owner update is attached as a child, but the response set next
                        ' is still Success with Created, because the task document is kept either
                        ' way.
                        If setOwnerResult.Status = ResponseStatus.Failure Then
                            result.AppendChild(setOwnerResult)
                        End If
                        result.SetResponse(ResponseStatus.Success, ResponseEnumeration.Created, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", Name))
                    Catch ex As Exception
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", String.Format("schedtask:The exception {0} occurred while attempting to create a scheduled task.", ex.Message))
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", String.Format("schedtask:The exception {0} occurred while attempting to create a scheduled task.", ex.Message))
                        ' The Finally still closes the file, so whatever had been written before
                        ' the exception remains in it.
                        result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a scheduled task: {0}.", ex.StackTrace)
                    Finally
                        ' The writer is flushed and closed before the stream because CloseOutput
                        ' is False.
                        xDoc.Flush()
                        xDoc.Close()
                        documentStream.Close()
                        documentStream.Dispose()
                    End Try
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", String.Format("schedtask:A Scheduled Task of name {0} already exists.", Name))
                result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.DuplicateResource, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", Name))
            End If

        Else
            ' A missing permission is reported as Error with the SecurityError category, which
            ' differs from the AccessDenied response given to demo logins.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateScheduledTask", String.Format("schedtask:The Account Id: {0} has insufficient permissions to create a Scheduled Task.", SystemSetting.CurrentLogin.AccountId))
            result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return result

    End Function

#Region " ..... Scheduled Task Owner ..... "
    ''' <summary>
    ''' Records TaskId in a ¬-separated scheduledtasks property on the owning domain or server,
    ''' chosen by a case-insensitive match on Entity. It then always does the same on the current
    ''' login; any other Entity value updates only the login. Failures are collected as children of
    ''' overallResult, and its AllStatus decides between ScheduledTaskCreate and
    ''' ScheduledTaskNotCreated.
    ''' </summary>
    Private Shared Function SetScheduledTaskOwner(ByVal TaskId As Integer, ByVal Entity As String, ByVal Key As String) As Result

        Dim overallResult As New Result
        Dim result As Result = Nothing
        Dim loginTaskProp As LoginProperty = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Attempting to set the Scheduled Task Owner (TaskId: {0}, Entity: {1}, Key: {2}.", TaskId, Entity, Key))

        'Domain Scheduled Tasks
        If String.Compare(Entity, "domain", True, CultureInfo.InvariantCulture) = 0 Then

            'Retrieve the domain that owns the scheduled task
            Dim ownerDomain As Domain = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Attempting to assign the scheduled task {0} to the Domain.", TaskId))
            ' Key must parse as an integer. Otherwise Integer.Parse throws out of this method into
            ' the caller's Catch.
            result = DomainEngine.GetDomain(Integer.Parse(Key), ownerDomain)
            If result.Status = ResponseStatus.Success AndAlso (Not ownerDomain Is Nothing) Then

                Dim domainTaskProp As OnlineServiceProperty = ownerDomain.GetProperty("scheduledtasks")
                ' If the property does not exist yet, a new String-typed one is created holding
                ' just this id, for example "42".
                If (domainTaskProp Is Nothing) Then
                    result = ownerDomain.SetProperty("scheduledtasks", DataTypeEnum.String, TaskId.ToString())
                    If result.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Successfully set the Scheduled Tasks for Online Service Id {0} to {1}.", ownerDomain.OnlineServiceId, TaskId))
                    End If
                ElseIf Array.IndexOf(domainTaskProp.Value.Split("¬".ToCharArray(), StringSplitOptions.RemoveEmptyEntries), TaskId.ToString) = -1 Then
                    ' The id is appended only when the split list does not already contain it, so
                    ' calling this again for the same task changes nothing. For example, "3¬7"
                    ' with TaskId 9 becomes "3¬7¬9".
                    domainTaskProp.Value &= String.Format("¬{0}", TaskId)
                    result = domainTaskProp.Save()
                    If result.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Successfully set the Scheduled Tasks for Online Service Id {0} to {1}.", ownerDomain.OnlineServiceId, domainTaskProp.Value))
                    End If
                End If
                ' When the id is already listed, result still holds the successful GetDomain
                ' result, so no failure is added.
                If Not result Is Nothing AndAlso result.Status = ResponseStatus.Failure Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Failed to set the Scheduled Tasks for the Domain {0}.", ownerDomain.Name))
                    overallResult.AppendChild(result)
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Failed to retrieve the Domain Id {0}.", Key))
                ' The lookup failure, or a Nothing domain, is attached as a child, but the login
                ' below is still updated.
                overallResult.AppendChild(result)
            End If

        'Server Scheduled Tasks
        ElseIf String.Compare(Entity, "server", True, CultureInfo.InvariantCulture) = 0 Then
            Dim ownerServer As Server = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Attempting to assign the scheduled task {0} to the Server.", TaskId))
            result = ServerEngine.GetServer(Integer.Parse(Key), ownerServer)
            If result.Status = ResponseStatus.Success AndAlso (Not ownerServer Is Nothing) Then

                Dim serverTaskProp As ServerProperty = ownerServer.GetProperty("scheduledtasks")
                If (serverTaskProp Is Nothing) Then
                    result = ownerServer.SetProperty("scheduledtasks", DataTypeEnum.String, TaskId.ToString())
                    If result.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Successfully set the Scheduled Tasks for Server Id {0} to {1}.", ownerServer.ServerId, TaskId))
                    End If
                    ' In the server branch, a failed SetProperty is attached right here. The later
                    ' check only covers the Save path.
                    If result.Status = ResponseStatus.Failure Then overallResult.AppendChild(result)
                Else
                    If Array.IndexOf(serverTaskProp.Value.Split("¬".ToCharArray(), StringSplitOptions.RemoveEmptyEntries), TaskId.ToString) = -1 Then
                        serverTaskProp.Value &= String.Format("¬{0}", TaskId)
                        result = serverTaskProp.Save()
                        If result.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Successfully set the Scheduled Tasks for Server Id {0} to {1}.", ownerServer.ServerId, serverTaskProp.Value))
                        End If
                    End If
                    ' As in the domain branch, an id that is already listed leaves result as the
                    ' successful lookup, so nothing is attached.
                    If Not result Is Nothing AndAlso result.Status = ResponseStatus.Failure Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Failed to set the Scheduled Tasks for the Server Id {0}.", ownerServer.ServerId))
                        overallResult.AppendChild(result)
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Failed to retrieve the Server {0}.", Key))
                overallResult.AppendChild(result)
            End If
        End If

        ' The login's list is updated whatever the Entity was, so each login that creates or
        ' updates a task gets its id.
        loginTaskProp = SystemSetting.CurrentLogin.GetProperty("scheduledtasks")
        If loginTaskProp Is Nothing Then
            result = SystemSetting.CurrentLogin.SetProperty("scheduledtasks", DataTypeEnum.String, TaskId.ToString)
            If result.Status = ResponseStatus.Failure Then overallResult.AppendChild(result)
        ElseIf Array.IndexOf(loginTaskProp.Value.Split("¬".ToCharArray(), StringSplitOptions.RemoveEmptyEntries), TaskId.ToString) = -1 Then
            loginTaskProp.Value &= String.Format("¬{0}", TaskId)
            result = loginTaskProp.Save()
            If result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Successfully set the Scheduled Tasks for Login Id {0} to {1}.", SystemSetting.CurrentLogin.LoginId, TaskId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Failed to set the Scheduled Tasks for the Login Id {0}.", SystemSetting.CurrentLogin.LoginId))
                overallResult.AppendChild(result)
            End If
        End If

        ' Callers attach this result only when its Status is Failure, so they never pass on the
        ' ScheduledTaskCreate code.
        If (overallResult.AllStatus = ResponseStatus.Success) Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Succesfully set the Scheduled Task Owner (TaskId: {0}, Entity: {1}, Key: {2}.", TaskId, Entity, Key))
            overallResult.SetResponse(ResponseStatus.Success, ResponseEnumeration.ScheduledTaskCreate, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetScheduledTaskOwner", String.Format("Failed to set the Scheduled Task Owner (TaskId: {0}, Entity: {1}, Key: {2}.", TaskId, Entity, Key))
            overallResult.SetResponse(ResponseStatus.Failure, ResponseEnumeration.ScheduledTaskNotCreated, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        End If

        Return overallResult
    End Function
#End Region

#Region "   UpdateScheduledTask     "
    ''' <summary>
    ''' Runs the three-argument overload on the shared instance with ResetExecuteCount False, so the
    ''' iteration count is kept.
    ''' </summary>
    Public Function UpdateScheduledTask(ByVal TaskId As Integer, ByVal ExecuteNow As Boolean) As Result
        Return CoreEngine.GetInstance.UpdateScheduledTask(TaskId, ExecuteNow, False)
    End Function

    ''' <summary>
    ''' Loads the task file and refuses the update while its success attribute equals InProgress. It
    ''' then optionally resets no_of_iterations, sets execute_now, refreshes the stored credentials
    ''' from the current login, saves, and re-registers the owners from the entity element. Dates,
    ''' schedule and parameters are not touched here.
    ''' </summary>
    Public Function UpdateScheduledTask(ByVal TaskId As Integer, ByVal ExecuteNow As Boolean, ByVal ResetExecuteCount As Boolean) As Result

        Dim result As New Result
        Dim documentToUpdate As FileInfo = Nothing
        Dim xdoc As XmlDocument = Nothing
        Dim setOwnerResult As Result = Nothing
        Dim ownerNode As XmlElement = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("Attempting to update scheduled task to execute now {0}.", TaskId))

        'If the current login is a demo login, prevent the scheduled task being updated.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", "The current Login is for Demonstration only. A Scheduled Task cannot be updated.")
            result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.AccessDenied, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return result
        End If

        'Verify they have the permission for UpdateScheduledTask
        If PermissionEngine.GetInstance.CheckPermission("UpdateScheduledTask") Then

            'Note scheduled tasks are not limited to accounts.

            'Find the scheduled task document
            documentToUpdate = New FileInfo(String.Format("{0}/{1}.xml", ScheduledTasksLocation, TaskId))
            ' The task is found by its file name alone. A missing file gives
            ' ScheduledTaskNotFound.
            If documentToUpdate.Exists Then
                Try

                    'Open the Scheduled Task document
                    xdoc = OpenDocument(documentToUpdate)

                    'If we try and update a scheduled task that is running then fail.
                    If Byte.Parse(xdoc.DocumentElement.Attributes("success").Value) = OperationOutcomeEnum.InProgress Then
                        ' The Return inside the Try leaves without saving, so a running task's
                        ' file is not changed.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("Unable to update the scheduled task document {0} as the scheduled task is currently running.", documentToUpdate.FullName))
                        result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.ScheduledTaskProgress, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", xdoc.DocumentElement.Attributes("name").Value))
                        Return result
                    End If

                    'Should the Scheduled Task iteration count be reset.
                    If ResetExecuteCount Then
                        ' Resetting no_of_iterations restarts the count that ExecuteTask compares
                        ' with iterations. The enabled attribute is left as it is.
                        xdoc.DocumentElement.Attributes("no_of_iterations").Value = "0"
                    End If

                    'Should the scheduled task be executed now.
                    If ExecuteNow Then
                        ' Only True is written, so passing False leaves any pending execute_now
                        ' request in place. ExecuteTask writes False after each run.
                        xdoc.DocumentElement.Attributes("execute_now").Value = ExecuteNow.ToString
                    End If

                    'if we are here then lets update the scheduled task options

                    'Store the login details again, in case the user has changed them since the scheduled task was added
                    xdoc.DocumentElement.Attributes("account_name").Value = SymmetricEncryptionLib.Encrypt(SystemSetting.CurrentLogin.ParentAccount.Name)
                    ' All three credential attributes are overwritten, so the task carries the
                    ' details of whoever updated it last.
                    xdoc.DocumentElement.Attributes("user_name").Value = SymmetricEncryptionLib.Encrypt(SystemSetting.CurrentLogin.Name)
                    xdoc.DocumentElement.Attributes("password").Value = SystemSetting.CurrentLogin.Password

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:Attempting to save scheduled task document {0}.", documentToUpdate.FullName))


                    'Save the document
                    SaveDocument(documentToUpdate, xdoc)

                    ' The entity element written by CreateScheduledTask supplies the owner type
                    ' and key. SetScheduledTaskOwner skips ids already listed, so repeating it on
                    ' each update adds no duplicates. If the element is missing, ownerNode is
                    ' Nothing and the call throws into the Catch after the document has already
                    ' been saved.
                    ownerNode = DirectCast(xdoc.DocumentElement.SelectSingleNode("entity"), XmlElement)
                    'Add this Scheduled Task Id to the list of Scheduled Tasks they can interact with.
                    setOwnerResult = SetScheduledTaskOwner(TaskId, ownerNode.GetAttribute("name"), ownerNode.GetAttribute("key"))
                    ' A failed owner update is attached as a child, while the response stays
                    ' Success with Updated.
                    If setOwnerResult.Status = ResponseStatus.Failure Then
                        result.AppendChild(setOwnerResult)
                    End If

                    result.SetResponse(ResponseStatus.Success, ResponseEnumeration.Updated, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", xdoc.DocumentElement.Attributes("name").Value))
                Catch ex As Exception
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:The exception {0} occurred while attempting to update a scheduled task.", ex.Message))
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:The exception {0} occurred while attempting to update a scheduled task.", ex.Message))
                    ' Any exception ends as Error with the stack trace in AdvancedErrors,
                    ' including a success attribute that Byte.Parse cannot read.
                    result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to update a scheduled task: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:The scheduled task id {0} could not be found.", TaskId))
                result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.ScheduledTaskNotFound, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtaskid={0}", TaskId))
            End If
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:The Account Id: {0} has insufficient permissions to update a Scheduled Task.", SystemSetting.CurrentLogin.AccountId))
            result.SetResponse(ResponseStatus.Failure, ResponseEnumeration.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return result

    End Function
#End Region

#End Region

End Class
