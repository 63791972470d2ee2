' Scheduled tasks are kept as one XML file per task id under ScheduledTasksLocation, and this part
' of CoreEngine edits, deletes, resets and runs those files. UpdateScheduledTask rewrites a task's
' schedule, credentials and parameters after demo, permission, name and date checks, then records
' the id in the current login's "scheduledtasks" property. DeleteScheduledTask removes the id from
' the owning online service's or server's "scheduledtasks" property through
' UpdateScheduledTaskList, then deletes the file. ExecuteTask marks the file Executing, runs the
' method, then writes back status, iteration counts, run dates and a capped result history. The
' "success" attribute is shared state: while it reads Executing, UpdateScheduledTask refuses
' edits, and ResetScheduledTasks sets it back to NotExecuted in each task file it can open.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Scheduler
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Threading
Imports System.Xml
Imports System.Text
Imports System.Globalization

Partial Public NotInheritable Class CoreEngine

#Region " Variable Declarations "

    'Variables that will contain the tasks being executed. These will be
    'used when the service stops.

#End Region

#Region " Methods "

    'FXCop note: This method cannot be static because it is a web-methods
    Public Function UpdateScheduledTask(ByVal TaskId As String, ByVal Name As String, ByVal StartDate As Long, ByVal EndDate As Long, ByVal Interval As Integer, ByVal IntervalType As ScheduledTaskIntervalEnum, ByVal Iterations As Integer, ByVal Key As String, ByVal Enabled As Boolean, ByVal Parameters As Base.ParameterPropertyCollection) As Result
        ' newResult is the single value returned at the end, and each branch below sets its
        ' response. Early branches such as demo or permission failures leave the task file and the
        ' login property untouched.
        Dim newResult As New Result
        Dim scheduledTaskFile As IO.FileInfo = Nothing
        Dim scheduledTaskDoc As XmlDocument = Nothing
        Dim scheduledTaskEntity As XmlNode = Nothing
        Dim scheduledTaskParams As XmlNode = Nothing
        Dim scheduledTaskParam As Base.ParameterProperty = Nothing
        Dim scheduledTaskElemParam As XmlElement = Nothing
        Dim scheduledTaskElemParamName As StringBuilder = Nothing
        Dim scheduledTaskAttrib As XmlAttribute = Nothing
        Dim currentLoginProperty As LoginProperty = Nothing
        Dim sResult As Result = Nothing
        Dim isDemo As Boolean
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:Attempting to update scheduled task {0}.", TaskId))

        ' The demo flag is read once from the singleton instance. A demo login gets error 5 and
        ' nothing else runs.
        isDemo = [GetInstance]().IsCurrentLoginDemo

        If isDemo = True Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", "schedtask:The current Login is for Demonstration only. A Scheduled Task cannot be updated.")
            newResult.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            'If the user has permissions to update then update it
            If PermissionEngine.GetInstance.CheckPermission("UpdateScheduledTask") = True Then
                'Check that the new name is not the same as any other Event.
                If ScheduledTasks.SelectNodes(String.Format("scheduled_tasks/scheduled_task[@name='{0}']", Name.Replace("'"c, """"c))).Count <= 1 Then
                    ' The end date must be at least one interval after the start.
                    ' GetNextInterval's result is added to StartDate before the comparison, so if
                    ' StartDate is 1000 and the computed interval is 600, any EndDate below 1600
                    ' is rejected with error 46. The name count just above allows one match
                    ' because that match may be the task being edited. The check at the ElseIf
                    ' below decides whether that match is this task.
                    If EndDate >= StartDate + TimedMethodCall.GetNextInterval(StartDate, 0, Interval, IntervalType) Then
                        ' The path is built from TaskId. IsInScheduledTasksLocation then checks
                        ' the resolved full path, so an id whose relative segments resolve outside
                        ' the folder is reported as not found (error 11) instead of being opened.
                        scheduledTaskFile = New IO.FileInfo(String.Format("{0}/{1}.xml", ScheduledTasksLocation, TaskId))

                        'Get the Scheduled Task XML document.
                        If scheduledTaskFile.Exists = True AndAlso IsInScheduledTasksLocation(scheduledTaskFile) Then
                            ' Opening, parsing, editing and saving all sit inside this Try. A
                            ' missing required attribute (indexing Attributes with an absent name
                            ' returns Nothing), a non-numeric "success" value, or a failed save
                            ' all end in error 1, with the stack trace in AdvancedErrors.
                            Try

                                scheduledTaskDoc = OpenDocument(scheduledTaskFile)

                                ' The document element is the scheduled_task element, and its
                                ' attributes hold the schedule, credentials and run state.
                                scheduledTaskEntity = scheduledTaskDoc.DocumentElement

                                'Check if the Scheduled Task is currently being executed. If it is then do not update it.
                                If Byte.Parse(scheduledTaskEntity.Attributes("success").Value) = ScheduledTaskStatusEnum.Executing Then
                                    ' Edits are refused while the task runs. ExecuteTask keeps its
                                    ' own in-memory copy of this document and saves it when the
                                    ' run ends, so any edit saved in between would be overwritten.
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:Unable to update the scheduled task document {0} as the scheduled task is currently running.", scheduledTaskFile.FullName))
                                    ' Error 48 reports the task's current stored name, not the
                                    ' requested new name.
                                    newResult.SetResponse(ResponseStatus.Error, 48, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", scheduledTaskDoc.DocumentElement.Attributes("name").Value))
                                ElseIf ScheduledTasks.SelectNodes(String.Format("scheduled_tasks/scheduled_task[@name='{0}']", Name.Replace("'"c, """"c))).Count = 1 AndAlso scheduledTaskEntity.Attributes("name").Value <> Name.Replace("'"c, """"c) Then
                                    ' This branch catches a rename onto another task's name.
                                    ' Suppose tasks "A" (this one) and "B" exist. Renaming this
                                    ' task to "B" gives count 1 and stored name "A" differs from
                                    ' "B", so error 44 follows. Keeping the name "A" also gives
                                    ' count 1, but the names match, so the update goes ahead. Both
                                    ' sides use the same quote replacement, so stored and compared
                                    ' names match.
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:A Scheduled Task of name {0} already exists.", Name))
                                    newResult.SetResponse(Response.ResponseStatus.Error, 44, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", Name))
                                Else
                                    'Set the new attribute values.
                                    scheduledTaskEntity.Attributes("name").Value = Name.Replace("'"c, """"c)
                                    ' The credentials are replaced with those of whoever performs
                                    ' the update. Account and user names are encrypted with
                                    ' SymmetricEncryptionLib, while the password is copied in the
                                    ' form the login object holds it.
                                    scheduledTaskEntity.Attributes("account_name").Value = SymmetricEncryptionLib.Encrypt(SystemSetting.CurrentLogin.ParentAccount.Name)
                                    scheduledTaskEntity.Attributes("user_name").Value = SymmetricEncryptionLib.Encrypt(SystemSetting.CurrentLogin.Name)
                                    scheduledTaskEntity.Attributes("password").Value = SystemSetting.CurrentLogin.Password
                                    scheduledTaskEntity.Attributes("start_date").Value = StartDate.ToString
                                    scheduledTaskEntity.Attributes("end_date").Value = EndDate.ToString
                                    scheduledTaskEntity.Attributes("interval").Value = Interval.ToString
                                    scheduledTaskEntity.Attributes("interval_type").Value = Convert.ToString(IntervalType)
                                    ' Some task files may lack an "iterations" attribute, so it is
                                    ' created here instead of assigned. Assigning through a
                                    ' missing attribute would throw, and the Catch would turn that
                                    ' into error 1.
                                    If scheduledTaskEntity.Attributes("iterations") Is Nothing Then
                                        scheduledTaskAttrib = scheduledTaskDoc.CreateAttribute("iterations")
                                        scheduledTaskAttrib.Value = Iterations.ToString
                                        scheduledTaskEntity.Attributes.Append(scheduledTaskAttrib)
                                    Else
                                        scheduledTaskEntity.Attributes("iterations").Value = Iterations.ToString
                                    End If
                                    scheduledTaskEntity.Attributes("enabled").Value = Enabled.ToString
                                    ' The edited schedule restarts from StartDate. execute_now is
                                    ' cleared and success goes back to NotExecuted, while
                                    ' no_of_iterations is left as it was.
                                    scheduledTaskEntity.Attributes("next_run_date").Value = StartDate.ToString
                                    scheduledTaskEntity.Attributes("execute_now").Value = Boolean.FalseString
                                    scheduledTaskEntity.Attributes("success").Value = ScheduledTaskStatusEnum.NotExecuted

                                    ' The entity's "key" is the id that DeleteScheduledTask later
                                    ' parses as a domain or server id, depending on the entity
                                    ' name.
                                    scheduledTaskEntity.SelectSingleNode("./entity").Attributes("key").Value = Key

                                    'Update the Scheduled Tasks Parameters.
                                    scheduledTaskParams = scheduledTaskEntity.SelectSingleNode("./entity/method/parameters")

                                    ' A Nothing collection leaves the stored parameters untouched.
                                    ' An empty collection clears every child of the parameters
                                    ' element, and RemoveAll also clears that element's own
                                    ' attributes.
                                    If Parameters Is Nothing = False Then
                                        If Parameters.Count = 0 Then
                                            'There are no parameters to remove any remaining parameter elements.
                                            scheduledTaskParams.RemoveAll()
                                        Else
                                            ' One builder is reused for each name lookup in the
                                            ' removal pass below and emptied at the end of each
                                            ' iteration.
                                            scheduledTaskElemParamName = New StringBuilder

                                            'First add the parameters.
                                            For Each scheduledTaskParam In Parameters
                                                'Get the Scheduled Task Parameter and set it.
                                                scheduledTaskElemParam = scheduledTaskParams.SelectSingleNode(String.Format("parameter[@name='{0}']", scheduledTaskParam.Name))
                                                'If the Scheduled Task Parameter Name does not exist then add it.
                                                If scheduledTaskElemParam Is Nothing Then
                                                    ' First pass: each supplied parameter either updates
                                                    ' the element with the same name or gets a new
                                                    ' parameter element appended, with the value stored
                                                    ' as inner text.
                                                    scheduledTaskElemParam = scheduledTaskDoc.CreateElement("parameter")
                                                    scheduledTaskElemParam.SetAttribute("name", scheduledTaskParam.Name)
                                                    scheduledTaskElemParam.InnerText = scheduledTaskParam.Value
                                                    scheduledTaskParams.AppendChild(scheduledTaskElemParam)
                                                Else
                                                    scheduledTaskElemParam.InnerText = scheduledTaskParam.Value
                                                End If
                                            Next scheduledTaskParam

                                            'Remove unused parameters.
                                            'There are existing parameters then find unused parameters and remove them.
                                            Dim existingParams As New System.Collections.Generic.List(Of XmlElement)
                                            ' The selected elements are copied into a list before
                                            ' any removal, so taking children out of
                                            ' scheduledTaskParams does not disturb the
                                            ' enumeration.
                                            For Each existingParam As XmlElement In scheduledTaskParams.SelectNodes("parameter")
                                                existingParams.Add(existingParam)
                                            Next existingParam
                                            ' Second pass: each stored element is looked up by
                                            ' name in Parameters, then removed if absent or given
                                            ' the supplied value if present. Example: stored a,b
                                            ' and supplied a,c. The first pass updates a and
                                            ' appends c, and this pass removes b, leaving a and c.
                                            For Each scheduledTaskElemParam In existingParams
                                                scheduledTaskElemParamName.Append(scheduledTaskElemParam.GetAttribute("name"))
                                                scheduledTaskParam = Parameters.Entry(scheduledTaskElemParamName.ToString)

                                                'If the Scheduled Task Parameter Name does not exist in the Scheduled Event Parameter collection then remove it.
                                                If scheduledTaskParam Is Nothing = True Then
                                                    scheduledTaskParams.RemoveChild(scheduledTaskElemParam)
                                                Else
                                                    scheduledTaskElemParam.InnerText = scheduledTaskParam.Value
                                                End If

                                                ' The builder is emptied so the next element's name
                                                ' is not appended to this one.
                                                scheduledTaskElemParamName.Remove(0, scheduledTaskElemParamName.Length)
                                            Next scheduledTaskElemParam
                                        End If
                                    End If

                                    'Now add it to the current login property
                                    currentLoginProperty = SystemSetting.CurrentLogin.GetProperty("scheduledtasks")

                                    ' The login's "scheduledtasks" property is a "¬"-separated
                                    ' list of ids. It is created as a Vector holding just this id
                                    ' when absent. Otherwise the id is appended only if missing:
                                    ' "t1¬t2" becomes "t1¬t2¬t3" when updating t3. Updating t2
                                    ' changes nothing and leaves sResult as Nothing.
                                    If currentLoginProperty Is Nothing = True Then
                                        sResult = SystemSetting.CurrentLogin.SetProperty("scheduledtasks", Base.Enumerators.DataTypeEnum.Vector, TaskId.ToString)
                                    Else
                                        If Array.IndexOf(currentLoginProperty.Value.Split("¬".ToCharArray, StringSplitOptions.RemoveEmptyEntries), TaskId.ToString) = -1 Then
                                            currentLoginProperty.Value &= String.Format("¬{0}", TaskId)
                                            sResult = currentLoginProperty.Save
                                        End If
                                    End If

                                    ' A Nothing sResult means no property write was needed, and it
                                    ' is treated like success. On failure, the property result is
                                    ' attached as a child, but the task document is still saved
                                    ' below and the top-level response is still set to success 12.
                                    If sResult Is Nothing = True OrElse sResult.Status = Response.ResponseStatus.Success Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:Successfully set the Scheduled Tasks for Login Id {0} to {1}.", SystemSetting.CurrentLogin.LoginId, TaskId))
                                    Else
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:Failed to set the Scheduled Tasks for the Login Id {0}.", SystemSetting.CurrentLogin.LoginId))
                                        'An error has occurred update the response to notify the user thant the scheduled task has not been successfully updated.
                                        newResult.AppendChild(sResult)
                                    End If

                                    'Update the document
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:Attempting to save scheduled task document {0}.", scheduledTaskFile.FullName))
                                    ' The document is written back only after every attribute and
                                    ' parameter change has been applied in memory.
                                    SaveDocument(scheduledTaskFile, scheduledTaskDoc)
                                    newResult.SetResponse(Response.ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", Name))
                                End If
                            Catch ex As Exception
                                ' The exception message goes to both the error and debug logs.
                                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:The exception {0} occurred while attempting to update a scheduled task.", ex.Message))
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:The exception {0} occurred while attempting to update a scheduled task.", ex.Message))
                                newResult.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                                newResult.AdvancedErrors = String.Format("The following exception occurred while attempting to update a scheduled task: {0}.", ex.StackTrace)
                            End Try
                        Else
                            ' This branch covers both a missing file and a path outside the
                            ' scheduled tasks folder.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:The scheduled task id {0} could not be found.", TaskId))
                            newResult.SetResponse(Response.ResponseStatus.Error, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtaskid={0}", TaskId))
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", "schedtask:Start & End Dates are invalid.")
                        newResult.SetResponse(Response.ResponseStatus.Error, 46, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    End If
                Else
                    ' The name is already used by more than one task, so no single task can take
                    ' it.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:A Scheduled Task of name {0} already exists.", Name))
                    newResult.SetResponse(Response.ResponseStatus.Error, 44, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtask={0}", Name))
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateScheduledTask", String.Format("schedtask:The Account Id: {0} has insufficient permissions to update a Scheduled Task.", SystemSetting.CurrentLogin.AccountId))
                ' Without the UpdateScheduledTask permission, a SecurityError-group response is
                ' returned and nothing is read from disk.
                newResult.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return newResult
    End Function

    ''' <summary>
    ''' Each top-level .xml file in the folder is opened, its "success" set to NotExecuted and
    ''' saved. Files OpenDocument returns Nothing for are skipped. If ExecuteTask fails after saving
    ''' Executing, the file keeps that status, and this method is what clears it so the task can be
    ''' edited again.
    ''' </summary>
    Public Shared Sub ResetScheduledTasks()
        Dim scheduledTaskDir As New IO.DirectoryInfo(ScheduledTasksLocation)
        Dim scheduledTaskFiles() As IO.FileInfo = Nothing
        Dim scheduledTaskDoc As XmlDocument = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ResetScheduledTasks", "schedtask:Attempting to retrieve the Control Server's Scheduled Tasks.")

        If scheduledTaskDir.Exists Then
            ' Nothing happens when the folder does not exist, and subfolders are not searched.
            scheduledTaskFiles = scheduledTaskDir.GetFiles("*.xml")
            For Each scheduledTaskFile As IO.FileInfo In scheduledTaskFiles
                scheduledTaskDoc = OpenDocument(scheduledTaskFile)
                If scheduledTaskDoc Is Nothing = False Then
                    ' The status is stored as its numeric value, the form UpdateScheduledTask
                    ' reads back with Byte.Parse.
                    scheduledTaskDoc.DocumentElement.Attributes("success").Value = ScheduledTaskStatusEnum.NotExecuted
                    SaveDocument(scheduledTaskFile, scheduledTaskDoc)
                End If
            Next scheduledTaskFile
        End If
    End Sub


    'FXCop note: This method cannot be static because it is a web-methods
    Public Function DeleteScheduledTask(ByVal TaskId As String) As Result
        Dim newResult As New Result
        ' The path uses a backslash separator, and IsInScheduledTasksLocation still checks the
        ' resolved full path before the file is opened.
        Dim scheduledTaskFile As New IO.FileInfo(String.Format("{0}\{1}.xml", ScheduledTasksLocation, TaskId))

        Dim scheduledTaskDoc As XmlDocument = Nothing
        Dim scheduledTaskEntity As XmlNode = Nothing
        Dim scheduledTaskType As String = String.Empty

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Attempting to delete scheduled task {0}.", scheduledTaskFile.FullName))

        ' Demo logins get error 5 and no file or owner property is touched.
        If [GetInstance]().IsCurrentLoginDemo = True Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", "schedtask:The current Login is for Demonstration only. A Scheduled Task cannot be deleted.")
            newResult.SetResponse(Response.ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            'If the user has permissions to delete then delete it
            If PermissionEngine.GetInstance.CheckPermission("DeleteScheduledTask") = True Then
                ' Any exception from opening, parsing, id parsing or owner updates is caught below
                ' as error 1.
                Try
                    If scheduledTaskFile.Exists = True AndAlso IsInScheduledTasksLocation(scheduledTaskFile) Then
                        scheduledTaskDoc = OpenDocument(scheduledTaskFile)

                        ' The entity's name attribute chooses the owner type, compared
                        ' case-insensitively with the invariant culture. "domain" targets an
                        ' online service and "server" targets a server; any other value just
                        ' deletes the file.
                        scheduledTaskEntity = scheduledTaskDoc.SelectSingleNode("scheduled_task/entity")
                        scheduledTaskType = scheduledTaskEntity.Attributes("name").Value

                        If String.Compare(scheduledTaskType, "domain", True, CultureInfo.InvariantCulture) = 0 Then
                            'Get the Domain's Id.
                            Dim domainId As Integer = Integer.Parse(scheduledTaskEntity.Attributes("key").Value)

                            Dim newOnlineService As OnlineService = Nothing
                            Dim onlineServiceResult As Result = Nothing
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Attempting to delete the scheduled task {0} from the Online Service.", TaskId))
                            'Get the Online Service.
                            onlineServiceResult = OnlineServiceEngine.GetOnlineService(domainId, newOnlineService)

                            ' With the online service found, the id is removed from its list, and
                            ' the file is deleted only if the property delete or save succeeds. If
                            ' the service has no "scheduledtasks" property, onlineServiceResult is
                            ' still the successful lookup result, so the file is deleted.
                            If onlineServiceResult.Status = Response.ResponseStatus.Success AndAlso newOnlineService Is Nothing = False Then
                                Dim scheduledTaskList As OnlineServiceProperty = newOnlineService.GetProperty("scheduledtasks")
                                'The scheduled task list must exist but otherwise it will produce an unhandled error.
                                If scheduledTaskList Is Nothing = False Then
                                    'Update the scheduled task property
                                    UpdateScheduledTaskList(TaskId, scheduledTaskList.Value, scheduledTaskList.Value)

                                    'If there are no more scheduled tasks for this domain then delete the Existing scheduled task property
                                    If scheduledTaskList.Value.Length = 0 Then
                                        ' An empty list after removal means this domain has no
                                        ' tasks left, so the property is deleted instead of saved
                                        ' with an empty value.
                                        onlineServiceResult = scheduledTaskList.Delete
                                    Else
                                        onlineServiceResult = scheduledTaskList.Save
                                    End If
                                End If

                                ' onlineServiceResult is either the property delete/save result
                                ' or, when the property was absent, the lookup result.
                                If onlineServiceResult.Status = Response.ResponseStatus.Success Then
                                    'Delete the File.
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Successfully removed the Scheduled Task Id {0} from Online Service Id {1}.", TaskId, newOnlineService.OnlineServiceId))
                                    scheduledTaskFile.Delete()
                                Else
                                    'An error has occurred update the response to notify the user thant the scheduled task has not been successfully updated.
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Failed to remove the Scheduled Task Id {0} from Online Service Id {1}.", TaskId, newOnlineService.OnlineServiceId))
                                    ' The failing property result is attached and the file is
                                    ' kept, so the Exists check below reports error 59.
                                    newResult.AppendChild(onlineServiceResult)
                                End If
                            Else
                                'An error has occurred update the response to notify the user thant the scheduled task has not been successfully updated.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Failed to retrieve the Online Service Id {0}.", domainId))
                                newResult.AppendChild(onlineServiceResult)
                                ' When the online service cannot be retrieved, the failure is
                                ' attached, but the file is still deleted, so a task whose domain
                                ' no longer resolves can still be removed.
                                scheduledTaskFile.Delete()
                            End If
                        ElseIf String.Compare(scheduledTaskType, "server", True, CultureInfo.InvariantCulture) = 0 Then
                            Dim serverResult As Result = Nothing
                            'Get the Server's Id.
                            Dim serverId As Integer = Integer.Parse(scheduledTaskEntity.Attributes("key").Value)

                            Dim newServer As Server = Nothing
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Attempting to remove the scheduled task {0} to the Server.", TaskId))
                            'Get the Server.
                            serverResult = ServerEngine.GetServer(serverId, newServer)

                            ' The server branch follows the same rules as the domain branch, using
                            ' ServerEngine and the server's "scheduledtasks" property.
                            If serverResult.Status = Response.ResponseStatus.Success AndAlso newServer Is Nothing = False Then
                                Dim scheduledTaskList As ServerProperty = newServer.GetProperty("scheduledtasks")
                                'The scheduled task list must exist but otherwise it will produce an unhandled error.
                                If scheduledTaskList Is Nothing = False Then
                                    'Update the scheduled task property
                                    UpdateScheduledTaskList(TaskId, scheduledTaskList.Value, scheduledTaskList.Value)

                                    'If there are no more scheduled tasks for this server then delete the Existing scheduled task property
                                    If scheduledTaskList.Value.Length = 0 Then
                                        ' An empty list after removal means this server has no
                                        ' tasks left, so the property is deleted.
                                        serverResult = scheduledTaskList.Delete
                                    Else
                                        serverResult = scheduledTaskList.Save
                                    End If
                                End If

                                If serverResult.Status = Response.ResponseStatus.Success Then
                                    'Delete the File.
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Successfully removed the Scheduled Task Id {0} from Server Id {1}.", TaskId, newServer.ServerId))
                                    scheduledTaskFile.Delete()
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Failed to remove the Scheduled Task Id {0} from Server Id {1}.", TaskId, newServer.ServerId))
                                    ' The file is kept, so the final check reports error 59 with
                                    ' the server result attached.
                                    newResult.AppendChild(serverResult)
                                End If
                            Else
                                'An error has occurred update the response to notify the user thant the scheduled task has not been successfully updated.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:Failed to retrieve the Server Id {0}.", serverId))
                                newResult.AppendChild(serverResult)
                                ' The file is still deleted when the server lookup fails, with the
                                ' failure attached as a child result.
                                scheduledTaskFile.Delete()
                            End If
                        Else
                            ' Entities that are neither domain nor server have no owner list to
                            ' update.
                            scheduledTaskFile.Delete()
                        End If

                        ' Refresh is needed because FileInfo caches Exists. Without it, the check
                        ' would reflect the state before Delete ran, and a deleted file would be
                        ' reported as still present.
                        scheduledTaskFile.Refresh()
                        If scheduledTaskFile.Exists = False Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:The scheduled task id {0} has been deleted.", TaskId))
                            newResult.SetResponse(Response.ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        Else
                            'An error has occurred when deleting the file.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:The scheduled task id {0} cannot be deleted.", TaskId))
                            ' Error 59 covers every path where the file survived, including a
                            ' failed owner-property update.
                            newResult.SetResponse(Response.ResponseStatus.Error, 59, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:The scheduled task id {0} could not be found.", TaskId))
                        newResult.SetResponse(Response.ResponseStatus.Error, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("scheduledtaskid={0}", TaskId))
                    End If
                Catch ex As Exception
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:The exception {0} occurred while attempting to delete a scheduled task.", ex.Message))
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:The exception {0} occurred while attempting to delete a scheduled task.", ex.Message))
                    newResult.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    newResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a scheduled task: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteScheduledTask", String.Format("schedtask:The Account Id: {0} has insufficient permissions to delete a Scheduled Task.", SystemSetting.CurrentLogin.AccountId))
                newResult.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return newResult
    End Function


    ''' <summary>
    ''' The base path gets a trailing separator before GetFullPath, so only files inside that folder
    ''' match. With location C:\tasks, the file C:\tasks2\x.xml fails because "C:\tasks\" is not its
    ''' prefix. The comparison ignores case.
    ''' </summary>
    Private Shared Function IsInScheduledTasksLocation(ByVal TaskFile As IO.FileInfo) As Boolean
        Dim basePath As String = IO.Path.GetFullPath(String.Format("{0}/", ScheduledTasksLocation))
        Return TaskFile.FullName.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Callers pass the same property as Value and ValueRef. Value is read, and ValueRef is written
    ''' only when TaskId is found; VB copies a ByRef property argument back through its setter on
    ''' return. Only the first match is removed: "a¬b¬a" without a becomes "b¬a". Removing the sole
    ''' id "a" from "a" yields "", which the caller treats as a reason to delete the property.
    ''' </summary>
    Private Shared Sub UpdateScheduledTaskList(ByVal TaskId As String, ByVal Value As String, ByRef ValueRef As String)
        Dim index As Integer
        Dim scheduledTaskIds() As String
        Dim scheduledTasksString As StringBuilder = Nothing

        ' A zero length converts to False here, so an empty list is left as it is. Empty entries
        ' are dropped by the split, so "a¬¬b" becomes "a¬b" when an id is removed from it.
        If Value.Length Then
            scheduledTasksString = New StringBuilder
            scheduledTaskIds = Value.Split("¬".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            index = Array.IndexOf(scheduledTaskIds, TaskId)

            If index <> -1 Then
                'Rebuild the scheduled task property value without the Deleted Scheduled Task.
                For id As Integer = 0 To scheduledTaskIds.Length - 1
                    If id <> index Then
                        ' Every id except the one at index is appended, each followed by a
                        ' separator.
                        scheduledTasksString.AppendFormat("{0}¬", scheduledTaskIds(id))
                    End If
                Next id
                If scheduledTasksString.Length Then
                    ' This drops the trailing "¬" left by the last append. When nothing was
                    ' appended, the length check skips the removal.
                    scheduledTasksString.Remove(scheduledTasksString.Length - 1, 1)
                End If

                ValueRef = scheduledTasksString.ToString
            End If
        End If
    End Sub

    ''' <summary>
    ''' Helper method to execute a method call.
    ''' </summary>
    ''' <param name="Obj">The type of object being executed.</param>
    ''' <remarks>
    ''' This method is used as a helper method to execute the scheduled task.
    ''' </remarks>
    Friend Sub ExecuteTask(ByVal Obj As Object)
        ' The Object parameter matches single-Object delegate shapes such as WaitCallback. CType
        ' throws if Obj is not a TimedMethodCall, and the call goes to the singleton instance's
        ' overload.
        [GetInstance]().ExecuteTask(CType(Obj, TimedMethodCall))
    End Sub

    Friend Function ExecuteTask(ByRef TimedMethodCallRef As TimedMethodCall) As Result
        Dim newResult As New SOLTAVIK.Helm.Response.Result
        Dim sResult As Result = Nothing

        Dim scheduledTaskFile As IO.FileInfo = Nothing
        Dim scheduledTaskDoc As XmlDocument = Nothing
        ' doneSignal is registered in _activeWaitHandlers for the run and is set and unregistered
        ' in the Finally on every path, so code waiting on those handles learns when this run
        ' ends.
        Dim doneSignal As New ManualResetEvent(False)
        Dim scheduledTaskResults As XmlNodeList = Nothing
        Dim scheduledTaskResult As XmlNode = Nothing
        Dim scheduledTaskAttrib As XmlAttribute = Nothing
        Dim currentDate As String = String.Empty
        Dim i As Integer = 0

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteTask", String.Format("schedtask:Attempting Execution of Scheduled Task Id {0}.", TimedMethodCallRef.Id))

        Try
            _activeWaitHandlers.Add(doneSignal)
            scheduledTaskFile = New IO.FileInfo(String.Format("{0}/{1}.xml", ScheduledTasksLocation, TimedMethodCallRef.Id))


            ' If the task file is missing, nothing runs and newResult is returned without a
            ' response set, though the Finally still cleans up.
            If scheduledTaskFile.Exists = True Then
                scheduledTaskDoc = OpenDocument(scheduledTaskFile)

                'Set the properties of the TimeMethodCall.
                TimedMethodCallRef.IsExecuting = True
                ' Executing is saved to disk before the method runs, so UpdateScheduledTask
                ' refuses edits during the run.
                scheduledTaskDoc.DocumentElement.Attributes("success").Value = ScheduledTaskStatusEnum.Executing
                SaveDocument(scheduledTaskFile, scheduledTaskDoc)

                'Execute the method.
                sResult = ExecuteMethod(TimedMethodCallRef)

                'Set the scheduled task Method Properties.
                [GetInstance]().UpdateScheduledTask(scheduledTaskDoc.DocumentElement, TimedMethodCallRef)

                'Save the document.
                scheduledTaskFile.Refresh()
                ' The file is checked again after the run. If DeleteScheduledTask removed it
                ' meanwhile, results are not written and the file is not recreated.
                If scheduledTaskFile.Exists = True Then
                    If sResult.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteTask", String.Format("schedtask:Successfully executed method {0}.", TimedMethodCallRef.Name))
                        ' Status follows ExecuteMethod's result: success maps to
                        ' CompletedSuccessfully, anything else to CompletedWithErrors. Both are
                        ' stored as numeric values like Executing.
                        scheduledTaskDoc.DocumentElement.Attributes("success").Value = ScheduledTaskStatusEnum.CompletedSuccessfully
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteTask", String.Format("schedtask:Failed to execute method {0}.", TimedMethodCallRef.Name))
                        scheduledTaskDoc.DocumentElement.Attributes("success").Value = ScheduledTaskStatusEnum.CompletedWithErrors
                    End If

                    'Record Iterations Counts.
                    If scheduledTaskDoc.DocumentElement.Attributes("iterations") Is Nothing Then
                        ' A missing "iterations" attribute is filled from the in-memory call. An
                        ' existing one is left as stored.
                        scheduledTaskAttrib = scheduledTaskDoc.CreateAttribute("iterations")
                        scheduledTaskAttrib.Value = TimedMethodCallRef.Iterations.ToString
                        scheduledTaskDoc.DocumentElement.Attributes.Append(scheduledTaskAttrib)
                    End If
                    ' The first recorded run sets IterationCount and the stored value to 1. Later
                    ' runs increment IterationCount and store it.
                    If scheduledTaskDoc.DocumentElement.Attributes("no_of_iterations") Is Nothing Then
                        TimedMethodCallRef.IterationCount = 1
                        scheduledTaskAttrib = scheduledTaskDoc.CreateAttribute("no_of_iterations")
                        scheduledTaskAttrib.Value = "1"
                        scheduledTaskDoc.DocumentElement.Attributes.Append(scheduledTaskAttrib)
                    Else
                        TimedMethodCallRef.IterationCount += 1
                        scheduledTaskDoc.DocumentElement.Attributes("no_of_iterations").Value = TimedMethodCallRef.IterationCount.ToString
                    End If

                    'Disable the scheduled task since the maximum number of iterations has been reached.
                    If TimedMethodCallRef.Iterations <> 0 AndAlso TimedMethodCallRef.IterationCount >= TimedMethodCallRef.Iterations Then
                        ' An Iterations value of 0 means no limit. With Iterations 3, the third
                        ' recorded run gives IterationCount 3 >= 3, so the task is disabled.
                        scheduledTaskDoc.DocumentElement.Attributes("enabled").Value = Boolean.FalseString
                    End If

                    ' Run dates are stored as DateTime tick counts, matching the Long values
                    ' UpdateScheduledTask writes. execute_now is cleared so a requested immediate
                    ' run is not repeated.
                    scheduledTaskDoc.DocumentElement.Attributes("last_run_date").Value = TimedMethodCallRef.LastExecuted.Value.Ticks.ToString
                    scheduledTaskDoc.DocumentElement.Attributes("next_run_date").Value = TimedMethodCallRef.NextRunDate.Ticks.ToString
                    scheduledTaskDoc.DocumentElement.Attributes("execute_now").Value = Boolean.FalseString

                    'Add the results for the task execution. Ensure that there is a result node and truncate the result values to 
                    'ensure that they do not get to large.
                    scheduledTaskResult = scheduledTaskDoc.DocumentElement.SelectSingleNode("results")
                    ' The results element is created on first use, so the history has a place to
                    ' go.
                    If scheduledTaskResult Is Nothing = True Then
                        scheduledTaskResult = scheduledTaskDoc.CreateElement("results")
                        scheduledTaskDoc.DocumentElement.AppendChild(scheduledTaskResult)
                    End If
                    scheduledTaskResults = scheduledTaskDoc.DocumentElement.SelectNodes("./results/result")

                    If TimedMethodCallRef.LastExecuted Is Nothing = False Then
                        currentDate = TimedMethodCallRef.LastExecuted.Value.Ticks.ToString
                    End If

                    'Remove results from the result list.
                    For i = scheduledTaskResults.Count - Integer.Parse(SystemSetting.GetConfigurationSetting("ScheduledTask", "HistoryCount", "5")) To 0 Step -1
                        ' The oldest results are removed first, so at most HistoryCount remain
                        ' after the append below. With HistoryCount 5 and 7 results, i runs 2,1,0,
                        ' removing 3 and leaving 4, and the append makes 5. With 5 results, one is
                        ' removed. With 3 results, the start value -2 is below 0 and the loop does
                        ' not run.
                        scheduledTaskResult.RemoveChild(scheduledTaskResult.FirstChild)
                    Next i

                    ' currentDate stays empty when LastExecuted is Nothing. The new entry goes
                    ' last, after the oldest ones were removed from the front.
                    scheduledTaskResult.AppendChild(AddScheduledTaskResults(currentDate, scheduledTaskDoc, sResult))

                    'Save the file.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteTask", String.Format("schedtask:Attempting to save scheduled task document {0}.", scheduledTaskFile.FullName))
                    SaveDocument(scheduledTaskFile, scheduledTaskDoc)

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteTask", String.Format("schedtask:Successfully executed Scheduled Task Id {0}.", TimedMethodCallRef.Id))

                    newResult.SetResponse(Response.ResponseStatus.Success, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Else
                    ' The file disappeared during the run, so only a log entry is written and
                    ' newResult keeps no response.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteTask", String.Format("schedtask:The method {0} has been removed from the Scheduled Tasks.", TimedMethodCallRef.Name))
                End If
            End If
        Catch ex As Exception
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteTask", String.Format("schedtask:The exception {0} occurred while attempting to execute Scheduled Tasks.", ex.Message))
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteTask", String.Format("schedtask:The exception {0} occurred while attempting to execute Scheduled Tasks.", ex.Message))
            ' After an exception the file may still read Executing on disk, which blocks edits
            ' until ResetScheduledTasks runs.
            newResult.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            newResult.AdvancedErrors = String.Format("The following exception occurred while attempting to execute Scheduled Tasks: {0}.", ex.StackTrace)
        Finally
            ' The call is removed from _scheduledTasks whatever the outcome, and the wait handle
            ' is signalled before it is unregistered.
            _scheduledTasks.Remove(TimedMethodCallRef)
            doneSignal.Set()
            _activeWaitHandlers.Remove(doneSignal)
        End Try

        Return newResult
    End Function

#End Region

End Class
