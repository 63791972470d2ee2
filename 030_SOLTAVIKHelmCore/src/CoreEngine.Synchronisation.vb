Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Xml
Imports SOLTAVIK.Helm.Licensing
Imports System.Runtime.InteropServices

#Region "Control Server"
Partial Public NotInheritable Class CoreEngine

#Region "Constants"

#End Region

#Region "Delegates"

    ''' <summary>
    ''' This delegate is used to communicate synchronously or asynchronously with a server.
    ''' </summary>
    ''' <param name="Command">The xml command document.</param>
    ''' <param name="ServerRef">A reference to the server object.</param>
    ''' <returns>The results.</returns>
    Private Delegate Function ServerDelegate(ByVal Command As XmlDocument, ByRef ServerRef As Server) As Result

    ''' <summary>
    ''' This delegate is used to synchronise the Control Server with a particular Server.
    ''' </summary>
    Private Delegate Sub SynchroniseControlServerDelegate()


#End Region

#Region "Instance Methods"



#Region "Service Extensions"

    ''' <summary>
    ''' This method returns a reference to the node that identifies the extension as being associated to the server within the configuration file.
    ''' </summary>
    ''' <param name="ExtensionGuid">The unique identifier of the Service Extension.</param>
    ''' <param name="ParentServerRef">A reference to the service to which the Service Extension is linked.</param>
    ''' <param name="Version">The version of the Service Extension.</param>
    ''' <returns>A reference to the node that identifies the extension as being associated to the server within the configuration file.</returns>
    ''' <remarks>Even if the control server is not being synchronised, during the creation of a service, it will send a command
    ''' to the server it is being created on, if for some reason that connection message to the server is not acknowledged.
    ''' We will still need to check whether the service extension is mapped to the server to determine when to send a custom
    ''' install command for the extension, just in case something has gone wrong on the server side, to keep the errors at
    ''' bay.</remarks>
    Friend Function GetServiceExtensionFromConfigFile(ByRef ParentServerRef As Service, _
                                                      ByVal ExtensionGuid As Guid, _
                                                      ByVal Version As String) As XmlNode

        ' The path nests the server by communication IP, the service by provider guid and
        ' version, and the extension by guid and version. Guids are upper-cased because XPath
        ' compares attribute values as exact strings.
        Dim sPath As New StringBuilder
        Dim nNode As XmlNode = Nothing

        Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetServiceExtensionFromConfigFile", String.Format("Retrieving Service Extension (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ExtensionGuid.ToString.ToUpper, Version))

        Try

            ' The existence check is made on the file on disk, but the query runs against the
            ' loaded ControlServerConfigDocument.
            If File.Exists(ControlServerDocumentLocation) = True Then

                sPath.AppendFormat("control_panel_configuration/servers/server[@IpAddress='{0}']", ParentServerRef.ParentServer.CommunicationIp)
                sPath.AppendFormat("/services/service[@Guid='{0}' and @Version='{1}']", ParentServerRef.ProviderGuid.ToString.ToUpper, ParentServerRef.Version)
                sPath.AppendFormat("/service_extensions/service_extension[@Guid='{0}' and @Version='{1}']", ExtensionGuid.ToString.ToUpper, Version)

                ' When several nodes match, SelectSingleNode returns the first in document
                ' order.
                nNode = ControlServerConfigDocument.SelectSingleNode(sPath.ToString)

                If nNode Is Nothing = True Then
                    Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetServiceExtensionFromConfigFile", "Unable to find a matching Service Extension in the Control Server Configuration document.")
                Else
                    Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetServiceExtensionFromConfigFile", "Found a matching Service Extension in the Control Server Configuration document.")
                End If

            Else
                Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetServiceExtensionFromConfigFile", String.Format("The Control Server Configuration document {0} does not exist. The Control Server will be Synchronised.", ControlServerDocumentLocation))
            End If
        Catch ex As Exception

            Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetServiceExtensionFromConfigFile", String.Format("The exception {0} occurred while attempting to retrieve a Server Extension from the Control Server Configuration document.", ex.Message))

        End Try

        ' Nothing is returned for a missing file, for no match and for an exception alike, so
        ' callers cannot tell these cases apart.
        Return nNode
    End Function

    ''' <summary>
    ''' Executes the specified tasks via the Broker.
    ''' </summary>
    ''' <param name="Tasks">The tasks to execute.</param>
    ''' <returns>The results of the Broker.</returns>
    Friend Function ExecuteBrokerTasks(ByVal Tasks As TaskCollection) As Result

        Dim oBroker As HelmBroker = Nothing
        Dim oCachingDocument As XmlDocument = Nothing
        Dim oResult As Result = Nothing

        Log.Debug(Constants.AssemblyName, CLASS_NAME, "ExecuteBrokerTasks", "Executing the specified tasks via the Broker.")

        Try

            oBroker = New HelmBroker
            oResult = oBroker.Execute(Tasks.Xml)

            ' Synchronisation follows only a broker result whose ErrorCode is -1, and only
            ' when auto-synchronise is on.
            If oResult.ErrorCode = -1 Then

                If GetInstance().IsAutoSynchronise Then

                    ' A result without a CachingDocument is returned without any
                    ' synchronisation.
                    oCachingDocument = oResult.GetXml("CachingDocument")

                    If Not oCachingDocument Is Nothing Then
                        ' The synchronisation result is attached as a child, so the broker
                        ' result's own status is left unchanged.
                        oResult.AppendChild(GetInstance().Synchronise(oCachingDocument))
                    End If
                End If
            End If

        Catch ex As Exception

            Log.Debug(Constants.AssemblyName, CLASS_NAME, "ExecuteBrokerTasks", String.Format("The exception {0} occurred while attempting to Execute the Broker Commands.", ex.Message))
            ' Any partial broker result is discarded, and the stack trace is kept in
            ' AdvancedErrors.
            oResult = New Result
            oResult.SetResponse(ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting Execute the Broker Commands : {0}", ex.StackTrace)

        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Synchronises the Control Server with the server described by the update document.
    ''' </summary>
    ''' <param name="UpdateDocument">The configuration cache document sent by the server.</param>
    ''' <returns>The results of the synchronisation.</returns>
    Friend Function Synchronise(ByVal UpdateDocument As XmlDocument) As Result

        Dim oResult As New Result
        Dim oTempResult As Result = Nothing
        Dim nCache As XmlNode = Nothing
        Dim nNode As XmlNode = Nothing
        Dim oNodeList As XmlNodeList = Nothing
        Dim sNetBiosName As String = String.Empty
        Dim sIpAddress As String = String.Empty
        Dim oServer As Server = Nothing
        Dim oServerExtension As ServerExtension = Nothing
        Dim oServiceExtension As ServiceExtension = Nothing
        Dim oProviderExtension As ProviderExtension = Nothing
        Dim oExtensionKeys As List(Of String) = Nothing
        Dim gExtensionGuid As Guid = Nothing
        Dim sVersion As String
        Dim iIndex As Integer = 0
        Dim iLastIndex As Integer
        Dim iServerExtensionCount As Integer = 0
        Dim iServiceCount As Integer = 0
        Dim iServiceExtensionCount As Integer = 0
        Dim oService As Service

        Log.Debug(Constants.AssemblyName, CLASS_NAME, "Synchronise", "Attempting to set the synchronisation settings.")

        Try

            ' The cache root must carry NetBiosName, IpAddress and CreationDate. A missing
            ' attribute throws, and the handler below turns that into a failed result with
            ' code 1.
            nCache = UpdateDocument.SelectSingleNode("configuration_cache")
            sNetBiosName = nCache.Attributes("NetBiosName").Value
            sIpAddress = nCache.Attributes("IpAddress").Value

            oTempResult = ServerEngine.GetServer(sNetBiosName, sIpAddress, oServer)

            If oTempResult.Status = ResponseStatus.Success AndAlso Not oServer Is Nothing Then

                ' CreationDate is compared as raw ticks with the server's last synchronised
                ' time. When they are equal the whole comparison below is skipped, all three
                ' counts stay at zero, and only UpdateConfigSettings runs.
                If oServer.LastSynchronisedDateUTC.Ticks <> Long.Parse(nCache.Attributes("CreationDate").Value) Then

                    oNodeList = nCache.SelectNodes("./server_extensions/server_extension")
                    oExtensionKeys = New List(Of String)(oNodeList.Count)

                    For Each nNode In oNodeList

                        gExtensionGuid = New Guid(nNode.Attributes("Guid").Value)
                        sVersion = nNode.Attributes("Version").Value
                        oExtensionKeys.Add(gExtensionGuid.ToString.ToUpper & "," & sVersion)

                        oServerExtension = oServer.Extensions.Entry(gExtensionGuid, sVersion, oServer.ServerId)

                        If oServerExtension Is Nothing Then

                            ' When the server does not yet hold this extension, it is
                            ' retrieved, updated and then added to the configuration document.
                            ' A failed retrieve or add stops the server extension loop. A
                            ' failed update is recorded and the loop carries on.
                            oTempResult = ServerExtensionEngine.RetrieveServerExtension(oServer, gExtensionGuid, sVersion, oServerExtension, True)

                            If oTempResult.Status = ResponseStatus.Success Then

                                oTempResult = ServerExtensionEngine.UpdateServerExtension(Nothing, oServerExtension, oServer, True, True, False)

                                If oTempResult.Status = ResponseStatus.Success Then

                                    oTempResult = AddServerExtensionToConfigFile(oServer, oServerExtension.ExtensionGuid, oServerExtension.Version, True, True, -1)

                                    If oTempResult.Status = ResponseStatus.Success Then
                                        iServerExtensionCount += 1
                                    Else
                                        oResult.AppendChild(oTempResult)
                                        Exit For
                                    End If
                                Else
                                    oResult.AppendChild(oTempResult)
                                End If
                            Else
                                oResult.AppendChild(oTempResult)
                                Exit For
                            End If
                        Else
                            ' An extension the server already holds is rewritten only when the
                            ' cache marks it as modified after the last synchronisation. The
                            ' comparison is strict, so equal ticks count as already
                            ' synchronised.
                            If oServer.LastSynchronisedDateUTC.Ticks < Long.Parse(nNode.Attributes("LastModifiedDate").Value) Then

                                oTempResult = AddServerExtensionToConfigFile(oServer, oServerExtension.ExtensionGuid, oServerExtension.Version, True, False, -1)

                                If oTempResult.Status = ResponseStatus.Success Then
                                    iServerExtensionCount += 1
                                Else
                                    oResult.AppendChild(oTempResult)
                                    Exit For
                                End If
                            End If
                        End If
                    Next

                    iLastIndex = oServer.Extensions.Count - 1
                    iIndex = 0

                    ' After a successful Delete the index stays put and the upper bound drops
                    ' by one, so the entry that moved into this position is checked next.
                    ' After a failed Delete the index advances, so the loop still ends. For
                    ' example, with three extensions where only the middle one is absent from
                    ' the cache: index 0 is kept and moves to 1, the delete at 1 succeeds and
                    ' the bound falls from 2 to 1, then index 1 is checked again, kept, and
                    ' the loop ends.
                    Do While iIndex <= iLastIndex

                        oServerExtension = oServer.Extensions(iIndex)

                        If oExtensionKeys.Contains(oServerExtension.ExtensionGuid.ToString.ToUpper & "," & oServerExtension.Version) Then
                            iIndex += 1
                        Else
                            oTempResult = oServerExtension.Delete()

                            If oTempResult.Status = ResponseStatus.Success Then
                                iLastIndex -= 1
                            Else
                                oResult.AppendChild(oTempResult)
                                iIndex += 1
                            End If
                        End If
                    Loop

                    ' The services come from the server object, not from the cache. Each
                    ' service's provider is looked up in the cache's providers list to read
                    ' its LastModifiedDate.
                    For Each oService In oServer.Services

                        Dim bServiceReady As Boolean = True
                        nNode = nCache.SelectSingleNode(String.Format("./providers/provider[@Guid='{0}']", oService.ProviderGuid.ToString.ToUpper))

                        If oServer.LastSynchronisedDateUTC.Ticks < Long.Parse(nNode.Attributes("LastModifiedDate").Value) Then

                            oTempResult = AddServiceToConfigFile(oServer, oService.ProviderGuid, oService.Version, True, False, -1)
                            bServiceReady = (oTempResult.Status = ResponseStatus.Success)

                            If oTempResult.Status = ResponseStatus.Success Then
                                iServiceCount += 1
                            Else
                                oResult.AppendChild(oTempResult)
                                Exit For
                            End If
                        End If

                        ' The flag tested here reflects only this service's re-add, when
                        ' one ran just above.
                        If bServiceReady Then

                            ' This selects each provider_extension whose supported_providers
                            ' list names this service's provider. An XPath node-set holds no
                            ' duplicates, so an extension listing the provider twice is still
                            ' returned once.
                            oNodeList = nCache.SelectNodes(String.Format("./provider_extensions/provider_extension/supported_providers/provider[@Guid='{0}']/ancestor::provider_extension", oService.ProviderGuid.ToString.ToUpper))

                            ' An Exit For inside this loop leaves only the extension loop for
                            ' the current service. The outer loop then moves on to the next
                            ' service.
                            For Each nNode In oNodeList

                                gExtensionGuid = New Guid(nNode.Attributes("Guid").Value)
                                sVersion = nNode.Attributes("Version").Value

                                oServiceExtension = oService(gExtensionGuid, sVersion)

                                If oServiceExtension Is Nothing Then

                                    oTempResult = ProviderExtensionEngine.GetProviderExtension(oServer, gExtensionGuid, sVersion, oProviderExtension, True)

                                    If oTempResult.Status = ResponseStatus.Success Then

                                        ' A failed Create is recorded and the next extension
                                        ' is tried. A failed provider extension lookup or a
                                        ' failed configuration add ends this service's
                                        ' extension loop.
                                        oTempResult = ServiceExtensionEngine.GetInstance().Create(oService, oProviderExtension, oServiceExtension)

                                        If oTempResult.Status = ResponseStatus.Success Then

                                            oTempResult = AddServiceExtensionToConfigFile(oService, oProviderExtension.ExtensionGuid, oProviderExtension.Version, True, False, -1)

                                            If oTempResult.Status = ResponseStatus.Success Then
                                                iServiceExtensionCount += 1
                                            Else
                                                oResult.AppendChild(oTempResult)
                                                Exit For
                                            End If
                                        Else
                                            oResult.AppendChild(oTempResult)
                                        End If
                                    Else
                                        oResult.AppendChild(oTempResult)
                                        Exit For
                                    End If
                                Else
                                    If oServer.LastSynchronisedDateUTC.Ticks < Long.Parse(nNode.Attributes("LastModifiedDate").Value) Then

                                        oTempResult = AddServiceExtensionToConfigFile(oService, oServiceExtension.ProviderGuid, oServiceExtension.Version, True, False, -1)

                                        If oTempResult.Status = ResponseStatus.Success Then
                                            iServiceExtensionCount += 1
                                        Else
                                            oResult.AppendChild(oTempResult)
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

                ' This runs only when nothing needed synchronising, including the case where
                ' CreationDate matched. Only a Failed status from UpdateConfigSettings is
                ' recorded.
                If iServerExtensionCount + iServiceCount + iServiceExtensionCount = 0 Then

                    Log.Debug(Constants.AssemblyName, CLASS_NAME, "Synchronise", String.Format("Analysis of Server {0} complete... All modules are synchronised.", oServer.Key))

                    oTempResult = oServer.UpdateConfigSettings()

                    If oTempResult.Status = ResponseStatus.Failed Then
                        oResult.AppendChild(oTempResult)
                    End If
                Else
                    Log.Debug(Constants.AssemblyName, CLASS_NAME, "Synchronise", String.Format("Analysis of Server {0} complete... There are {1} Server Extensions, {2} Services and {3} Service Extensions to be synchronised.", oServer.Key, iServerExtensionCount, iServiceCount, iServiceExtensionCount))
                End If

                ' The commit runs whenever the server was found, and its status alone decides
                ' success at the end. Failures appended as children earlier do not change the
                ' top-level status.
                oTempResult = CommitConfigFileChanges()
            Else
                Log.Debug(Constants.AssemblyName, CLASS_NAME, "Synchronise", String.Format("Failed to retrieve the Server (NetBios Name: {0}, Ip Address: {1}) from the database.", sNetBiosName, sIpAddress))
                oResult.AppendChild(oTempResult)
            End If

            If oTempResult.Status = ResponseStatus.Success Then
                Log.Debug(Constants.AssemblyName, CLASS_NAME, "Synchronise", String.Format("Successfully Synchronised the Control Server with Server (NetBios Name: {0}, IpAddress {1}).", sNetBiosName, sIpAddress))
                oResult.SetResponse(ResponseStatus.Success, 31, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("netbiosname={0}|ipaddress={1}", sNetBiosName, sIpAddress))
            Else
                Log.Debug(Constants.AssemblyName, CLASS_NAME, "Synchronise", String.Format("Failed to Synchronise the Control Server with Server (NetBios Name: {0}, IpAddress {1}).", sNetBiosName, sIpAddress))
                oResult.SetResponse(ResponseStatus.Failed, 32, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("netbiosname={0}|ipaddress={1}", sNetBiosName, sIpAddress))
                oResult.AppendChild(oTempResult)
            End If

        Catch ex As Exception

            Log.Debug(Constants.AssemblyName, CLASS_NAME, "Synchronise", String.Format("The exception {0} occurred while attempting to Synchronise the Control Server with Server (NetBios Name: {1}, IpAddress {2})", ex.Message, sNetBiosName, sIpAddress))
            oResult.SetResponse(ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting Synchronise the Control Server with Server (NetBios Name: {0}, IpAddress {1}): {2}", sNetBiosName, sIpAddress, ex.StackTrace)

        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' This returns True only when at least one value node is found. Otherwise
    ''' PossibleValuesRef is left as passed, except where an exception occurs part way through
    ''' filling it.
    ''' </summary>
    Friend Function GetMessagePluginPropertyOptions(ByVal ParameterName As String, ByVal PluginGuid As Guid, ByVal MessageType As MessagePropertyTypeEnum, ByRef PossibleValuesRef As Enumerator) As Boolean

        Dim bResult As Boolean = False
        Dim sPath As New StringBuilder
        Dim oXmlDocument As XmlDocument
        Dim nNode As XmlNode = Nothing
        Dim oNodeList As XmlNodeList = Nothing

        Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetMessagePluginPropertyOptions", "Attempting to retrieve the Message Plugin Property Options.")

        ' Forward slashes become backslashes and trailing backslashes are trimmed, so the
        ' appended segment never doubles a separator. For example, "C:/Helm/" becomes
        ' "C:\Helm\NotificationPlugins\{GUID}\config.xml". The registry read sits outside the
        ' Try, so its exceptions reach the caller.
        sPath.Append(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath").Replace("/"c, "\"c).TrimEnd(New Char(0) {"\"c}))
        sPath.AppendFormat("\NotificationPlugins\{0}\config.xml", PluginGuid.ToString.ToUpper)

        Try

            If File.Exists(sPath.ToString) = True Then

                oXmlDocument = New XmlDocument
                oXmlDocument.Load(sPath.ToString)

                ' Source and destination properties are read from separate parameter branches
                ' of the plugin's config.xml.
                Select Case MessageType

                    Case MessagePropertyTypeEnum.SourceProperty
                        oNodeList = oXmlDocument.SelectNodes(String.Format("configuration/settings/source_parameters/source_parameter[@Name='{0}']/values/value", ParameterName))

                    Case MessagePropertyTypeEnum.DestinationProperty
                        oNodeList = oXmlDocument.SelectNodes(String.Format("configuration/settings/destination_parameters/destination_parameter[@Name='{0}']/values/value", ParameterName))

                End Select

                ' An empty match returns False without a log entry.
                If oNodeList.Count <> 0 Then

                    PossibleValuesRef = New Enumerator(ParameterName)

                    For Each nNode In oNodeList
                        ' Every value node needs NativeName, Name and Value attributes. A
                        ' missing one throws after PossibleValuesRef has already been
                        ' replaced, and the method then returns False.
                        PossibleValuesRef.Values.Add(New EnumeratorValue(nNode.Attributes("NativeName").Value, nNode.Attributes("Name").Value, nNode.Attributes("Value").Value))
                    Next

                    Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetMessagePluginPropertyOptions", String.Format("The possible values for parameter {0} in Plugin Guid {1} successfully retrieved.", ParameterName, PluginGuid.ToString))
                    bResult = True
                End If
            Else
                Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetMessagePluginPropertyOptions", String.Format("The configuration document {0} for the Plugin Guid {1} could not be found.", sPath.ToString, PluginGuid.ToString))
                bResult = False
            End If
        Catch Ex As Exception

            Log.Debug(Constants.AssemblyName, CLASS_NAME, "GetMessagePluginPropertyOptions", String.Format("The exception {0} occurred while attempting to retrieve the parameter {1} for Plugin Guid {2}", Ex.Message, ParameterName, PluginGuid.ToString))
            bResult = False

        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' This returns True when a server node was added or its flag changed. It returns False
    ''' when the flag already held the requested value or the add failed.
    ''' </summary>
    Friend Function SetServerSynchronisationStatus(ByRef ServerRef As Server, ByVal SynchronisationStatus As Boolean) As Boolean

        Dim bResult As Boolean = False
        Dim nNode As XmlNode = Nothing

        Log.Debug(Constants.AssemblyName, CLASS_NAME, "SetServerSynchronisationStatus", String.Format("Attempting to set the Synchronisation Status for Server (IpAddress: {0}).", ServerRef.CommunicationIp))

        nNode = GetServerFromConfigFile(ServerRef.CommunicationIp)

        If nNode Is Nothing = True Then
            bResult = (AddServerToConfigFile(ServerRef.CommunicationIp, ServerRef.Name, True, True, True, 0).Status = ResponseStatus.Success)

        Else
            ' The stored attribute is compared with Boolean.ToString, that is "True" or
            ' "False", as a case-sensitive string.
            If nNode.Attributes("IsSynchronising").Value <> SynchronisationStatus.ToString Then
                ' Only the loaded document is changed here. Nothing in this method writes the
                ' file.
                nNode.Attributes("IsSynchronising").Value = SynchronisationStatus.ToString
                bResult = True
            End If
        End If

        Return bResult
    End Function

#End Region

#Region "System Control"

    ''' <summary>
    ''' An empty string succeeds with code 33 without calling the broker, the same code a real
    ''' delete returns. Passing Nothing throws at the Length check.
    ''' </summary>
    Friend Function DeleteInterfaces(ByVal InterfaceDetails As String) As Result

        Dim oResult As New Result
        Dim oBrokerResult As Result = Nothing
        Dim oTasks As New TaskCollection
        Dim oParameters As New ParameterPropertyCollection

        Log.Debug(Constants.AssemblyName, CLASS_NAME, "DeleteInterfaces", String.Format("Attempting to delete interface files {0}.", InterfaceDetails))

        If InterfaceDetails.Length = 0 Then

            Log.Debug(Constants.AssemblyName, CLASS_NAME, "DeleteInterfaces", "There were no interface files to delete.")
            oResult.SetResponse(ResponseStatus.Success, 33, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return oResult
        End If

        ' The whole list is sent as one FileList parameter, and its format is left to the
        ' receiving task.
        oParameters.Add("FileList", InterfaceDetails)
        oTasks.Add("DeleteInterfaces", SystemSetting.ControlServer, oParameters, True)

        Log.Debug(Constants.AssemblyName, CLASS_NAME, "DeleteInterfaces", "Attempting to issue delete interface files command via the broker.")

        ' Because the call goes through ExecuteBrokerTasks, it may also trigger an automatic
        ' synchronisation.
        oBrokerResult = ExecuteBrokerTasks(oTasks)

        If oBrokerResult.Status = ResponseStatus.Success Then

            Log.Debug(Constants.AssemblyName, CLASS_NAME, "DeleteInterfaces", "Successfully deleted interface file via the Broker.")
            oResult.SetResponse(ResponseStatus.Success, 33, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else

            Log.Debug(Constants.AssemblyName, CLASS_NAME, "DeleteInterfaces", "Failed to delete interface files via the broker.")
            ' A failure is reported with code 34, and the broker result is attached so its
            ' details reach the caller.
            oResult.SetResponse(ResponseStatus.Failed, 34, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            oResult.AppendChild(oBrokerResult)
        End If

        Return oResult

    End Function

#End Region

#End Region


End Class

#Region "Constants"

''' <summary>
''' Contains constants used throughout the core engine.
''' </summary>
Public NotInheritable Class Constants

    ''' <summary>
    ''' The file name of this assembly.
    ''' </summary>
    Friend Const AssemblyName As String = "SOLTAVIK.Helm.Core.dll"
    Friend Const CoreDLL As String = AssemblyName

    ''' <summary>
    ''' These are fixed status strings.
    ''' </summary>
    Friend Const UNAVAILABLE As String = "Unavailable"
    Friend Const INSTALL As String = "Install"
    Friend Const UNINSTALL As String = "Uninstall"

    ''' <summary>
    ''' A limit of -1 means unlimited, and 0 means no usage.
    ''' </summary>
    Friend Const UNLIMITED As Integer = -1
    Friend Const ZERO_USAGE As Integer = 0
    '''<summary>
    ''' Represents the Domain Parameter.
    ''' </summary>
    Public Const DOMAIN_PARAMETER As String = "#%PARAM%#"
    ''' <summary>
    ''' Represents the custom "String" parameter type.
    ''' </summary>
    Friend Const [STRING] As String = "String"

    ''' <summary>
    ''' The null guid.
    ''' </summary>
    Public Const NullGuid As String = "00000000-0000-0000-0000-000000000000"

    ''' <summary>
    ''' Provider Type with a zero value.
    ''' </summary>
    Public Const ProviderTypeNone As Integer = 0

    ''' <summary>
    ''' These are file names only, with no path. Callers supply the directory.
    ''' </summary>
    Friend Const ActionFile As String = "NotificationActions.xml"
    Friend Const TagTextFile As String = "TagText.xml"
    Friend Const TemplateFile As String = "templates.xml"

    ''' <summary>
    ''' Provider Type value for providers.
    ''' </summary>
    Public Const ProviderType As Integer = 999
    ''' <summary>
    ''' Provider Type value for provider extensions.
    ''' </summary>
    Public Const ProviderExtensionType As Integer = 2000

    ''' <summary>
    ''' Provider Type value for a provider backup.
    ''' </summary>
    Public Const ProviderBackupType As Integer = 1000

    Friend Const County As String = "County"

#Region "Provider"

    ''' <summary>
    ''' Represents the CreateDomainAlias Broker Command.
    ''' </summary>
    Friend Const CreateDomainAlias As String = "CreateDomainAlias"

    ''' <summary>
    ''' Represents the Backup Broker Command.
    ''' </summary>
    Friend Const Backup As String = "Backup"

    ''' <summary>
    ''' Represents the CreateARecord Broker Command.
    ''' </summary>
    Friend Const CreateARecord As String = "CreateARecord"

    ''' <summary>
    ''' Represents the CreateCNAMERecord Broker Command.
    ''' </summary>
    Friend Const CreateCNAMERecord As String = "CreateCNAMERecord"

    ''' <summary>
    ''' Represents the CreateMXRecord Broker Command.
    ''' </summary>
    Friend Const CreateMXRecord As String = "CreateMXRecord"

    ''' <summary>
    ''' Represents the CreateNSRecord Broker Command.
    ''' </summary>
    Friend Const CreateNSRecord As String = "CreateNSRecord"

    ''' <summary>
    ''' Represents the CreateTXTRecord Broker Command.
    ''' </summary>
    Friend Const CreateTXTRecord As String = "CreateTXTRecord"

    ''' <summary>
    ''' Represents the RemoveDomainAlias Broker Command.
    ''' </summary>
    Friend Const RemoveDomainAlias As String = "RemoveDomainAlias"

    ''' <summary>
    ''' Represents the Diagnose Broker Command.
    ''' </summary>
    Friend Const Diagnose As String = "Diagnose"

    ''' <summary>
    ''' Represents the RemoveARecord Broker Command.
    ''' </summary>
    Friend Const RemoveARecord As String = "RemoveARecord"

    ''' <summary>
    ''' Represents the RemoveCNAMERecord Broker Command.
    ''' </summary>
    Friend Const RemoveCNAMERecord As String = "RemoveCNAMERecord"

    ''' <summary>
    ''' Represents the RemoveMXRecord Broker Command.
    ''' </summary>
    Friend Const RemoveMXRecord As String = "RemoveMXRecord"

    ''' <summary>
    ''' Represents the RemoveNSRecord Broker Command.
    ''' </summary>
    Friend Const RemoveNSRecord As String = "RemoveNSRecord"

    ''' <summary>
    ''' Represents the RemoveTXTRecord Broker Command.
    ''' </summary>
    Friend Const RemoveTXTRecord As String = "RemoveTXTRecord"

    ''' <summary>
    ''' Represents the Restore Broker Command.
    ''' </summary>
    Friend Const Restore As String = "Restore"

    ''' <summary>
    ''' Represents the SetNameBased Broker Command.
    ''' </summary>
    Friend Const SetNameBased As String = "SetNameBased"

    ''' <summary>
    ''' Represents the SetIPBased Broker Command.
    ''' </summary>
    Friend Const SetIPBased As String = "SetIPBased"

    ''' <summary>
    ''' Represents the CreateSubDomain Broker Command.
    ''' </summary>
    Friend Const CreateSubDomain As String = "CreateSubDomain"

    ''' <summary>
    ''' Represents the RemoveSubDomain Broker Command.
    ''' </summary>
    Friend Const RemoveSubDomain As String = "RemoveSubDomain"

    ''' <summary>
    ''' Represents the IsAutoSignup Broker Command.
    ''' </summary>
    Friend Const IsAutoSignup As String = "IsAutoSignup"

    ''' <summary>
    ''' Represents the IsAutoSignupEnabled Broker Command.
    ''' </summary>
    Friend Const IsAutoSignupEnabled As String = "IsAutoSignupEnabled"

    ''' <summary>
    ''' Represents the EstablishConnection Broker Command.
    ''' </summary>
    Friend Const EstablishConnection As String = "EstablishConnection"

    ''' <summary>
    ''' Represents the GetServerTime Broker Command.
    ''' </summary>
    Friend Const GetServerTime As String = "GetServerTime"

    ''' <summary>
    ''' Represents the GetServerLicenceKey Broker Command.
    ''' </summary>
    Friend Const GetServerLicenceKey As String = "GetServerLicenceKey"

    ''' <summary>
    ''' Represents the GetServerExtensions Broker Command.
    ''' </summary>
    Friend Const GetServerExtensions As String = "GetServerExtensions"

    ''' <summary>
    ''' Represents the GetProviders Broker Command.
    ''' </summary>
    Friend Const GetProviders As String = "GetProviders"

    ''' <summary>
    ''' Represents the GetProviderExtensions Broker Command.
    ''' </summary>
    Friend Const GetProviderExtensions As String = "GetProviderExtensions"

    ''' <summary>
    ''' These are broker command names, like the documented constants around them.
    ''' </summary>
    Friend Const GetServerExtension As String = "GetServerExtension"
    Friend Const GetServerExtensionFiles As String = "GetServerExtensionFiles"

    ''' <summary>
    ''' Represents the GetProviderExtension Broker Command.
    ''' </summary>
    Friend Const GetProviderExtension As String = "GetProviderExtension"

    ''' <summary>
    ''' Represents the GetProviderExtensionProperties Broker Command.
    ''' </summary>
    Friend Const GetProviderExtensionProperties As String = "GetProviderExtensionProperties"

    ''' <summary>
    ''' Represents the GetProviderExtensionLimits Broker Command.
    ''' </summary>
    Friend Const GetProviderExtensionLimits As String = "GetProviderExtensionLimits"

    ''' <summary>
    ''' Represents the GetProviderExtensionMethods Broker Command.
    ''' </summary>
    Friend Const GetProviderExtensionMethods As String = "GetProviderExtensionMethods"

    ''' <summary>
    ''' Represents the GetProviderExtensionFiles Broker Command.
    ''' </summary>
    Friend Const GetProviderExtensionFiles As String = "GetProviderExtensionFiles"

    ''' <summary>
    ''' Represents the GetProvider Broker Command.
    ''' </summary>
    Friend Const GetProvider As String = "GetProvider"

    ''' <summary>
    ''' Represents the GetProviderLimits Broker Command.
    ''' </summary>
    Friend Const GetProviderLimits As String = "GetProviderLimits"

    ''' <summary>
    ''' Represents the GetProviderMethods Broker Command.
    ''' </summary>
    Friend Const GetProviderMethods As String = "GetProviderMethods"

    ''' <summary>
    ''' Represents the GetProviderProperties Broker Command.
    ''' </summary>
    Friend Const GetProviderProperties As String = "GetProviderProperties"

    ''' <summary>
    ''' Represents the GetProviderLoad Broker Command.
    ''' </summary>
    Friend Const GetProviderLoad As String = "GetProviderLoad"

    ''' <summary>
    ''' Represents the GetProviderFiles Broker Command.
    ''' </summary>
    Friend Const GetProviderFiles As String = "GetProviderFiles"

    ''' <summary>
    ''' Represents the GetLimits Broker Command.
    ''' </summary>
    Friend Const GetLimits As String = "GetLimits"

#End Region

    ''' <summary>
    ''' Represents the regular expression used to validate a provider's host.
    ''' </summary>
    Public Const HostNameRegEx As String = "^[A-Za-z0-9\.\-\*\@\$\[\]]*$"

    ''' <summary>
    ''' This status value is negative, which keeps it apart from the zero and positive values
    ''' used elsewhere.
    ''' </summary>
    Public Const MODULE_UNINSTALLED As Integer = -4

End Class

#End Region

#End Region
