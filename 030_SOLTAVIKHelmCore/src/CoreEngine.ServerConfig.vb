' Runs scheduled method calls by reflection and keeps the in-memory control server XML
' configuration in step with registered servers and their extensions. ExecuteMethod finds the
' target method on the call's entity and builds typed arguments from the stored string values. It
' then logs in with the call's decrypted credentials and invokes the method only if that login
' succeeds. The Add/Remove functions change only the XmlDocument held in
' ControlServerConfigDocument; nothing reaches disk until CommitConfigFileChanges writes the whole
' document to ControlServerDocumentLocation. Outcomes are reported as Result objects, and caught
' exceptions put their stack trace in AdvancedErrors.
Imports System.Threading
Imports System.Xml.XPath
Imports System.Xml
Imports System.IO
Imports System.Reflection


Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Security

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security.Cryptography
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Scheduler
Imports SOLTAVIK.Helm.Core.Scheduler.Tasks
Imports SOLTAVIK.Helm.Installer
Imports SOLTAVIK.Base
Imports System.Text

Partial Public NotInheritable Class CoreEngine

#Region "Member Variables"

#End Region

#Region "Methods"

    ''' <summary>
    ''' The returned Result comes from one of three places: the invoked method's own return value,
    ''' the login Result when the login does not succeed, or a failure Result built here when the
    ''' method cannot be found or an exception is caught. LastExecuted is stamped on every path that
    ''' reaches the end, including failures.
    ''' </summary>
    Friend Shared Function ExecuteMethod(ByRef TargetMethodRef As SOLTAVIK.Helm.Core.Scheduler.TimedMethodCall) As Result
        Dim methodResponse As SOLTAVIK.Helm.Response.Result = Nothing
        Dim methodInfo As System.Reflection.MethodInfo = Nothing
        Dim loginRef As Login = Nothing
        Dim oParameters() As Object = Nothing
        Dim miParameters As ParameterInfo() = Nothing
        Dim hasPropertyCollection As Boolean = False
        Dim propertyCollectionIndex As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteMethod", String.Format("schedtask:Starting execution of method {0}.", TargetMethodRef.Name))
        Try
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteMethod", String.Format("schedtask:Attempting to locate method {0}.", TargetMethodRef.Name))
            ' GetMethod matches the exact, case-sensitive name across public instance and static
            ' methods. It returns Nothing when there is no match and throws
            ' AmbiguousMatchException when the name is overloaded, which sends control to the
            ' fallback below. Other exceptions from this lookup are not caught here.
            methodInfo = TargetMethodRef.Entity.GetType().GetMethod(TargetMethodRef.Name, System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.InvokeMethod)
        Catch ex As System.Reflection.AmbiguousMatchException
            ' Overload fallback: GetMethods returns the public methods, names are compared
            ' case-insensitively, and the first candidate wins if its parameter count equals the
            ' stored parameter count and every one of its parameter names is found through
            ' Parameters.Entry. Parameter order does not matter at this stage.
            Dim possibleMethods As System.Reflection.MethodInfo() = TargetMethodRef.Entity.GetType().GetMethods()
            For Each possibleMethod As System.Reflection.MethodInfo In possibleMethods
                If (String.Compare(possibleMethod.Name, TargetMethodRef.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                    Dim possibleParameters As ParameterInfo() = possibleMethod.GetParameters()
                    '' Now that we've matched the Method Name, we will attempt to match the parameters...
                    If (TargetMethodRef.Parameters.Count = possibleParameters.Length) Then
                        ' parameterCount is reset to 0 on the first missing name, so the equality
                        ' test below rejects that overload. Example: stored {path, force} accepts
                        ' (path, force), giving 2 = 2, but rejects (path, recurse), because
                        ' "recurse" misses and gives 0 <> 2. With no stored parameters, a
                        ' parameterless overload is accepted because 0 = 0.
                        Dim parameterCount As Integer = 0
                        For counter As Integer = 0 To possibleParameters.Length - 1
                            '' If we encounter a parameter miss-match, we will leave the loop.
                            If (TargetMethodRef.Parameters.Entry(possibleParameters(counter).Name) Is Nothing) Then
                                parameterCount = 0
                                Exit For
                            Else
                                parameterCount += 1
                            End If
                        Next
                        If (parameterCount = TargetMethodRef.Parameters.Count) Then
                            methodInfo = possibleMethod
                            Exit For
                        End If
                    End If
                End If
            Next
        End Try
        '' Make sure that we have located a Method
        If (methodInfo Is Nothing) Then
            ' When no method is found, login is skipped and failure code 62 is returned with the
            ' method name as detail. LastExecuted is still updated below.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteMethod", String.Format("schedtask:Failed to locate method {0}.", TargetMethodRef.Name))
            methodResponse = New Result
            methodResponse.SetResponse(ResponseStatus.Failure, 62, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("methodname={0}", TargetMethodRef.Name))
        Else
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteMethod", String.Format("schedtask:Successfully located method {0}.", TargetMethodRef.Name))
                ' Arguments bind by position. Slot i takes stored parameter i only when its name
                ' equals the method's parameter i, ignoring case. Otherwise the slot stays
                ' Nothing, so stored parameters must follow signature order. Example: method (a,
                ' b) with stored (b, a) gets Nothing for both.
                miParameters = methodInfo.GetParameters()
                If (miParameters.Length > 0) Then
                    oParameters = New Object(miParameters.Length - 1) {}
                    For paramCounter As Integer = 0 To oParameters.Length - 1
                        If (paramCounter < TargetMethodRef.Parameters.Count AndAlso String.Compare(miParameters(paramCounter).Name, TargetMethodRef.Parameters(paramCounter).Name, True) = 0) Then
                            Dim argumentType As String

                            ' The target type is chosen by comparing the lower-cased full type
                            ' name. DateTime values are stored as a tick count and become a UTC
                            ' DateTime, and Guid values are parsed from text. A
                            ' ParameterPropertyCollection is not built from a string; its slot is
                            ' filled after the loop. Every other type goes through
                            ' Convert.ChangeType, and any parse or conversion failure throws into
                            ' the Catch below, which returns a generic failure.
                            argumentType = miParameters(paramCounter).ParameterType.ToString().ToLower(Globalization.CultureInfo.InvariantCulture)
                            If (argumentType = "system.datetime") Then
                                ' Long.Parse expects a plain integer tick count, so a value such
                                ' as a formatted date string throws a FormatException.
                                oParameters(paramCounter) = New DateTime(Long.Parse(TargetMethodRef.Parameters(paramCounter).Value), DateTimeKind.Utc)
                            ElseIf (argumentType = "system.guid") Then
                                oParameters(paramCounter) = New Guid(TargetMethodRef.Parameters(paramCounter).Value)
                            ElseIf (argumentType = "soltavik.base.parameterpropertycollection") Then
                                ' Only the index is remembered here. If a method had several such
                                ' parameters, only the last one would receive ParameterProperties.
                                hasPropertyCollection = True
                                propertyCollectionIndex = paramCounter
                            Else
                                oParameters(paramCounter) = Convert.ChangeType(TargetMethodRef.Parameters(paramCounter).Value, miParameters(paramCounter).ParameterType)
                            End If
                        Else
                            oParameters(paramCounter) = Nothing
                        End If
                    Next
                    ' The collection is assigned after the loop so that the Else branch above,
                    ' which writes Nothing into unmatched slots, cannot overwrite it.
                    If (hasPropertyCollection) Then
                        oParameters(propertyCollectionIndex) = TargetMethodRef.ParameterProperties
                    End If

                    ' Credentials must hold at least three encrypted entries, and each is
                    ' decrypted before being passed to the login. A non-success login Result
                    ' becomes the return value as it stands, so the caller sees the login failure
                    ' and the method is not run.
                    methodResponse = LoginEngine.GetInstance().Login(SymmetricEncryptionLib.Decrypt(TargetMethodRef.Credentials(0)), SymmetricEncryptionLib.Decrypt(TargetMethodRef.Credentials(1)), SymmetricEncryptionLib.Decrypt(TargetMethodRef.Credentials(2)), loginRef)
                    If (methodResponse.Status = ResponseStatus.Success) Then
                        ' The invoked method must return a Result: CType throws
                        ' InvalidCastException for any other return type, and that exception lands
                        ' in the Catch below. Exceptions thrown inside the target reach the Catch
                        ' wrapped by Invoke in a TargetInvocationException, so ex.Message is the
                        ' wrapper's message.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteMethod", String.Format("schedtask:Preparing to execute method {0} with ({1}) parameters.", TargetMethodRef, oParameters.Length))
                        '' Now we can execute the call with its relevant parameters.
                        methodResponse = CType(methodInfo.Invoke(TargetMethodRef.Entity, oParameters), SOLTAVIK.Helm.Response.Result)
                    End If
                Else

                    '' Now we can execute the call with its relevant parameters.
                    methodResponse = LoginEngine.GetInstance().Login(SymmetricEncryptionLib.Decrypt(TargetMethodRef.Credentials(0)), SymmetricEncryptionLib.Decrypt(TargetMethodRef.Credentials(1)), SymmetricEncryptionLib.Decrypt(TargetMethodRef.Credentials(2)), loginRef)
                    ' The parameterless path performs the same login gate before invoking with a
                    ' Nothing argument array.
                    If (methodResponse.Status = ResponseStatus.Success) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteMethod", String.Format("schedtask:Preparing to execute method {0} with no parameters.", TargetMethodRef.Name))
                        methodResponse = CType(methodInfo.Invoke(TargetMethodRef.Entity, Nothing), SOLTAVIK.Helm.Response.Result)
                    End If
                End If
            Catch ex As System.Exception
                ' This Catch covers argument conversion, login, invocation and the cast of the
                ' return value. The message is logged at both debug and error level, but only the
                ' stack trace goes into AdvancedErrors.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteMethod", String.Format("schedtask:The exception {0} occurred while attempting to execute a Scheduled Task.", ex.Message))
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteMethod", String.Format("schedtask:The exception {0} occurred while attempting to execute a Scheduled Task.", ex.Message))
                methodResponse = New Result
                methodResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.GenericError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                methodResponse.AdvancedErrors = String.Format("The following exception occurred while attempting to Execute the Method {0}: {1}.", TargetMethodRef.Name, ex.StackTrace)
            End Try
        End If

        ' LastExecuted is taken from the local clock with DateTime.Now, whereas DateTime arguments
        ' above are built as UTC.
        TargetMethodRef.LastExecuted = DateTime.Now

        Return methodResponse
    End Function

    ''' <summary>
    ''' Serialises the complete in-memory document with OuterXml, replacing the file at
    ''' ControlServerDocumentLocation. It then stores the file's UTC last-write time, as ticks, in
    ''' _controlServerDocumentLastModified. Every earlier Add/Remove change reaches disk only
    ''' through this call.
    ''' </summary>
    Friend Function CommitConfigFileChanges() As Result
        Dim actionResponse As New Result()
        Dim documentContent As String
        Dim file As FileInfo
        Dim fileStream As FileStream
        Dim fileWriter As StreamWriter

        file = Nothing
        fileStream = Nothing
        fileWriter = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CommitConfigFileChanges", "Attempting to commit the changes to the Control Server Configuration file.")
        Try
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CommitConfigFileChanges", String.Format("Creating the Control Server file {0}.", ControlServerDocumentLocation))
            file = New FileInfo(ControlServerDocumentLocation)
            documentContent = ControlServerConfigDocument.OuterXml()
            ' FileMode.Create truncates an existing file or creates a new one. FileShare.ReadWrite
            ' lets other handles read or write the file while it is open here.
            fileStream = file.Open(FileMode.Create, FileAccess.Write, FileShare.ReadWrite) 'This will overwrite any existing file
            ' UTF8Encoding's parameterless constructor writes no byte order mark, so the file
            ' starts directly with the XML text.
            fileWriter = New StreamWriter(fileStream, New UTF8Encoding())
            fileWriter.Write(documentContent)
            ' The writer is flushed before anything is closed so that buffered text reaches the
            ' stream. Closing the writer also closes the underlying stream, which makes the later
            ' fileStream.Close a repeat close.
            fileWriter.Flush()
            fileStream.Flush()
            fileWriter.Close()
            fileStream.Close()
            '' Now we need to update the config file lastWriteTime.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CommitConfigFileChanges", String.Format("Successfully created the Control Server file {0}.", ControlServerDocumentLocation))
            ' Refresh reloads the file attributes so that LastWriteTimeUtc reflects the write just
            ' made and not any earlier cached value.
            file.Refresh()
            _controlServerDocumentLastModified = file.LastWriteTimeUtc.Ticks
            ' New DateTime(ticks) has Kind Unspecified, so the logged time is the UTC value shown
            ' without a zone marker.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CommitConfigFileChanges", String.Format("The Control Server file was last modified at {0}.", New DateTime(_controlServerDocumentLastModified).ToString()))
            ' The calling thread is paused for 100 milliseconds after the timestamp is recorded
            ' and before success is reported.
            Thread.Sleep(100)

            actionResponse.SetResponse(ResponseStatus.Success, ResponseIndex.SystemSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SystemSuccess")
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CommitConfigFileChanges", "Successfully updated Control Server configuration document.")
        Catch ex As Exception
            ' On failure only the stream is closed, and any error from that close is swallowed so
            ' that the original exception is the one logged and returned. The file may already be
            ' truncated at this point.
            If (Not fileStream Is Nothing) Then
                Try
                    fileStream.Close()
                Catch
                End Try
            End If
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CommitConfigFileChanges", String.Format("The exception {0} occurred while attempting to commit the changes to the Control Server configuration document.", ex.Message))
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CommitConfigFileChanges", String.Format("The exception {0} occurred while attempting to commit the changes to the Control Server configuration document.", ex.Message))
            actionResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.GenericError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            actionResponse.AdvancedErrors = String.Format("The following exception occurred while attempting to update the Control Server configuration document: {0}.", ex.StackTrace)
        End Try
        Return actionResponse
    End Function

    ''' <summary>
    ''' Example: ("SRV1", "D:\Data") becomes "\\SRV1\D$\Data\". Every colon is replaced by "$" and a
    ''' trailing backslash is always appended. A path already starting with "\\" is returned
    ''' unchanged, with no trailing backslash added. An empty FullPath gives "\\SRV1\\".
    ''' </summary>
    Friend Shared Function PathToUNC(ByVal ServerName As String, ByVal FullPath As String) As String
        Dim uncPath As New System.Text.StringBuilder()

        '' If the FullPath Is already UNC then we can return
        '' the path straight away
        If (Not FullPath.StartsWith("\\")) Then
            '' We need to convert this path to UNC
            uncPath.AppendFormat("\\{0}\{1}\", ServerName, FullPath.Replace(":", "$"))
        Else
            uncPath.Append(FullPath)
        End If
        Return uncPath.ToString()
    End Function

#Region "Servers"
    ''' <summary>
    ''' Inserts or updates one server element, keyed by its IpAddress attribute, under
    ''' control_panel_configuration/servers. Booleans are stored as "True" or "False" through
    ''' ToString, and -1 for LastSynchronisedDateUTC means no date. If ControlServerConfigDocument
    ''' is Nothing, nothing changes but success is still returned. Changes stay in memory until
    ''' CommitConfigFileChanges runs.
    ''' </summary>
    Friend Shared Function AddServerToConfigFile(ByVal IpAddress As String, ByVal NetBiosName As String, ByVal IsRefreshRequired As Boolean, ByVal IsForcedRefresh As Boolean, ByVal IsSynchronising As Boolean, ByVal LastSynchronisedDateUTC As Long) As Result
        Dim actionResponse As New Result()
        Dim serversNode As XmlNode = Nothing
        Dim serverNode As XmlNode = Nothing
        Dim serverAttribute As XmlAttribute = Nothing

        Try
            If (Not (ControlServerConfigDocument Is Nothing)) Then
                ' The IP text is placed inside a single-quoted XPath literal, so it matches only
                ' an attribute with exactly the same characters.
                serverNode = ControlServerConfigDocument.SelectSingleNode(String.Format("//control_panel_configuration/servers/server[@IpAddress='{0}']", IpAddress))

                '' Check to see if this is a new server...
                If (serverNode Is Nothing) Then
                    '' It is...
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerToConfigFile", String.Format("Adding Server (Ip Address: {0}, NetBios Name: {1}, Last Synchronised Date: {2}) to Control Server configuration document.", IpAddress, NetBiosName, LastSynchronisedDateUTC.ToString()))
                    ' If the servers element is absent, serversNode is Nothing and the AppendChild
                    ' below throws, which ends in the generic failure Result.
                    serversNode = ControlServerConfigDocument.SelectSingleNode("//control_panel_configuration/servers")
                    serverNode = ControlServerConfigDocument.CreateElement("server")
                    '' Ip Address
                    serverAttribute = ControlServerConfigDocument.CreateAttribute("IpAddress")
                    serverAttribute.Value = IpAddress
                    serverNode.Attributes.Append(serverAttribute)
                    '' NetBiosName
                    serverAttribute = ControlServerConfigDocument.CreateAttribute("NetBiosName")
                    serverAttribute.Value = NetBiosName
                    serverNode.Attributes.Append(serverAttribute)
                    '' IsRefreshRequired
                    serverAttribute = ControlServerConfigDocument.CreateAttribute("IsRefreshRequired")
                    serverAttribute.Value = IsRefreshRequired.ToString()
                    serverNode.Attributes.Append(serverAttribute)
                    '' IsForcedRefresh
                    serverAttribute = ControlServerConfigDocument.CreateAttribute("IsForcedRefresh")
                    serverAttribute.Value = IsForcedRefresh.ToString()
                    serverNode.Attributes.Append(serverAttribute)
                    '' IsSynchronising
                    serverAttribute = ControlServerConfigDocument.CreateAttribute("IsSynchronising")
                    serverAttribute.Value = IsSynchronising.ToString()
                    serverNode.Attributes.Append(serverAttribute)
                    '' LastSynchronisedDate
                    serverAttribute = ControlServerConfigDocument.CreateAttribute("LastSynchronisedDate")

                    '' At this point we need to set the last Synchronised date attribute in a different manner...
                    If (LastSynchronisedDateUTC = -1) Then
                        ' With -1 the attribute is still created, but left empty. A new server
                        ' therefore always carries a LastSynchronisedDate attribute that later
                        ' updates can reach by name.
                        serverAttribute.Value = String.Empty
                    Else
                        serverAttribute.Value = LastSynchronisedDateUTC.ToString()
                    End If

                    serverNode.Attributes.Append(serverAttribute)
                    serversNode.AppendChild(serverNode)
                Else
                    ' The update branch indexes attributes by name, so an existing server element
                    ' missing any of them throws a NullReferenceException, which becomes a
                    ' failure. IpAddress is the lookup key and is never rewritten. IsSynchronising
                    ' is always set to "False", whatever value the caller passes.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerToConfigFile", String.Format("Updating Server (Ip Address: {0}, NetBios Name: {1}, Last Synchronised Date: {2}) on Control Server configuration document.", IpAddress, NetBiosName, LastSynchronisedDateUTC.ToString()))

                    '' NetBiosName
                    serverNode.Attributes("NetBiosName").Value = NetBiosName
                    '' IsRefreshRequired
                    serverNode.Attributes("IsRefreshRequired").Value = IsRefreshRequired.ToString()
                    '' IsForcedRefresh
                    serverNode.Attributes("IsForcedRefresh").Value = IsForcedRefresh.ToString()
                    '' IsSynchronising
                    serverNode.Attributes("IsSynchronising").Value = Boolean.FalseString
                    '' LastSynchronisedDate

                    '' At this point we need to set the last Synchronised date attribute in a different manner...
                    If (Not LastSynchronisedDateUTC = -1) Then
                        ' Here -1 leaves the stored date untouched. Example: a stored 500 followed
                        ' by an update with -1 still reads 500, while an update with 900 replaces
                        ' it.
                        serverNode.Attributes("LastSynchronisedDate").Value = LastSynchronisedDateUTC.ToString()
                    End If
                End If
            End If
            ' The same success code is reported for both insert and update.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerToConfigFile", "Successfully added the Server to the Control Server configuration document.")
            actionResponse.SetResponse(ResponseStatus.Success, ResponseIndex.CoreEngineOperationSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Catch ex As Exception
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerToConfigFile", String.Format("The exception {0} occurred while attempting to update the Control Server configuration document.", ex.Message))
            actionResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.GenericError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            actionResponse.AdvancedErrors = String.Format("An exception occurred while attempting add the Server (IP Address: {0}, NetBios Name: {1}) to the Control Server Configuation document at {2}: {3}", IpAddress, NetBiosName, ControlServerDocumentLocation, ex.StackTrace)
        End Try

        Return actionResponse
    End Function

    ''' <summary>
    ''' Removes the server element with the matching IpAddress from the in-memory document. A server
    ''' that is not present still counts as removed, so repeated calls succeed. The unregister
    ''' failure code comes only when the file at ControlServerDocumentLocation does not exist on
    ''' disk. The removal is not written out here.
    ''' </summary>
    Friend Function RemoveServerFromConfigFile(ByVal IpAddress As String) As Result
        Dim actionResponse As New Result()
        Dim serverNode As XmlNode = Nothing
        Dim itemRemoved As Boolean = False

        Try
            ' The guard checks the file on disk, not the in-memory document. If the file exists
            ' while ControlServerConfigDocument is Nothing, the selection throws and a generic
            ' failure is returned.
            If File.Exists(ControlServerDocumentLocation) Then
                serverNode = ControlServerConfigDocument.SelectSingleNode(String.Format("//control_panel_configuration/servers/server[@IpAddress='{0}']", IpAddress))

                If (serverNode Is Nothing) Then
                    itemRemoved = True
                Else
                    serverNode.ParentNode.RemoveChild(serverNode)
                    itemRemoved = True
                End If
            End If
            If (itemRemoved) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServerFromConfigFile", "Successfully removed the Server from configuration document.")
                actionResponse.SetResponse(ResponseStatus.Success, ResponseIndex.CoreEngineUnregisterServerSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServerFromConfigFile", "Failed to remove the Server from configuration document.")
                actionResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.CoreEngineUnregisterServerError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            End If
        Catch ex As Exception
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServerFromConfigFile", String.Format("The exception {0} occurred while attempting to remove the Server from the configuration document.", ex.Message))
            actionResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.GenericError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            actionResponse.AdvancedErrors = String.Format("An exception occurred while attempting remove the Server with IP Address {0} from the Control Server Configuation document at {1}: {2}", IpAddress, ControlServerDocumentLocation, ex.StackTrace)
        End Try

        Return actionResponse
    End Function

    ''' <summary>
    ''' Inserts or updates a server_extension element under the server whose IpAddress equals
    ''' ParentServerRef.CommunicationIp, creating the server_extensions container on first use. The
    ''' server element must already exist: otherwise serverNode is Nothing, the next
    ''' SelectSingleNode throws, and a generic failure results. Unlike AddServerToConfigFile, a
    ''' missing document gives the NoFile failure instead of success.
    ''' </summary>
    Friend Shared Function AddServerExtensionToConfigFile(ByRef ParentServerRef As Server, ByVal ExtensionGuid As Guid, ByVal Version As String, ByVal IsRefreshRequired As Boolean, ByVal IsForcedRefresh As Boolean, ByVal LastSynchronisedDateUTC As Long) As Result
        Dim actionResponse As New Result()
        Dim serverNode As XmlNode = Nothing
        Dim serverExtensionsNode As XmlNode = Nothing
        Dim serverExtensionNode As XmlNode = Nothing
        Dim serverExtensionAttribute As XmlAttribute = Nothing

        Try
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerExtensionToConfigFile", String.Format("Attempting to add Server Extension with parameters (Guid: {0}, Version: {1}, Refresh Required: {2}, Forced Refresh: {3}, Last Synchronised Date: {4}).", ExtensionGuid.ToString().ToUpper(), Version, IsRefreshRequired, IsForcedRefresh, LastSynchronisedDateUTC.ToString()))
            If (Not ControlServerConfigDocument Is Nothing) Then
                serverNode = ControlServerConfigDocument.SelectSingleNode(String.Format("//control_panel_configuration/servers/server[@IpAddress='{0}']", ParentServerRef.CommunicationIp))
                serverExtensionsNode = serverNode.SelectSingleNode("./server_extensions")

                If (serverExtensionsNode Is Nothing) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerExtensionToConfigFile", "Creating server_extensions node.")
                    serverExtensionsNode = ControlServerConfigDocument.CreateElement("server_extensions")
                    serverNode.AppendChild(serverExtensionsNode)
                End If

                ' Each Guid has only one element, with Version kept as an attribute, so
                ' registering a new Version of the same Guid overwrites the old entry.
                ' Guid.ToString gives lower-case hyphenated text, which is upper-cased both when
                ' stored and when looked up so that the two forms match, for example "ab12…"
                ' stored and searched as "AB12…".
                serverExtensionNode = serverExtensionsNode.SelectSingleNode(String.Format("./server_extension[@Guid='{0}']", ExtensionGuid.ToString().ToUpper()))
                '' Check to see if this is a new server extension...
                If (serverExtensionNode Is Nothing) Then
                    '' It is...
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerExtensionToConfigFile", String.Format("Adding Server Extension (Guid: {0}, Version: {1}) to Server Node (Ip Address: {2}, NetBios Name: {3}).", ExtensionGuid.ToString().ToUpper(), Version, ParentServerRef.CommunicationIp, ParentServerRef.Name))
                    serverExtensionNode = ControlServerConfigDocument.CreateElement("server_extension")
                    '' Guid
                    serverExtensionAttribute = ControlServerConfigDocument.CreateAttribute("Guid")
                    serverExtensionAttribute.Value = ExtensionGuid.ToString().ToUpper()
                    serverExtensionNode.Attributes.Append(serverExtensionAttribute)
                    '' Version
                    serverExtensionAttribute = ControlServerConfigDocument.CreateAttribute("Version")
                    serverExtensionAttribute.Value = Version
                    serverExtensionNode.Attributes.Append(serverExtensionAttribute)
                    '' IsRefreshRequired
                    serverExtensionAttribute = ControlServerConfigDocument.CreateAttribute("IsRefreshRequired")
                    serverExtensionAttribute.Value = IsRefreshRequired.ToString()
                    serverExtensionNode.Attributes.Append(serverExtensionAttribute)
                    '' IsForcedRefresh
                    serverExtensionAttribute = ControlServerConfigDocument.CreateAttribute("IsForcedRefresh")
                    serverExtensionAttribute.Value = IsForcedRefresh.ToString()
                    serverExtensionNode.Attributes.Append(serverExtensionAttribute)
                    '' LastSynchronisedDate
                    serverExtensionAttribute = ControlServerConfigDocument.CreateAttribute("LastSynchronisedDate")

                    '' At this point we need to set the last Synchronised date attribute in a different manner...
                    If (LastSynchronisedDateUTC = -1) Then
                        serverExtensionAttribute.Value = String.Empty
                    Else
                        serverExtensionAttribute.Value = LastSynchronisedDateUTC.ToString()
                    End If

                    serverExtensionNode.Attributes.Append(serverExtensionAttribute)
                    serverExtensionsNode.AppendChild(serverExtensionNode)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerExtensionToConfigFile", String.Format("Updating Server Extension (Guid: {0}, Version: {1}) to Server Node (Ip Address: {2}, NetBios Name: {3}).", ExtensionGuid.ToString().ToUpper(), Version, ParentServerRef.CommunicationIp, ParentServerRef.Name))
                    '' Update the server extension that may already exist...
                    '' Version
                    serverExtensionNode.Attributes("Version").Value = Version
                    '' IsRefreshRequired
                    serverExtensionNode.Attributes("IsRefreshRequired").Value = IsRefreshRequired.ToString()
                    '' IsForcedRefresh
                    serverExtensionNode.Attributes("IsForcedRefresh").Value = IsForcedRefresh.ToString()
                    '' LastSynchronisedDate
                    If (LastSynchronisedDateUTC = -1) Then
                        ' Unlike the server update branch, -1 here clears an existing date to an
                        ' empty string instead of keeping it.
                        serverExtensionNode.Attributes("LastSynchronisedDate").Value = String.Empty
                    Else
                        serverExtensionNode.Attributes("LastSynchronisedDate").Value = LastSynchronisedDateUTC.ToString()
                    End If
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerExtensionToConfigFile", "Successfully added the Server Extension to the Control Server configuration document.")
                actionResponse.SetResponse(ResponseStatus.Success, ResponseIndex.CoreEngineRegisterServerExtensionSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                ' This branch is reached when the in-memory document is Nothing, although the
                ' message speaks of the file.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerExtensionToConfigFile", String.Format("The Control Server configuration document {0} does not exist.", ControlServerDocumentLocation))
                actionResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.CoreEngineRegisterServerExtensionNoFile, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            End If
        Catch ex As Exception
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServerExtensionToConfigFile", String.Format("The exception {0} occurred while attempting to update the Control Server Configuration document.", ex.Message))
            actionResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.GenericError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            actionResponse.AdvancedErrors = String.Format("An exception occurred while attempting add the Server Extension (Guid: {0}, Version: {1}) to the Control Server Configuation document at {2}: {3}", ExtensionGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation, ex.StackTrace)
        End Try

        Return actionResponse
    End Function

    ''' <summary>
    ''' Removes the extension element that matches server IP, upper-cased Guid and Version together.
    ''' If the stored Version differs, nothing matches, success is still reported and the element
    ''' stays. Failure is returned only when ControlServerConfigDocument is Nothing. The removal is
    ''' not written to disk here.
    ''' </summary>
    Friend Function RemoveServerExtensionFromConfigFile(ByRef ParentServerRef As Server, ByVal ExtensionGuid As Guid, ByVal Version As String) As Result
        Dim actionResponse As New Result()
        Dim serverExtensionNode As XmlNode = Nothing
        Dim itemRemoved As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServerExtensionFromConfigFile", String.Format("Attempting removal of Server Extension (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ExtensionGuid.ToString().ToUpper(), Version))
        Try
            If Not (ControlServerConfigDocument Is Nothing) Then
                ' Example: an element stored with Guid "AB12…" and Version "2.0" is removed by a
                ' call passing that Guid with "2.0", but a call passing "1.0" leaves it in place.
                serverExtensionNode = ControlServerConfigDocument.SelectSingleNode(String.Format("//control_panel_configuration/servers/server[@IpAddress='{0}']/server_extensions/server_extension[@Guid='{1}' and @Version='{2}']", ParentServerRef.CommunicationIp, ExtensionGuid.ToString().ToUpper(), Version))

                If (serverExtensionNode Is Nothing) Then
                    itemRemoved = True
                Else
                    serverExtensionNode.ParentNode.RemoveChild(serverExtensionNode)
                    itemRemoved = True
                End If
            End If
            If (itemRemoved) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServerExtensionFromConfigFile", String.Format("Successfully removed Server Extension (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ExtensionGuid.ToString().ToUpper(), Version))
                actionResponse.SetResponse(ResponseStatus.Success, ResponseIndex.CoreEngineUnregisterServerExtensionSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServerExtensionFromConfigFile", String.Format("Failed to remove Server Extension (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ExtensionGuid.ToString().ToUpper(), Version))
                actionResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.CoreEngineUnregisterServerExtensionFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            End If
        Catch ex As Exception
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServerExtensionFromConfigFile", String.Format("The exception {0} occurred while attempting remove the Server Extension (Guid: {1}, Version: {2}) from the Control Server Configuation document at {3}.", ex.Message, ExtensionGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation))
            actionResponse.SetResponse(ResponseStatus.Failure, ResponseIndex.GenericError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            actionResponse.AdvancedErrors = String.Format("The exception {0} occurred while attempting remove the Server Extension (Guid: {1}, Version: {2}) from the Control Server Configuation document at {3}: {4}", ex.Message, ExtensionGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation, ex.StackTrace)
        End Try

        Return actionResponse
    End Function
#End Region

#End Region

End Class
