' Keeps a tree of servers, services and service extensions inside the shared
' ControlServerConfigDocument XML, and reads nodes back from it. The Add methods create a node, or
' update an existing one, keyed by upper-case Guid, and they create the services or
' service_extensions container the first time it is needed. They report the outcome through a
' Result with a numeric code instead of throwing. The Remove methods find a node by Guid and
' Version and detach it, while the Get methods log and swallow any error and return the matching
' XmlNode or Nothing. Each lookup walks down from its parent node, so a server must already be
' present under control_panel_configuration/servers, and a service must exist before extensions
' can be added to it.
#Region " Imports "

Imports System.IO
Imports System.Xml
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Helm.RegistrarBase
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security

#End Region

Partial Public NotInheritable Class CoreEngine

#Region " Declarations "

#End Region

#Region " Extension Management"

#Region " Service Management "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Adds a Service to the Control Server Configuration document.
  ''' </summary>
  ''' <param name="ParentServerRef">A reference to the Server that the Service is being added to.</param>
  ''' <param name="ServiceGuid">The GUID of the Service being added.</param>
  ''' <param name="Version">The Version of the Service being added.</param>
  ''' <param name="IsRefreshRequired">A <see cref="Boolean"/> indicating whether a service refresh is required to activate this Service.</param>
  ''' <param name="IsForcedRefresh">A <see cref="Boolean"/> indicating whether a forced service refresh is required to activate this Service.</param>
  ''' <param name="LastSynchronisedDateUTC">The <see cref="DateTime">Date and Time</see> the Service was last synchronsied with the Control Server.</param>
  ''' <returns>A <see cref="Result">Result</see> indicating the success of the operation.</returns>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function AddServiceToConfigFile(ByRef ParentServerRef As Server, ByVal ServiceGuid As Guid, ByVal Version As String, ByVal IsRefreshRequired As Boolean, ByVal IsForcedRefresh As Boolean, ByVal LastSynchronisedDateUTC As Long) As Result

    ' Declare variables.
    Dim actionResponse As New Result
    ' serviceAttribute is reassigned for each of the five attributes. This works because each
    ' Append has already attached the previous object before the next CreateAttribute replaces the
    ' reference.
    Dim servicesNode As XmlNode = Nothing
    Dim serviceNode As XmlNode = Nothing
    Dim serverNode As XmlNode = Nothing
    Dim serviceAttribute As XmlAttribute = Nothing

    ' Every failure inside the Try, including a missing server node or a missing attribute on an
    ' existing service, ends in the Catch and becomes failure code 1 instead of propagating to the
    ' caller.
    Try
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceToConfigFile", String.Format("Attempting to add Service with parameters (Guid: {0}, Version: {1}, Refresh Required: {2}, Forced Refresh: {3}, Last Synchronised Date: {4}).", _
                                                                                           ServiceGuid.ToString().ToUpper, _
                                                                                           Version, _
                                                                                           IsRefreshRequired, _
                                                                                           IsForcedRefresh, _
                                                                                           LastSynchronisedDateUTC.ToString()))

      ' A Nothing document goes straight to failure code 24. The check is on the in-memory
      ' document, whereas the Get methods below check for the file at
      ' ControlServerDocumentLocation.
      If Not ControlServerConfigDocument Is Nothing Then

        ' The server must already exist in the document under its CommunicationIp. Only the
        ' services container is created on demand here. An unknown server leaves serverNode
        ' as Nothing, and the next line throws into the handler, which returns failure code 1.
        serverNode = ControlServerConfigDocument.SelectSingleNode(String.Format("//control_panel_configuration/servers/server[@IpAddress='{0}']", ParentServerRef.CommunicationIp))
        ' ./services searches only the direct children of this server, so a services element
        ' nested deeper would not be found and a second container would be created.
        servicesNode = serverNode.SelectSingleNode("./services")

        ' Check if the services node exists
        If servicesNode Is Nothing Then

          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceToConfigFile", "Creating services node.")

          ' The element is created by ControlServerConfigDocument itself because
          ' XmlNode.AppendChild throws when the node belongs to a different XmlDocument.
          servicesNode = ControlServerConfigDocument.CreateElement("services")
          serverNode.AppendChild(servicesNode)

        End If

        ' Find the Service node
        serviceNode = servicesNode.SelectSingleNode(String.Format("./service[@Guid='{0}']", ServiceGuid.ToString().ToUpper()))

        ' The lookup uses the Guid only, so a call for an existing Guid with a different Version
        ' takes the update branch and overwrites Version in place instead of adding a second
        ' entry. XPath comparison is case-sensitive, so a match also requires the stored Guid to
        ' be upper case, as this method writes it.
        If serviceNode Is Nothing Then

          ' Service is not defined in the configuration document
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceToConfigFile", String.Format("Adding Service (Guid: {0}, Version: {1}) to Service Node (Ip Address: {2}, NetBios Name: {3}).", ServiceGuid.ToString().ToUpper(), Version, ParentServerRef.CommunicationIp, ParentServerRef.Name))

          ' A new service element gets five attributes: Guid, Version, IsRefreshRequired,
          ' IsForcedRefresh and LastSynchronisedDate. The update branch below relies on all of
          ' them being present.
          serviceNode = ControlServerConfigDocument.CreateElement("service")

          serviceAttribute = ControlServerConfigDocument.CreateAttribute("Guid")
          serviceAttribute.Value = ServiceGuid.ToString().ToUpper()
          serviceNode.Attributes.Append(serviceAttribute)

          serviceAttribute = ControlServerConfigDocument.CreateAttribute("Version")
          serviceAttribute.Value = Version
          serviceNode.Attributes.Append(serviceAttribute)

          ' Boolean.ToString stores the text "True" or "False", not 1 or 0.
          serviceAttribute = ControlServerConfigDocument.CreateAttribute("IsRefreshRequired")
          serviceAttribute.Value = IsRefreshRequired.ToString()
          serviceNode.Attributes.Append(serviceAttribute)

          serviceAttribute = ControlServerConfigDocument.CreateAttribute("IsForcedRefresh")
          serviceAttribute.Value = IsForcedRefresh.ToString()
          serviceNode.Attributes.Append(serviceAttribute)

          serviceAttribute = ControlServerConfigDocument.CreateAttribute("LastSynchronisedDate")
          ' -1 marks a service that was never synchronised and is stored as an empty attribute.
          ' Any other value, including 0 and other negatives, is stored as its decimal text, so 5
          ' becomes "5" and -2 becomes "-2".
          If LastSynchronisedDateUTC = -1 Then
            serviceAttribute.Value = String.Empty
          Else
            serviceAttribute.Value = LastSynchronisedDateUTC.ToString()
          End If

          serviceNode.Attributes.Append(serviceAttribute)

          ' The service is attached only after all of its attributes are set, so a failure partway
          ' through leaves no half-built service element. A services container created just above
          ' stays in the document either way.
          servicesNode.AppendChild(serviceNode)

        Else

          ' Service already exists in the configuration document
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceToConfigFile", String.Format("Updating Service (Guid: {0}, Version: {1}) to Server Node (Ip Address: {2}, NetBios Name: {3}).", ServiceGuid.ToString().ToUpper(), Version, ParentServerRef.CommunicationIp, ParentServerRef.Name))

          ' Attributes are looked up by name and Value is assigned directly, and Guid is left
          ' unchanged. If an existing service element lacks any of these attributes, the indexer
          ' yields Nothing and the assignment throws. The method then returns code 1, and any
          ' attributes set before the throw keep their new values.
          serviceNode.Attributes("Version").Value = Version
          serviceNode.Attributes("IsRefreshRequired").Value = IsRefreshRequired.ToString()
          serviceNode.Attributes("IsForcedRefresh").Value = IsForcedRefresh.ToString()

          ' Uses the same -1 rule as the insert branch, so passing -1 clears a previously stored
          ' timestamp back to empty.
          If LastSynchronisedDateUTC = -1 Then
            serviceNode.Attributes("LastSynchronisedDate").Value = String.Empty
          Else
            serviceNode.Attributes("LastSynchronisedDate").Value = LastSynchronisedDateUTC.ToString()
          End If


        End If

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceToConfigFile", "Successfully updated Control Server configuration document.")

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceToConfigFile", "Successfully added the Server Extension to the Control Server configuration document.")

        ' Success code 23 is set for both the insert and the update path, so callers cannot tell
        ' from the code which branch ran. All edits here are made to the in-memory
        ' ControlServerConfigDocument.
        actionResponse.SetResponse(ResponseStatus.Success, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceToConfigFile", String.Format("The Control Server configuration document {0} does not exist.", ControlServerDocumentLocation))
        actionResponse.SetResponse(ResponseStatus.Failure, 24, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      End If

    Catch ex As Exception
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceToConfigFile", String.Format("The exception {0} occurred while attempting to add the Service (Guid: {1}, Version: {2}) from the Control Server Configuation document at {3}", ex.Message, ServiceGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation))
      actionResponse.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      ' AdvancedErrors carries the stack trace, while the log line above carries ex.Message. Both
      ' name ControlServerDocumentLocation, even though the failure may have come from the
      ' in-memory document.
      actionResponse.AdvancedErrors = String.Format("An exception occurred while attempting add the Service (Guid: {0}, Version: {1}) to the Control Server Configuation document at {2}: {3}", ServiceGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation, ex.StackTrace)
    End Try

    Return actionResponse

  End Function

  ''' <summary>
  ''' This is an instance method, unlike the two Add methods, but it works on the same document. It
  ''' returns success code 25, failure code 26 when there is no document, and code 1 on any
  ''' exception.
  ''' </summary>
  Friend Function RemoveServiceFromConfigFile(ByRef ParentServerRef As Server, ByVal ServiceGuid As Guid, ByVal Version As String) As Result

    ' Declare variables.
    Dim actionResponse As New Result
    Dim serviceNode As XmlNode = Nothing
    ' isRemoved stays False only when the document is Nothing, which is the only path to failure
    ' code 26.
    Dim isRemoved As Boolean = False

    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServiceFromConfigFile", String.Format("Attempting removal of Service (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ServiceGuid.ToString().ToUpper(), Version))

    Try

      If Not ControlServerConfigDocument Is Nothing Then

        ' The target must match the server's CommunicationIp, the upper-case Guid and the exact
        ' Version string. For example, a stored Version of "1.0" is not found when "1.0.0" is
        ' passed. A Version containing a single quote breaks the expression, and the Catch then
        ' returns code 1.
        serviceNode = ControlServerConfigDocument.SelectSingleNode(String.Format("//control_panel_configuration/servers/server[@IpAddress='{0}']/services/service[@Guid='{1}' and @Version='{2}']", ParentServerRef.CommunicationIp, ServiceGuid.ToString().ToUpper(), Version))

        ' A service that is not found counts as removed, so a second call for the same service
        ' still returns success code 25.
        If serviceNode Is Nothing Then
          isRemoved = True
        Else
          ' RemoveChild detaches the service from its services container. The container itself
          ' stays even when it becomes empty, and AddServiceToConfigFile will reuse it.
          serviceNode.ParentNode.RemoveChild(serviceNode)
          isRemoved = True
        End If

      End If

      If isRemoved Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServiceFromConfigFile", String.Format("Successfully removed Service (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ServiceGuid.ToString().ToUpper(), Version))
        actionResponse.SetResponse(ResponseStatus.Success, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServiceFromConfigFile", String.Format("Failed to remove Service (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ServiceGuid.ToString().ToUpper(), Version))
        actionResponse.SetResponse(ResponseStatus.Failure, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      End If

    Catch ex As Exception
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServiceFromConfigFile", String.Format("The exception {0} occurred while attempting remove the Service (Guid: {1}, Version: {2}) from the Control Server Configuation document at {3}.", ex.Message, ServiceGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation))
      ' Any exception, including one from an unknown parent reference, is reported as code 1 with
      ' the stack trace in AdvancedErrors.
      actionResponse.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      actionResponse.AdvancedErrors = String.Format("The exception {0} occurred while attempting remove the Service (Guid: {1}, Version: {2}) from the Control Server Configuation document at {3}: {4}", ex.Message, ServiceGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation, ex.StackTrace)
    End Try

    Return actionResponse

  End Function

#End Region

#Region " Service Extension Management "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Adds a Service Extensions to the Control Server Configuration document.
  ''' </summary>
  ''' <param name="ParentServiceRef">A reference to the Service that the Service Extension is being added to.</param>
  ''' <param name="ServiceExtensionGuid">The GUID of the Service Extension being added.</param>
  ''' <param name="Version">The Version of the Service Extension being added.</param>
  ''' <param name="IsRefreshRequired">A <see cref="Boolean"/> indicating whether a service refresh is required to activate this Service Extension.</param>
  ''' <param name="IsForcedRefresh">A <see cref="Boolean"/> indicating whether a forced service refresh is required to activate this Service Extension.</param>
  ''' <param name="LastSynchronisedDateUTC">The <see cref="DateTime">Date and Time</see> the Service Extension was last synchronsied with the Control Server.</param>
  ''' <returns>A <see cref="Result">Result</see> indicating the success of the operation.</returns>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function AddServiceExtensionToConfigFile(ByRef ParentServiceRef As Service, ByVal ServiceExtensionGuid As Guid, ByVal Version As String, ByVal IsRefreshRequired As Boolean, ByVal IsForcedRefresh As Boolean, ByVal LastSynchronisedDateUTC As Long) As Result

    ' Declare variables.
    Dim actionResponse As New Result
    ' Follows the same steps as AddServiceToConfigFile one level further down. The parent service
    ' gets a service_extensions container holding service_extension elements with the same five
    ' attributes.
    Dim serviceExtensionsNode As XmlNode = Nothing
    Dim serviceExtensionNode As XmlNode = Nothing
    Dim serviceNode As XmlNode = Nothing
    Dim serviceExtensionAttribute As XmlAttribute = Nothing

    Try
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceExtensionToConfigFile", String.Format("Attempting to add Service Extension with parameters (Guid: {0}, Version: {1}, Refresh Required: {2}, Forced Refresh: {3}, Last Synchronised Date: {4}).", _
                                                                                           ServiceExtensionGuid.ToString().ToUpper, _
                                                                                           Version, _
                                                                                           IsRefreshRequired, _
                                                                                           IsForcedRefresh, _
                                                                                           LastSynchronisedDateUTC.ToString()))

      ' A Nothing document gives failure code 28. Otherwise the result is success code 27 for both
      ' insert and update, or code 1 for any exception.
      If Not ControlServerConfigDocument Is Nothing Then

        ' The parent service is found by its Guid alone under the parent server's
        ' CommunicationIp. If either is absent, serviceNode is Nothing and the next line
        ' throws, ending in failure code 1. A Service has to be added before its extensions.
        serviceNode = ControlServerConfigDocument.SelectSingleNode(String.Format("//control_panel_configuration/servers/server[@IpAddress='{0}']/services/service[@Guid='{1}']", ParentServiceRef.ParentServer.CommunicationIp, ParentServiceRef.ProviderGuid.ToString().ToUpper()))
        ' ./service_extensions searches only the direct children of the parent service.
        serviceExtensionsNode = serviceNode.SelectSingleNode("./service_extensions")

        ' Check if the service_extensions node exists
        If serviceExtensionsNode Is Nothing Then

          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceExtensionToConfigFile", "Creating service_extensions node.")

          ' Creating the element from ControlServerConfigDocument lets it be appended to the
          ' service node.
          serviceExtensionsNode = ControlServerConfigDocument.CreateElement("service_extensions")
          serviceNode.AppendChild(serviceExtensionsNode)

        End If

        ' Find the Service Extension node
        serviceExtensionNode = serviceExtensionsNode.SelectSingleNode(String.Format("./service_extension[@Guid='{0}']", ServiceExtensionGuid.ToString().ToUpper()))

        ' Extensions are keyed by Guid alone within one service, so adding one again with a new
        ' Version updates the existing element. The same extension Guid under two different
        ' services gives two separate elements.
        If serviceExtensionNode Is Nothing Then

          ' Service Extension is not defined in the configuration document
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceExtensionToConfigFile", String.Format("Adding Service Extension (Guid: {0}, Version: {1}) to Service Node (Guid: {2}, Version: {3}).", ServiceExtensionGuid.ToString().ToUpper(), Version, ParentServiceRef.ProviderGuid.ToString().ToUpper(), ParentServiceRef.Version))

          serviceExtensionNode = ControlServerConfigDocument.CreateElement("service_extension")

          serviceExtensionAttribute = ControlServerConfigDocument.CreateAttribute("Guid")
          serviceExtensionAttribute.Value = ServiceExtensionGuid.ToString().ToUpper()
          serviceExtensionNode.Attributes.Append(serviceExtensionAttribute)

          serviceExtensionAttribute = ControlServerConfigDocument.CreateAttribute("Version")
          serviceExtensionAttribute.Value = Version
          serviceExtensionNode.Attributes.Append(serviceExtensionAttribute)

          serviceExtensionAttribute = ControlServerConfigDocument.CreateAttribute("IsRefreshRequired")
          serviceExtensionAttribute.Value = IsRefreshRequired.ToString()
          serviceExtensionNode.Attributes.Append(serviceExtensionAttribute)

          serviceExtensionAttribute = ControlServerConfigDocument.CreateAttribute("IsForcedRefresh")
          serviceExtensionAttribute.Value = IsForcedRefresh.ToString()
          serviceExtensionNode.Attributes.Append(serviceExtensionAttribute)

          serviceExtensionAttribute = ControlServerConfigDocument.CreateAttribute("LastSynchronisedDate")
          ' As for services, -1 stores an empty LastSynchronisedDate, and any other value is
          ' stored as its decimal text.
          If LastSynchronisedDateUTC = -1 Then
            serviceExtensionAttribute.Value = String.Empty
          Else
            serviceExtensionAttribute.Value = LastSynchronisedDateUTC.ToString()
          End If

          serviceExtensionNode.Attributes.Append(serviceExtensionAttribute)

          ' The extension is attached only after all five attributes are set. A service_extensions
          ' container created above stays even if a later step throws.
          serviceExtensionsNode.AppendChild(serviceExtensionNode)

        Else

          ' Service Extension already exists in the configuration document
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceExtensionToConfigFile", String.Format("Updating Service Extension (Guid: {0}, Version: {1}) on Service Node (Guid: {2}, Version: {3}).", ServiceExtensionGuid.ToString().ToUpper(), Version, ParentServiceRef.ProviderGuid.ToString().ToUpper(), ParentServiceRef.Version))

          ' Same precondition as the service update: every attribute assigned here must already
          ' exist on the element. Otherwise the indexer returns Nothing, the assignment throws,
          ' and the handler reports code 1.
          serviceExtensionNode.Attributes("Version").Value = Version
          serviceExtensionNode.Attributes("IsRefreshRequired").Value = IsRefreshRequired.ToString()
          serviceExtensionNode.Attributes("IsForcedRefresh").Value = IsForcedRefresh.ToString()

          If LastSynchronisedDateUTC = -1 Then
            serviceExtensionNode.Attributes("LastSynchronisedDate").Value = String.Empty
          Else
            serviceExtensionNode.Attributes("LastSynchronisedDate").Value = LastSynchronisedDateUTC.ToString()
          End If


        End If

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceExtensionToConfigFile", "Successfully updated Control Server configuration document.")

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceExtensionToConfigFile", "Successfully added the Service Extension to the Control Server configuration document.")

        ' Success code 27 is returned whether the extension was created or updated.
        actionResponse.SetResponse(ResponseStatus.Success, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceExtensionToConfigFile", String.Format("The Control Server configuration document {0} does not exist.", ControlServerDocumentLocation))
        actionResponse.SetResponse(ResponseStatus.Failure, 28, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      End If

    Catch ex As Exception
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddServiceExtensionToConfigFile", String.Format("The exception {0} occurred while attempting add the Service Extension (Guid: {1}, Version: {2}) from the Control Server Configuation document at {3}.", ex.Message, ServiceExtensionGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation))
      actionResponse.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      actionResponse.AdvancedErrors = String.Format("An exception occurred while attempting add the Service Extension (Guid: {0}, Version: {1}) to the Control Server Configuation document at {2}: {3}", ServiceExtensionGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation, ex.StackTrace)
    End Try

    Return actionResponse

  End Function

  ''' <summary>
  ''' This is an instance method. Its XPath requires the parent service's Version to match as well
  ''' as its Guid, whereas AddServiceExtensionToConfigFile finds the parent by Guid only. After a
  ''' parent's Version changes, Add still reaches the extension but this method does not, and it
  ''' then reports success without removing anything.
  ''' </summary>
  Friend Function RemoveServiceExtensionFromConfigFile(ByRef ParentServiceRef As Service, ByVal ServiceExtensionGuid As Guid, ByVal Version As String) As Result

    ' Declare variables.
    Dim actionResponse As New Result
    Dim serviceExtensionNode As XmlNode = Nothing
    ' As in RemoveServiceFromConfigFile, only a Nothing document leaves isRemoved False (code 30).
    ' A match that is not found still counts as success (code 29).
    Dim isRemoved As Boolean = False

    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServiceExtensionFromConfigFile", String.Format("Attempting removal of Service Extension (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ServiceExtensionGuid.ToString().ToUpper(), Version))

    Try

      If Not ControlServerConfigDocument Is Nothing Then

        ' Five values go into one expression: the server IP, the parent Guid and Version, and the
        ' extension Guid and Version. All of them must match exactly.
        serviceExtensionNode = ControlServerConfigDocument.SelectSingleNode(String.Format("//control_panel_configuration/servers/server[@IpAddress='{0}']/services/service[@Guid='{1}' and @Version='{2}']/service_extensions/service_extension[@Guid='{3}' and @Version='{4}']", ParentServiceRef.ParentServer.CommunicationIp, ParentServiceRef.ProviderGuid.ToString().ToUpper(), ParentServiceRef.Version, ServiceExtensionGuid.ToString().ToUpper(), Version))

        If serviceExtensionNode Is Nothing Then
          isRemoved = True
        Else
          ' Detaching the extension leaves the service_extensions container in place, even if it
          ' becomes empty.
          serviceExtensionNode.ParentNode.RemoveChild(serviceExtensionNode)
          isRemoved = True
        End If

      End If

      If isRemoved Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServiceExtensionFromConfigFile", String.Format("Successfully removed Service Extension (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ServiceExtensionGuid.ToString().ToUpper(), Version))
        actionResponse.SetResponse(ResponseStatus.Success, 29, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServiceExtensionFromConfigFile", String.Format("Failed to remove Service Extension (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ServiceExtensionGuid.ToString().ToUpper(), Version))
        actionResponse.SetResponse(ResponseStatus.Failure, 30, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      End If

    Catch ex As Exception
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveServiceExtensionFromConfigFile", String.Format("The exception {0} occurred while attempting remove the Service Extension (Guid: {1}, Version: {2}) from the Control Server Configuation document at {3}.", ex.Message, ServiceExtensionGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation))
      ' Exceptions such as a Nothing ParentServer on the reference are reported as code 1.
      actionResponse.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      actionResponse.AdvancedErrors = String.Format("The exception {0} occurred while attempting remove the Service Extension (Guid: {1}, Version: {2}) from the Control Server Configuation document at {3}: {4}", ex.Message, ServiceExtensionGuid.ToString().ToUpper(), Version, ControlServerDocumentLocation, ex.StackTrace)
    End Try

    Return actionResponse

  End Function

#End Region

#End Region

#Region " Control Server Synchronisation "

  ''' <summary>
  ''' Retrieve the Server from the Control Server Configuration document.
  ''' </summary>
  ''' <param name="IpAddress">The Ip Address of the Server to retrieve.</param>
  ''' <returns>An <see cref="XmlNode">Xml Node</see> if the Server exists; Otherwise, it returns nothing.</returns>
  Friend Function GetServerFromConfigFile(ByVal IpAddress As String) As XmlNode

    ' Declare variables.
    Dim serverNode As XmlNode = Nothing

    ' Every failure returns Nothing: a missing file, no match or an exception. Callers therefore
    ' cannot tell these cases apart from the return value alone.
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerFromConfigFile", String.Format("Retrieving Server with Ip Address {0} from the Control Server Configuration document.", IpAddress))

    Try
      ' The guard checks that the file exists, not that the in-memory document is set. If the file
      ' exists but ControlServerConfigDocument is Nothing, SelectSingleNode throws and the Catch
      ' returns Nothing.
      If File.Exists(ControlServerDocumentLocation) Then

        ' The path has no leading slash and is evaluated from the document node, so
        ' control_panel_configuration must be the root element. The Add and Remove methods use //,
        ' which would also match it at a deeper level.
        serverNode = ControlServerConfigDocument.SelectSingleNode(String.Format("control_panel_configuration/servers/server[@IpAddress='{0}']", IpAddress))

        If serverNode Is Nothing Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerFromConfigFile", "Unable to find a matching Server in the Control Server Configuration document.")
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerFromConfigFile", "Found a matching Server in the Control Server Configuration document.")
        End If

      Else
        ' Only logs that the file is missing; the method itself starts no synchronisation and
        ' simply returns Nothing.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerFromConfigFile", String.Format("The Control Server Configuration document {0} does not exist. The Control Server will be Synchronised.", ControlServerDocumentLocation))
      End If

    Catch ex As Exception
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerFromConfigFile", String.Format("The exception {0} occurred while attempting retrieve the Server from the Control Server Configuation document.", ex.Message))
    End Try

    ' Holds a node only when the lookup ran and found a match.
    Return serverNode

  End Function

  ''' <summary>
  ''' Retrieve Server Extension from the Control Server Configuration document.
  ''' </summary>
  ''' <param name="ServerRef">A reference to the Server that holds the Server Extension.</param>
  ''' <param name="ExtensionGuid">The GUID of the Server Extension.</param>
  ''' <param name="ExtensionVersion">The Version of the Server Extension.</param>
  ''' <returns>An <see cref="XmlNode">Xml Node</see> if the Server Extension exists; Otherwise, it returns nothing.</returns>
  Friend Function GetServerExtensionFromConfigFile(ByRef ServerRef As Server, ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String) As XmlNode

    ' Declare variables.
    Dim serverExtensionNode As XmlNode = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerExtensionFromConfigFile", String.Format("Retrieving Server Extension (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ExtensionGuid.ToString().ToUpper(), ExtensionVersion))

    Try
      ' Same file-existence guard as GetServerFromConfigFile, so a Nothing document with an
      ' existing file ends in the Catch.
      If File.Exists(ControlServerDocumentLocation) Then

        ' Server extensions are read from a server_extensions container directly under the server,
        ' separate from services. Both the upper-case Guid and the exact Version must match.
        serverExtensionNode = ControlServerConfigDocument.SelectSingleNode(String.Format("control_panel_configuration/servers/server[@IpAddress='{0}']/server_extensions/server_extension[@Guid='{1}' and @Version='{2}']", ServerRef.CommunicationIp, ExtensionGuid.ToString().ToUpper(), ExtensionVersion))

        If serverExtensionNode Is Nothing Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerExtensionFromConfigFile", "Unable to find a matching Server Extension in the Control Server Configuration document.")
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerExtensionFromConfigFile", "Found a matching Server Extension in the Control Server Configuration document.")
        End If

      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerExtensionFromConfigFile", String.Format("The Control Server Configuration document {0} does not exist. The Control Server will be Synchronised.", ControlServerDocumentLocation))
      End If

    Catch ex As Exception
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServerExtensionFromConfigFile", String.Format("The exception {0} occurred while attempting to retrieve a Server Extension from the Control Server Configuration document.", ex.Message))
    End Try

    ' Returns Nothing for a missing file, no match or an exception alike.
    Return serverExtensionNode

  End Function

  ''' <summary>
  ''' Retrieve Service from the Control Server Configuration document.
  ''' </summary>
  ''' <param name="ParentServerRef">A reference to the Server that holds the Service.</param>
  ''' <param name="ServiceGuid">The GUID of the Service.</param>
  ''' <param name="Version">The Version of the Service.</param>
  ''' <returns>An <see cref="XmlNode">Xml Node</see> if the Service exists; Otherwise, it returns nothing.</returns>
  Friend Function GetServiceFromConfigFile(ByRef ParentServerRef As Server, ByVal ServiceGuid As Guid, ByVal Version As String) As XmlNode

    ' Declare variables.
    Dim serviceNode As XmlNode = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceFromConfigFile", String.Format("Retrieving Service (Guid: {0}, Version: {1}) from the Control Server Configuration document.", ServiceGuid.ToString().ToUpper(), Version))

    Try
      ' Same file-existence guard as the two methods above.
      If File.Exists(ControlServerDocumentLocation) Then

        ' Matches on both Guid and Version, like RemoveServiceFromConfigFile. After
        ' AddServiceToConfigFile updates a Version in place, only the new Version string finds the
        ' node.
        serviceNode = ControlServerConfigDocument.SelectSingleNode(String.Format("control_panel_configuration/servers/server[@IpAddress='{0}']/services/service[@Guid='{1}' and @Version='{2}']", ParentServerRef.CommunicationIp, ServiceGuid.ToString().ToUpper(), Version))

        If serviceNode Is Nothing Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceFromConfigFile", "Unable to find a matching Service in the Control Server Configuration document.")
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceFromConfigFile", "Found a matching Service in the Control Server Configuration document.")
        End If

      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceFromConfigFile", String.Format("The Control Server Configuration document {0} does not exist. The Control Server will be Synchronised.", ControlServerDocumentLocation))
      End If

    Catch ex As Exception
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceFromConfigFile", String.Format("The exception {0} occurred while attempting to retrieve a Service from the Control Server Configuration document.", ex.Message))
    End Try

    ' Returns Nothing unless the lookup ran and matched, so callers must check the result before
    ' reading attributes from it.
    Return serviceNode

  End Function

#End Region

End Class
