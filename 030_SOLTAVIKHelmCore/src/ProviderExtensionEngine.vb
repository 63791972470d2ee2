' Fetches provider extension metadata from remote servers through Broker tasks and turns the
' returned XML into extension, method, parameter, limit and property objects. It also writes
' methods and parameters to local storage and streams interface files. Each fetch builds a
' TaskCollection with an uppercase Guid and a version, then runs it through
' CoreEngine.GetInstance.ExecuteBrokerTasks. Parsing happens only when the status is Success, and
' the results fill a collection or reference the caller supplies. A parse exception is logged and
' attached as a failure child to the Broker's own result, which is still returned.
' UpdateProviderExtensionInterface checks a local path before calling
' DistributeProviderExtensionFiles, which runs a fetch task and then a distribute task.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Broker
Imports System.Xml
Imports System.IO
Imports SOLTAVIK.Registry

''' <summary>
''' Holds only Shared members, so callers use the class name directly. ClassName is passed as the
''' second argument of each log call in the class, which lets log entries be traced back here.
''' </summary>
Friend NotInheritable Class ProviderExtensionEngine

#Region " Class Constants "

  'The constant for the class name
  Private Const ClassName As String = "ProviderExtensionEngine"

#End Region

#Region " Constructor "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' The constructor for the class
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Shared Sub New()

    'Raise an event to note that the object has been instantiated
    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

  End Sub

#End Region

#Region " Shared Methods "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	Calls the Broker to retrieve all active Provider Extensions on the
  '''   remote Broker.
  ''' </summary>
  ''' <param name="ProviderRef">The Provider object instance of to retrieve Provider Extensions for.</param>
  ''' <param name="ProviderExtensionsRef">The Provider Extension collection which will hold the data.</param>
  ''' <returns>The response object instance containing the retrieved data.</returns>
  ''' <remarks>
  '''   <list type="table">
  '''   <listheader><b>Broker Tasks Used</b></listheader>
  '''   <item>GetProviderExtensions</item>
  '''   </list>
  '''   <newpara>
  '''   <list type="table">
  '''   <listheader><b>Remote Methods Used</b></listheader>
  '''   <item>GetProviderExtensions</item>
  '''   </list>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function GetProviderExtensions(ByRef ProviderRef _
                                               As Provider, ByRef ProviderExtensionsRef _
                                               As ProviderExtensionCollection) As Result
    ''' =========================================================================
    ''' We will need the following local variables for this method.
    ''' =========================================================================

    Dim objTasks As TaskCollection
    Dim objResult As Result
    Dim objResultError As Result = Nothing
    Dim objParameters As New SOLTAVIK.Base.ParameterPropertyCollection
    Dim objXmlDoc As XmlDocument = Nothing
    Dim objNodes As XmlNodeList = Nothing
    Dim objNameNode As XmlNode = Nothing
    Dim objNode As XmlNode = Nothing
    Dim objProviderExtension As ProviderExtension = Nothing
    Dim objPropertiesNode As XmlNode = Nothing
    Dim intOnlineServiceType As Integer = 1

    ''' =========================================================================
    ''' Log the fact that we are about to retrieve the providers extension from
    ''' the remote provider (via the Broker).
    ''' =========================================================================

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
    "GetProviderExtensions", String.Format("Attempting to retrieve the " & _
    "Provider Extensions for the Provider (Guid: {0}, Version {1}) from " & _
    "Server Id {2}.", ProviderRef.ProviderGuid.ToString.ToUpper, _
    ProviderRef.Version, ProviderRef.ParentServer.ServerId))

    ''' =========================================================================
    ''' Build a task collection to get the Provider Extensions from the Broker
    ''' on the remote server.
    ''' =========================================================================

    objParameters.Add("ProviderGuid", ProviderRef.ProviderGuid.ToString.ToUpper)
    ' Builds one GetProviderExtensions task for the provider's parent server, keyed by the
    ' uppercase provider Guid and the provider's Version. Parsed extensions are appended to
    ' ProviderExtensionsRef, and nothing in this method clears that collection first.
    objParameters.Add("Version", ProviderRef.Version)
    objTasks = New TaskCollection
    ' The fourth argument is fixed to True here, while the other fetch methods pass their
    ' IsSynchronising flag through in the same slot.
    objTasks.Add("GetProviderExtensions", ProviderRef.ParentServer, objParameters, True)

    ''' =========================================================================
    ''' Execute the task collection to retrieve the Provider Extension from the
    ''' Broker.  This is always a synchronous task.
    ''' =========================================================================

    objResult = CoreEngine.GetInstance.ExecuteBrokerTasks(objTasks)

    ''' =========================================================================
    ''' Check that the task was executed successfully.
    ''' =========================================================================

    If objResult.Status = ResponseStatus.Success Then

      ' The Try covers only the parsing. If the Broker call itself did not succeed, the status
      ' check above skips this block, and objResult is returned exactly as the Broker produced it.
      Try

        ' Logged before any XML is read, so it records only that the Broker call succeeded, not
        ' that parsing did.
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
        ClassName, "GetProviderExtensions", "Successfully retrieved " & _
        "Provider Extensions from the Broker.")

        ''' =====================================================================
        ''' Extract the Provider Extension XML nodes from the result data.
        ''' =====================================================================

        objXmlDoc = objResult.GetXml
        ' The expected shape is a provider_extensions root holding provider_extension elements.
        ' Each has a configuration/assembly child with Guid and Name attributes and a properties
        ' list of property elements keyed by Name, with the payload in Value. An empty node list
        ' leaves the collection unchanged and still returns the success result.
        objNodes = objXmlDoc.SelectNodes("provider_extensions/provider_extension")

        For Each objNameNode In objNodes
          ' SelectSingleNode returns Nothing when the path is absent. A provider_extension without
          ' configuration/assembly therefore raises a NullReferenceException on the next line, and
          ' the catch ends the whole loop. Extensions already added stay in the collection.
          objNode = objNameNode.SelectSingleNode("./configuration/assembly")
          ' Only OnlineServiceType is optional. The constructor call below reads Type,
          ' FriendlyName, Version, Culture, PublicKeyToken, CreationDate and LastModifiedDate
          ' without a Nothing check. Each must exist with a Value attribute, or the loop stops in
          ' the catch.
          objPropertiesNode = objNode.SelectSingleNode( _
                                          "./properties/property[@Name='OnlineServiceType']")
          ' Reset for every node, so an extension with no OnlineServiceType property gets 1 rather
          ' than the value parsed for the previous extension.
          intOnlineServiceType = 1
          If Not objPropertiesNode Is Nothing Then
            ' Integer.Parse throws on non-numeric text: a Value of "3" gives 3, while "" or "x"
            ' sends control to the catch. A matching property element with no Value attribute also
            ' throws, because Attributes("Value") is Nothing.
            intOnlineServiceType = Integer.Parse( _
                                   objPropertiesNode.Attributes("Value").Value)
          End If
          ''' =============================================================================
          ''' Next, get the Provider Extension data from the XML node and deserialise
          ''' it into a new Provider Extension object instance.
          ''' =============================================================================
          objProviderExtension = New ProviderExtension( _
                                 New Guid(objNode.Attributes("Guid").Value), _
                                  Integer.Parse( _
                                 objNode.SelectSingleNode( _
                                     "./properties/property[@Name='Type']" _
                                     ).Attributes("Value").Value), _
                                intOnlineServiceType, _
                                 objNode.Attributes("Name").Value, _
                                 objNode.SelectSingleNode( _
                                     "./properties/property[@Name='FriendlyName']" _
                                     ).Attributes("Value").Value, _
                                 objNode.SelectSingleNode( _
                                     "./properties/property[@Name='Version']" _
                                     ).Attributes("Value").Value, _
                                 objNode.SelectSingleNode( _
                                     "./properties/property[@Name='Culture']" _
                                     ).Attributes("Value").Value, _
                                 objNode.SelectSingleNode( _
                                     "./properties/property[@Name='PublicKeyToken']" _
                                     ).Attributes("Value").Value, _
                                 New Date(Long.Parse(objNode.SelectSingleNode( _
                                     "./properties/property[@Name='CreationDate']" _
                                     ).Attributes("Value").Value), DateTimeKind.Utc), _
                                 New Date(Long.Parse(objNode.SelectSingleNode( _
                                     "./properties/property[@Name='LastModifiedDate']" _
                                     ).Attributes("Value").Value), DateTimeKind.Utc), _
                                 ProviderRef.ParentServer.ServerId)

          ''' =============================================================================
          ''' Next, add the Provider Extension object instance into the collection being
          ''' passed in by reference.
          ''' =============================================================================

          ProviderExtensionsRef.Add(objProviderExtension)
        Next

      Catch ex As Exception

        ''' =====================================================================
        ''' Log and report the error.
        ''' =====================================================================

        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
        "GetProviderExtensions", String.Format("The exception {0} occurred " & _
        "while attempting to retrieve Provider Extensions.", ex.Message))

        ''' =====================================================================
        ''' Set the XML error code child.
        ''' =====================================================================

        objResultError = New Result
        ' SetResponse is called on a new child result, not on objResult. The failure reaches
        ' callers as a child appended to the Broker's result, and no line here changes objResult's
        ' own status.
        objResultError.SetResponse(ResponseStatus.Failure, 2, _
        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderExtensionError")
        ' AdvancedErrors carries the exception message alongside the fixed explanation, so it
        ' travels with the result as well as appearing in the log entry above.
        objResultError.AdvancedErrors = String.Format("There is an invalid " & _
        "Config XML document in one of the Provider Extensions on the remote " & _
        "machine, which has cause the exception: {0}.", ex.Message)
        ' Appended to the same result that is returned, so the extensions parsed before the
        ' exception and the error report reach the caller together.
        objResult.AppendChild(objResultError)

      End Try

      ' Written once the Try block ends, whether or not the catch ran.
      SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
      "GetProviderExtensions", "Successfully extracted " & _
      "Provider Extension data.")

    Else

      ' No error child is added on this path. The caller receives the Broker's own unsuccessful
      ' result.
      SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
      "GetProviderExtensions", "Faild to extract Provider Extension data.")

    End If

    Return objResult

  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	Retrieves the methods for the Provider Extension from the Agent on the
  '''   remote Server.
  ''' </summary>
  ''' <param name="ProviderExtensionRef">An object instance representing the 
  '''   parent Provider Extension object instance.</param>
  ''' <param name="ProviderMethodsRef">The collection of methods to populate.</param>
  ''' <param name="IsSynchronising">Flag to indicate if this method should be
  '''   executed from within the synchronisation engine.</param>
  ''' <returns>The response object instance containing the retrieved data.</returns>
  ''' <remarks>
  '''   <list type="table">
  '''   <listheader><b>Broker Tasks Used</b></listheader>
  '''   <item>GetProviderExtensionMethods</item>
  '''   </list>
  '''   <newpara>
  '''   <list type="table">
  '''   <listheader><b>Remote Methods Used</b></listheader>
  '''   <item>GetProviderExtensionMethods</item>
  '''   </list>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function GetMethods(ByRef ProviderExtensionRef As ProviderExtension, _
                                    ByRef ProviderMethodsRef As ProviderMethodCollection, _
                                    ByVal IsSynchronising As Boolean) As Result

    ''' =========================================================================
    ''' We will need the following local variables.
    ''' =========================================================================

    Dim dttStartDate As Date = Date.UtcNow
    ' dttStartDate is taken once at the start of the call and used for both date arguments of
    ' every method and parameter built here, so all of them share one timestamp.
    Dim blnIsReadOnly As Boolean
    Dim strFriendlyName As String
    Dim blnIsRequired As Boolean
    Dim intMaximumValue As Integer
    Dim strDefaultValue As String
    Dim strPossibleValues As String
    Dim objParameter As XmlNode
    Dim objParameters As XmlNodeList
    Dim intMinimumValue As Integer
    Dim strName As String
    Dim strParameterName As String
    Dim strParameterFriendlyName As String
    Dim strParameterType As String
    Dim objResponse As Result = Nothing
    Dim objResultError As Result = Nothing
    Dim objTasks As New TaskCollection
    Dim objTaskParameters As New SOLTAVIK.Base.ParameterPropertyCollection
    Dim objXmlDoc As XmlDocument = Nothing
    Dim objNodes As XmlNodeList = Nothing
    Dim objNameNode As XmlNode = Nothing
    ' Reassigned for each parameter, either to Nothing or to a new Regex, so no pattern carries
    ' over from one parameter to the next.
    Dim regExp As System.Text.RegularExpressions.Regex = Nothing
    Dim objProviderMethod As ProviderMethod = Nothing
    Dim guidReference As Guid = Nothing
    Dim blnPermittedTags As Boolean = False
    ' Reset to empty at the top of each parameter's tag handling, because it is only reassigned
    ' when ShowTagText is true.
    Dim strPermittedTags As String = String.Empty

    ''' =========================================================================
    ''' Log the fact that we are about to retrieve all of the methods for the
    ''' specified provider extension from the remote server (via the Broker).
    ''' =========================================================================

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
    "GetMethods", String.Format("Attempting to retrieve the Methods for " & _
    "the Provider Extension (Guid: {0}, Version {1}) from Server Id {2}.", _
    ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
    ProviderExtensionRef.Version, ProviderExtensionRef.ParentServer.ServerId))

    ''' =========================================================================
    ''' Build a task collection to get the methods from the agent on the remote
    ''' server, for the given Provider Extension.
    ''' =========================================================================

    objTaskParameters.Add("ExtensionGuid", ProviderExtensionRef.ExtensionGuid.ToString.ToUpper)
    ' Sends the uppercase ExtensionGuid and the ExtensionVersion to the extension's parent server.
    ' IsSynchronising is passed straight through as the task's fourth argument.
    objTaskParameters.Add("ExtensionVersion", ProviderExtensionRef.Version)
    objTasks.Add("GetProviderExtensionMethods", ProviderExtensionRef.ParentServer, _
                  objTaskParameters, IsSynchronising)

    ''' =========================================================================
    ''' Execute the task as either a synchronous or asynchronous operation on the
    ''' Broker.
    ''' =========================================================================

    objResponse = CoreEngine.GetInstance.ExecuteBrokerTasks(objTasks)

    ''' =========================================================================
    ''' Check that the task was executed successfully.
    ''' =========================================================================

    If objResponse.Status = ResponseStatus.Success Then

      ' As in GetProviderExtensions, parsing is skipped when the Broker status is not Success. The
      ' response is then returned with no log entry and no error child.
      Try

        ''' =====================================================================
        ''' Next, parse the XML and perfrom a for loop on each node. 
        ''' Deserialise the method data into a method object instance and 
        ''' add the method to the collection being supplied by reference.
        ''' =====================================================================

        objXmlDoc = objResponse.GetXml
        ' The expected shape is a public_methods root of method elements. Each holds Name,
        ' optional FriendlyName and IsReadOnly, and required IsSubDomainListRequired and
        ' IsDomainAliasListRequired attributes, plus a parameters element with parameter and
        ' reference_parameter children.
        objNodes = objXmlDoc.SelectNodes("public_methods/method")

        ' Each method is built completely, including all its parameters, before it is added, so an
        ' exception leaves out the method being read but keeps those added earlier.
        For Each objNameNode In objNodes

          If objNameNode.Attributes("FriendlyName") Is Nothing Then
            ' A missing FriendlyName is stored as the marker text "!$%NULL%$!" rather than
            ' Nothing, and the same marker is used below for absent PossibleValues and reference
            ' parameters. An empty FriendlyName attribute is kept as empty, because only absence
            ' is tested here.
            strFriendlyName = "!$%NULL%$!"
          Else
            strFriendlyName = objNameNode.Attributes("FriendlyName").Value
          End If

          If objNameNode.Attributes("IsReadOnly") Is Nothing Then
            ' An absent IsReadOnly means False. A present value goes through Boolean.Parse, which
            ' accepts "true" or "False" in any letter case but throws on "1" or on an empty value.
            blnIsReadOnly = False
          Else
            blnIsReadOnly = Boolean.Parse(objNameNode.Attributes("IsReadOnly").Value)
          End If

          ' Name has no Nothing check, so a method element without it throws and stops the
          ' remaining methods.
          strName = objNameNode.Attributes("Name").Value

          ' The two list flags use CBool, which, unlike Boolean.Parse, also accepts numeric text
          ' such as "1" or "0". A missing attribute throws because .Value is read on Nothing.
          objProviderMethod = New ProviderMethod(-1, _
            ProviderExtensionRef.ExtensionGuid, strName, strFriendlyName, _
            blnIsReadOnly, CBool( _
            objNameNode.Attributes("IsSubDomainListRequired").Value), _
            CBool( _
            objNameNode.Attributes("IsDomainAliasListRequired").Value), _
            dttStartDate, dttStartDate)

          ' Plain parameter elements are read first and reference_parameter elements second. In
          ' Parameters, all plain ones therefore come before all reference ones, whatever their
          ' order in the XML.
          objParameters = objNameNode.SelectNodes("./parameters/parameter")

          ' An empty parameters element, or none at all, yields an empty node list, so a method
          ' with no parameters is still added.
          For Each objParameter In objParameters

            ' Name, FriendlyName and Type are required on each parameter element. A missing one
            ' throws and drops the whole current method.
            strParameterName = objParameter.Attributes("Name").Value
            strParameterFriendlyName = objParameter.Attributes("FriendlyName").Value
            strParameterType = objParameter.Attributes("Type").Value

            ''' =====================================================================
            ''' Set the object variables and ensuring that they are set
            ''' to "nothing" if the values are null.
            ''' =====================================================================

            If objParameter.Attributes("RegularExpression") Is Nothing OrElse _
                  objParameter.Attributes("RegularExpression").Value = String.Empty Then
              ' Absent and empty patterns both give Nothing, so an empty RegularExpression
              ' attribute never becomes a Regex that matches every input.
              regExp = Nothing
            Else
              ' The pattern is compiled here. An invalid pattern raises ArgumentException, which
              ' reaches the catch and ends parsing of all remaining methods.
              regExp = New System.Text.RegularExpressions.Regex( _
                objParameter.Attributes("RegularExpression").Value)
            End If

            If objParameter.Attributes("MinimumValue") Is Nothing OrElse _
                  objParameter.Attributes("MinimumValue").Value = String.Empty Then
              ' An absent or empty MinimumValue becomes -1. A present value must be integer text:
              ' "5" gives 5, while "5.0" throws.
              intMinimumValue = -1
            Else
              intMinimumValue = _
                Integer.Parse(objParameter.Attributes("MinimumValue").Value)
            End If

            If objParameter.Attributes("MaximumValue") Is Nothing OrElse _
                  objParameter.Attributes("MaximumValue").Value = String.Empty Then
              ' The same rule as the minimum applies: absent or empty gives -1, and any other text
              ' must parse as an Integer.
              intMaximumValue = -1
            Else
              intMaximumValue = _
                Integer.Parse(objParameter.Attributes("MaximumValue").Value)
            End If

            If objParameter.Attributes("DefaultValue") Is Nothing OrElse _
                  objParameter.Attributes("DefaultValue").Value = String.Empty Then
              ' Absent and empty DefaultValue both end up as String.Empty, unlike PossibleValues
              ' below, which uses the marker text.
              strDefaultValue = String.Empty
            Else
              strDefaultValue = objParameter.Attributes("DefaultValue").Value
            End If

            If objParameter.Attributes("PossibleValues") Is Nothing OrElse _
                  objParameter.Attributes("PossibleValues").Value = String.Empty Then
              ' Absent or empty PossibleValues becomes the marker "!$%NULL%$!", so an empty list
              ' and a missing list are stored identically.
              strPossibleValues = "!$%NULL%$!"
            Else
              strPossibleValues = objParameter.Attributes("PossibleValues").Value
            End If

            ' Only a missing IsRequired defaults to False. An empty IsRequired reaches CBool and
            ' throws InvalidCastException, which the catch reports as an invalid config document.
            If objParameter.Attributes("IsRequired") Is Nothing Then
              blnIsRequired = False
            Else
              blnIsRequired = CBool( _
                objParameter.Attributes("IsRequired").Value)
            End If

            ' ShowTagText decides whether PermittedTags is read at all. Absent or empty counts as
            ' False, and a present value goes through Boolean.Parse.
            If objParameter.Attributes("ShowTagText") Is Nothing OrElse _
                  objParameter.Attributes("ShowTagText").Value = String.Empty Then
              blnPermittedTags = False
            Else
              blnPermittedTags = _
                Boolean.Parse(objParameter.Attributes("ShowTagText").Value)
            End If

            ' Cleared first so a tag list from the previous parameter cannot carry over when this
            ' parameter has tag text off.
            strPermittedTags = String.Empty
            If blnPermittedTags Then
              ' Tags are kept only when ShowTagText is True and PermittedTags is present and
              ' non-empty. For example, ShowTagText="False" with PermittedTags="b,i" yields an
              ' empty string.
              If objParameter.Attributes("PermittedTags") IsNot Nothing AndAlso _
                  objParameter.Attributes("PermittedTags").Value <> String.Empty Then
                strPermittedTags = objParameter.Attributes("PermittedTags").Value
              End If
            End If

            ' Plain parameters take Guid.Empty as their reference Guid and the bounds, default and
            ' possible values worked out above. Reference parameters below take the Guid from
            ' their own attribute instead.
            objProviderMethod.Parameters.Add(New ProviderMethodParameter(-1, -1, _
              strParameterName, strParameterFriendlyName, strParameterType, _
              Guid.Empty, regExp, intMinimumValue, _
              intMaximumValue, strDefaultValue, strPossibleValues, blnIsRequired, _
              blnPermittedTags, strPermittedTags, dttStartDate, dttStartDate))

          Next

          ' Reference parameters carry only Name, ReferenceGuid, Type and an optional IsRequired.
          ' ReferenceGuid must be text the Guid constructor accepts, or it throws FormatException
          ' and ends parsing.
          objParameters = objNameNode.SelectNodes("./parameters/reference_parameter")

          For Each objParameter In objParameters

            strParameterName = objParameter.Attributes("Name").Value
            guidReference = New Guid(objParameter.Attributes("ReferenceGuid").Value)
            strParameterType = objParameter.Attributes("Type").Value
            ' Same IsRequired rule as plain parameters: missing means False, and present text goes
            ' through CBool.
            If objParameter.Attributes("IsRequired") Is Nothing Then
              blnIsRequired = False
            Else
              blnIsRequired = CBool( _
                objParameter.Attributes("IsRequired").Value)
            End If

            ' Fields a reference parameter does not supply are filled in here. Friendly name,
            ' default and possible values get the marker text, both bounds get
            ' VoidValue.VoidInteger instead of -1, the pattern is Nothing and tag text is off.
            objProviderMethod.Parameters.Add(New ProviderMethodParameter(-1, -1, _
              strParameterName, "!$%NULL%$!", strParameterType, guidReference, Nothing, _
              Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, "!$%NULL%$!", "!$%NULL%$!", blnIsRequired, _
              False, String.Empty, dttStartDate, dttStartDate))

          Next

          ' Reached only after every parameter of the method parsed. Methods added on earlier
          ' passes stay in the collection if a later one throws.
          ProviderMethodsRef.Add(objProviderMethod)

        Next

      Catch ex As Exception

        ''' =====================================================================
        ''' Log and report the error.
        ''' =====================================================================

        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
        "GetMethods", String.Format("The exception {0} occurred " & _
        "while attempting to retrieve Provider Extension Methods.", ex.Message))

        ''' =====================================================================
        ''' Set the XML error code child.
        ''' =====================================================================

        objResultError = New Result
        ' Code 3 with a providerextensionname= detail naming the extension. GetExtensionLimits and
        ' GetExtensionProperties use the same code and detail format.
        objResultError.SetResponse(ResponseStatus.Failure, 3, _
        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderExtensionError", _
        String.Format("providerextensionname={0}", ProviderExtensionRef.Name))
        ' The advanced text names the extension by Name, Guid and Version but leaves out
        ' ex.Message, which only reaches the log entry above.
        objResultError.AdvancedErrors = String.Format("The Provider Extension: " & _
        "(Name: {0}, Guid: {1}, Version: {2} has an invalid Config XML document.", _
        ProviderExtensionRef.Name, ProviderExtensionRef.ExtensionGuid.ToString, _
        ProviderExtensionRef.Version)
        ' Attached to the Broker's success response, which is returned together with whatever
        ' methods were parsed before the exception.
        objResponse.AppendChild(objResultError)

      End Try

    End If

    Return objResponse

  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	Retrieves the limits for the Provider Extension from the Agent on the
  '''   remote Server.
  ''' </summary>
  ''' <param name="ProviderExtensionRef">An object instance representing the 
  '''   parent Provider Extension object instance.</param>
  ''' <param name="ExtensionLimitsRef">The collection of limits to populate.</param>
  ''' <param name="IsSynchronising">Flag to indicate if this method should be
  '''   executed from within the synchronisation engine.</param>
  ''' <returns>The response object instance containing the retrieved data.</returns>
  ''' <remarks>
  '''   <list type="table">
  '''   <listheader><b>Broker Tasks Used</b></listheader>
  '''   <item>GetProviderExtensionLimits</item>
  '''   </list>
  '''   <newpara>
  '''   <list type="table">
  '''   <listheader><b>Remote Methods Used</b></listheader>
  '''   <item>GetProviderExtensionLimits</item>
  '''   </list>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function GetExtensionLimits(ByRef ProviderExtensionRef As ProviderExtension, _
                                            ByRef ExtensionLimitsRef As ProviderLimitCollection, _
                                            ByVal IsSynchronising As Boolean) As Result

    ''' =========================================================================
    ''' We will need the following local variables.
    ''' =========================================================================

    Dim dttStartDate As Date = Date.UtcNow
    Dim objLimitMethod As XmlNode
    Dim objLimitMethods As XmlNodeList
    Dim strLimitMethod As String
    Dim blnIsPassThrough As Boolean
    Dim objActionType As SOLTAVIK.Base.Enumerators.LimitActionType
    Dim objDataType As SOLTAVIK.Base.Enumerators.DataTypeEnum
    Dim strFriendlyName As String
    Dim strName As String
    Dim objResponse As Result = Nothing
    Dim objResultError As Result = Nothing
    Dim objTasks As New TaskCollection
    Dim objParameters As New SOLTAVIK.Base.ParameterPropertyCollection
    Dim objXmlDoc As XmlDocument = Nothing
    Dim objNodes As XmlNodeList = Nothing
    Dim objNameNode As XmlNode = Nothing

    ''' =========================================================================
    ''' Log the fact that we are about to retrieve all of the limits for the
    ''' specified provider extension from the remote server (via the Broker).
    ''' =========================================================================

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
    "GetExtensionLimits", String.Format("Attempting to retrieve the Limits " & _
    "for the Provider Extension (Guid: {0}, Version {1}) from Server Id {2}.", _
    ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
    ProviderExtensionRef.Version, ProviderExtensionRef.ParentServer.ServerId))

    ''' =========================================================================
    ''' Build a task collection to get the limits from the agent on the remote
    ''' server, for the given Provider Extension.
    ''' =========================================================================

    objParameters.Add("ExtensionGuid", ProviderExtensionRef.ExtensionGuid.ToString.ToUpper)
    ' Same request shape as GetMethods, sent as a GetProviderExtensionLimits task: the uppercase
    ' ExtensionGuid and the ExtensionVersion, with IsSynchronising passed through.
    objParameters.Add("ExtensionVersion", ProviderExtensionRef.Version)
    objTasks.Add("GetProviderExtensionLimits", ProviderExtensionRef.ParentServer, _
                  objParameters, IsSynchronising)

    ''' =========================================================================
    ''' Execute the task as either a synchronous or asynchronous operation on the
    ''' Broker.
    ''' =========================================================================

    objResponse = CoreEngine.GetInstance.ExecuteBrokerTasks(objTasks)

    ''' =========================================================================
    ''' Check that the task was executed successfully.
    ''' =========================================================================

    If objResponse.Status = ResponseStatus.Success Then

      ' Parsing runs only for a successful Broker result. Otherwise the response is returned
      ' untouched and ExtensionLimitsRef is left as it was.
      Try

        ''' =====================================================================
        ''' Next, parse the XML and perform a for loop on each node to add
        ''' the limit and the child limit methods to the collection being 
        ''' passed in by reference.
        ''' =====================================================================

        objXmlDoc = objResponse.GetXml

        ' The expected shape is a limits root of limit elements, each with Name, FriendlyName,
        ' Type and IsPassThrough. A limit that is not pass-through also has a methods element
        ' whose method children carry Name and Action.
        objNodes = objXmlDoc.SelectNodes("limits/limit")

        For Each objNameNode In objNodes

          ' Name, FriendlyName, Type and IsPassThrough are read without a Nothing check, so each
          ' is required on every limit.
          strName = objNameNode.Attributes("Name").Value
          strFriendlyName = objNameNode.Attributes("FriendlyName").Value
          objDataType = SOLTAVIK.Base.Enumerators.DataType.ConvertToDataType(objNameNode.Attributes("Type").Value)
          ' Boolean.Parse rejects numeric text, so IsPassThrough must be "true" or "false" in any
          ' letter case.
          blnIsPassThrough = Boolean.Parse(objNameNode.Attributes("IsPassThrough").Value)
          If blnIsPassThrough Then
            ' A pass-through limit becomes exactly one entry with an empty method name and the
            ' PassThrough action, and any methods element under it is ignored. The type code and
            ' online service type code come from the extension object, not from the XML.
            ExtensionLimitsRef.Add(New ProviderLimit(strName, strFriendlyName, objDataType, _
            ProviderExtensionRef.ExtensionGuid, ProviderExtensionRef.Type.Code, _
            ProviderExtensionRef.OnlineServiceType.Code, String.Empty, _
            SOLTAVIK.Base.Enumerators.LimitActionType.PassThrough, dttStartDate, dttStartDate))
          Else
            ' A non-pass-through limit becomes one entry per method child, all sharing the limit's
            ' Name, FriendlyName and data type. A limit with methods A and B adds two entries. One
            ' with no methods element adds none, because SelectNodes returns an empty list.
            objLimitMethods = objNameNode.SelectNodes("./methods/method")

            For Each objLimitMethod In objLimitMethods

              strLimitMethod = objLimitMethod.Attributes("Name").Value
              ' Enum.Parse matches the Action text against LimitActionType member names
              ' case-sensitively and also accepts numeric text. Unknown text throws
              ' ArgumentException and ends parsing of the remaining limits.
              objActionType = CByte([Enum].Parse(GetType(SOLTAVIK.Base.Enumerators.LimitActionType), _
                                            objLimitMethod.Attributes("Action").Value))

              ''' =================================================================
              ''' Finally, add the limit to the collection
              ''' =================================================================

              ExtensionLimitsRef.Add(New ProviderLimit(strName, strFriendlyName, objDataType, _
                             ProviderExtensionRef.ExtensionGuid, ProviderExtensionRef.Type.Code, _
                             ProviderExtensionRef.OnlineServiceType.Code, strLimitMethod, _
                             objActionType, dttStartDate, dttStartDate))

            Next
          End If
        Next

      Catch ex As Exception

        ''' =====================================================================
        ''' Log and report the error.
        ''' =====================================================================

        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
        "GetExtensionLimits", String.Format("The exception {0} occurred " & _
        "while attempting to retrieve Provider Extension Limits.", ex.Message))

        ''' =====================================================================
        ''' Set the XML error code child.
        ''' =====================================================================

        objResultError = New Result
        ' Failure child with code 3 identifying the extension. Entries already added to
        ' ExtensionLimitsRef are kept.
        objResultError.SetResponse(ResponseStatus.Failure, 3, _
        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderExtensionError", _
        String.Format("providerextensionname={0}", ProviderExtensionRef.Name))
        objResultError.AdvancedErrors = String.Format("The Provider " & _
        "Extension: (Name: {0}, Guid: {1}, Version: {2} has an invalid " & _
        "Config XML document.", ProviderExtensionRef.Name, _
        ProviderExtensionRef.ExtensionGuid.ToString, ProviderExtensionRef.Version)
        objResponse.AppendChild(objResultError)

      End Try

    End If

    Return objResponse

  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	Retrieves the properties for the Provider Extension from the Agent on the
  '''   remote Server.
  ''' </summary>
  ''' <param name="ProviderExtensionRef">An object instance representing the 
  '''   parent Provider Extension object instance.</param>
  ''' <param name="ExtensionPropertiesRef">The collection of properties to populate.</param>
  ''' <param name="IsSynchronising">Flag to indicate if this method should be
  '''   executed from within the synchronisation engine.</param>
  ''' <returns>The response object instance containing the retrieved data.</returns>
  ''' <remarks>
  '''   <list type="table">
  '''   <listheader><b>Broker Tasks Used</b></listheader>
  '''   <item>GetProviderExtensionProperties</item>
  '''   </list>
  '''   <newpara>
  '''   <list type="table">
  '''   <listheader><b>Remote Methods Used</b></listheader>
  '''   <item>GetProviderExtensionProperties</item>
  '''   </list>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function GetExtensionProperties(ByRef ProviderExtensionRef As ProviderExtension, _
                                        ByRef ExtensionPropertiesRef As SOLTAVIK.Base.Provider.ProviderPropertyCollection, _
                                        ByVal IsSynchronising As Boolean) As Result

    ''' =========================================================================
    ''' We will need the following local variables.
    ''' =========================================================================

    Dim strDefaultValue As String
    Dim objProperty As XmlNode
    Dim blnIsPublic As Boolean = False
    Dim blnIsRequired As Boolean = False
    Dim intMaximumValue As Integer
    Dim strValuesList As String
    Dim intMinimumValue As Integer
    Dim regExp As System.Text.RegularExpressions.Regex = Nothing
    Dim objResponse As Result = Nothing
    Dim objResultError As Result = Nothing
    Dim objTasks As New TaskCollection
    Dim objParameters As New SOLTAVIK.Base.ParameterPropertyCollection
    Dim objXmlDoc As XmlDocument = Nothing
    Dim objNodes As XmlNodeList = Nothing
    Dim strPermittedTags As String = String.Empty
    Dim blnPermittedTags As Boolean = False
    Dim name As String
    Dim friendlyname As String
    Dim type As String

    ''' =========================================================================
    ''' Log the fact that we are about to retrieve all of the properties for the
    ''' specified provider extension from the remote server (via the Broker).
    ''' =========================================================================

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
    "GetExtensionProperties", String.Format("Attempting to retrieve the " & _
    "Properties for the Provider Extension (Guid: {0}, Version {1}) from " & _
    "Server Id {2}.", ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
    ProviderExtensionRef.Version, ProviderExtensionRef.ParentServer.ServerId))

    ''' =========================================================================
    ''' Build a task collection to get the properties from the agent on the remote
    ''' server, for the given Provider Extension.
    ''' =========================================================================

    objParameters.Add("ExtensionGuid", ProviderExtensionRef.ExtensionGuid.ToString.ToUpper)
    ' Asks the parent server for the extension's properties through a
    ' GetProviderExtensionProperties task. Each parsed property is passed to
    ' ExtensionPropertiesRef.Add as separate values rather than as a built object.
    objParameters.Add("ExtensionVersion", ProviderExtensionRef.Version)
    objTasks.Add("GetProviderExtensionProperties", ProviderExtensionRef.ParentServer, _
                  objParameters, IsSynchronising)

    ''' =========================================================================
    ''' Execute the task as either a synchronous or asynchronous operation on the
    ''' Broker.
    ''' =========================================================================

    objResponse = CoreEngine.GetInstance.ExecuteBrokerTasks(objTasks)

    ''' =========================================================================
    ''' Check that the task was executed successfully.
    ''' =========================================================================

    If objResponse.Status = ResponseStatus.Success Then

      ' As with the other fetches, nothing is parsed unless the Broker returned Success.
      Try

        ''' =====================================================================
        ''' Next, parse the XML and perfrom a for loop on each node to add 
        ''' the property to the collection being supplied by reference.
        ''' =====================================================================

        objXmlDoc = objResponse.GetXml
        ' The expected shape is a properties root of property elements. Name, FriendlyName, Type
        ' and IsPublic are read without a Nothing check, so each is required.
        objNodes = objXmlDoc.SelectNodes("properties/property")

        For Each objProperty In objNodes

          '''=============================================================================
          ''' Set the object variables.  The values in the XML will never be null (apart from 
          ''' the DefaultValue.
          '''=============================================================================

          name = objProperty.Attributes("Name").Value
          friendlyname = objProperty.Attributes("FriendlyName").Value
          type = objProperty.Attributes("Type").Value
          ' IsPublic goes through Boolean.Parse, so numeric text such as "1" throws here, even
          ' though IsRequired below accepts it through CBool.
          blnIsPublic = Boolean.Parse(objProperty.Attributes("IsPublic").Value)

          ' Same pattern rule as method parameters: absent or empty gives Nothing, and an invalid
          ' pattern throws into the catch.
          If objProperty.Attributes("RegularExpression") Is Nothing OrElse _
             objProperty.Attributes("RegularExpression").Value = String.Empty Then
            regExp = Nothing
          Else
            regExp = New System.Text.RegularExpressions.Regex(objProperty.Attributes("RegularExpression").Value)
          End If

          ' The bounds follow the method-parameter rule: absent or empty gives -1, and any other
          ' text must parse as an Integer.
          If objProperty.Attributes("MinimumValue") Is Nothing OrElse _
             objProperty.Attributes("MinimumValue").Value = String.Empty Then
            intMinimumValue = -1
          Else
            intMinimumValue = Integer.Parse(objProperty.Attributes("MinimumValue").Value)
          End If

          If objProperty.Attributes("MaximumValue") Is Nothing OrElse _
             objProperty.Attributes("MaximumValue").Value = String.Empty Then
            intMaximumValue = -1
          Else
            intMaximumValue = Integer.Parse(objProperty.Attributes("MaximumValue").Value)
          End If

          ' The default is read from an attribute named Default, whereas method parameters use
          ' DefaultValue. Absent or empty yields String.Empty.
          If objProperty.Attributes("Default") Is Nothing OrElse _
             objProperty.Attributes("Default").Value = String.Empty Then
            strDefaultValue = String.Empty
          Else
            strDefaultValue = objProperty.Attributes("Default").Value
          End If


          ' Absent or empty PossibleValues becomes the same marker text used for method
          ' parameters.
          If objProperty.Attributes("PossibleValues") Is Nothing OrElse _
             objProperty.Attributes("PossibleValues").Value = String.Empty Then
            strValuesList = "!$%NULL%$!"
          Else
            strValuesList = objProperty.Attributes("PossibleValues").Value
          End If


          ' A missing IsRequired means False. Present text is converted with CBool, so both "True"
          ' and "1" give True.
          If objProperty.Attributes("IsRequired") Is Nothing Then
            blnIsRequired = False
          Else
            blnIsRequired = CBool(objProperty.Attributes("IsRequired").Value)
          End If

          If objProperty.Attributes("ShowTagText") Is Nothing OrElse _
                objProperty.Attributes("ShowTagText").Value = String.Empty Then
            blnPermittedTags = False
          Else
            blnPermittedTags = _
              Boolean.Parse(objProperty.Attributes("ShowTagText").Value)
          End If

          ' As with method parameters, the tag list is cleared for each property and kept only
          ' when ShowTagText parsed True and PermittedTags is non-empty.
          strPermittedTags = String.Empty
          If blnPermittedTags Then
            If objProperty.Attributes("PermittedTags") IsNot Nothing AndAlso _
                objProperty.Attributes("PermittedTags").Value <> String.Empty Then
              strPermittedTags = objProperty.Attributes("PermittedTags").Value
            End If
          End If

          ' Properties parsed before an exception stay in the collection, and the one being read
          ' when it throws is not added.
          ExtensionPropertiesRef.Add(name, friendlyname, type, blnIsPublic, _
                              regExp, intMinimumValue, intMaximumValue, _
                              strDefaultValue, strValuesList, blnIsRequired, _
                              blnPermittedTags, strPermittedTags)

        Next

      Catch ex As Exception

        ''' =====================================================================
        ''' Log and report the error.
        ''' =====================================================================

        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
        "GetExtensionProperties", String.Format("The exception {0} occurred " & _
        "while attempting to retrieve Provider Extension Properties.", ex.Message))

        ''' =====================================================================
        ''' Set the XML error code child.
        ''' =====================================================================

        objResultError = New Result
        ' Same failure code and detail format as GetMethods and GetExtensionLimits, attached as a
        ' child of the Broker response.
        objResultError.SetResponse(ResponseStatus.Failure, 3, _
        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderExtensionError", _
        String.Format("providerextensionname={0}", ProviderExtensionRef.Name))
        objResultError.AdvancedErrors = String.Format("The Provider Extension: " & _
        "(Name: {0}, Guid: {1}, Version: {2} has an invalid Config XML document.", _
        ProviderExtensionRef.Name, ProviderExtensionRef.ExtensionGuid.ToString, _
        ProviderExtensionRef.Version)
        objResponse.AppendChild(objResultError)

      End Try

    End If

    Return objResponse

  End Function

  ''' <summary>
  ''' Fetches one extension by Guid and version from ServerRef, replaces ProviderExtensionRef with a
  ''' new object built from the returned configuration, then attaches its limits. Unlike the other
  ''' fetches, the target server comes from an argument rather than an extension's ParentServer. The
  ''' caller's reference is replaced only after every assembly property has parsed.
  ''' </summary>
  Friend Shared Function GetProviderExtension(ByRef ServerRef As Server, _
                                              ByVal ServerProviderExtensionGuid As Guid, _
                                              ByVal ServerProviderVersion As String, _
                                              ByRef ProviderExtensionRef As ProviderExtension, _
                                              ByVal IsSynchronising As Boolean) As Result
    ''' =========================================================================
    ''' Declare the local variables that we will require.
    ''' =========================================================================

    Dim tasks As TaskCollection
    Dim objProperties As XmlNodeList
    Dim objProperty As XmlNode
    Dim objMethodNode As XmlNode
    Dim blnIsPassThrough As Boolean = False
    Dim strLimitMethod As String
    Dim objActionType As SOLTAVIK.Base.Enumerators.LimitActionType
    Dim dttStartDate As Date = Date.UtcNow
    Dim strCulture As String
    Dim strPublicKeyToken As String
    Dim xmlDoc As XmlDocument
    Dim assemblyNode As XmlNode
    Dim strType As String
    Dim strName As String
    Dim strFriendlyName As String
    Dim strVersion As String
    Dim dttCreationDate As Date
    Dim dttLastModifiedDate As Date
    Dim strDataType As String
    Dim resultError As Result = Nothing
    Dim extensionResult As Result = Nothing
    Dim guidExtension As New Guid
    Dim taskParameters As New ParameterPropertyCollection
    ' Limits are gathered here and attached only after the Try, rather than added to the extension
    ' one by one during parsing.
    Dim providerExtensionLimits As New ProviderLimitCollection
    Dim onlineServiceTypeNode As XmlNode = Nothing
    Dim strLimitName As String
    Dim strLimitFriendlyName As String
    Dim intOnlineServiceType As Integer = 1


    ''' =========================================================================
    ''' Log the fact that we are about to retrieve the provider extension from
    ''' the remote server (via the Broker).
    ''' =========================================================================

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
    "GetProviderExtension", String.Format("Attempting to retrieve the " & _
    "Provider Extension (Guid: {0}, Version {1}) from Server Id {2}.", _
    ServerProviderExtensionGuid.ToString.ToUpper, _
    ServerProviderVersion, ServerRef.ServerId))

    ''' =========================================================================
    ''' Build a task collection to get the provider extension from the remote 
    ''' server.
    ''' =========================================================================

    taskParameters.Add("ProviderExtensionGuid", ServerProviderExtensionGuid.ToString.ToUpper)
    ' The key names differ from the other fetches: ProviderExtensionGuid and
    ' ProviderExtensionVersion. The version is sent as the caller gave it.
    taskParameters.Add("ProviderExtensionVersion", ServerProviderVersion)
    tasks = New TaskCollection
    tasks.Add("GetProviderExtension", ServerRef, taskParameters, IsSynchronising)

    ''' =========================================================================
    ''' Execute the task collection to retrieve the provider extension from the
    ''' Broker.
    ''' =========================================================================

    extensionResult = CoreEngine.GetInstance.ExecuteBrokerTasks(tasks)

    ''' =========================================================================
    ''' Check that the task was executed successfully.
    ''' =========================================================================

    If extensionResult.Status = ResponseStatus.Success Then

      ' Skipped when the Broker result is not Success. ProviderExtensionRef then keeps whatever
      ' the caller passed in.
      Try

        ''' =====================================================================
        ''' Attempt to load the loaded XML into an XML document.
        ''' =====================================================================

        xmlDoc = extensionResult.GetXml
        ' The expected shape is a configuration root whose assembly child has Guid and Name
        ' attributes and a properties list, plus a settings/limits section read further down.
        ' Every property except OnlineServiceType is read without a Nothing check, so a missing
        ' one throws before ProviderExtensionRef is replaced.
        assemblyNode = xmlDoc.SelectSingleNode("configuration/assembly")
        ' The Guid constructor throws FormatException on text it cannot read, which also ends in
        ' the catch.
        guidExtension = New Guid(assemblyNode.Attributes("Guid").Value)
        strName = assemblyNode.Attributes("Name").Value
        strType = assemblyNode.SelectSingleNode( _
                               "./properties/property[@Name='Type']" _
                               ).Attributes("Value").Value
        ' The service type here comes from the OnlineServiceType property, as in
        ' GetProviderExtensions. When that property is absent, the value stays 1.
        onlineServiceTypeNode = assemblyNode.SelectSingleNode( _
                                         "./properties/property[@Name='OnlineServiceType']")
        If Not onlineServiceTypeNode Is Nothing Then
          intOnlineServiceType = Integer.Parse( _
                             onlineServiceTypeNode.Attributes("Value").Value)
        End If
        strFriendlyName = assemblyNode.SelectSingleNode( _
                              "./properties/property[@Name='FriendlyName']" _
                              ).Attributes("Value").Value
        strVersion = assemblyNode.SelectSingleNode( _
                           "./properties/property[@Name='Version']" _
                           ).Attributes("Value").Value
        strCulture = assemblyNode.SelectSingleNode( _
                          "./properties/property[@Name='Culture']" _
                          ).Attributes("Value").Value
        strPublicKeyToken = assemblyNode.SelectSingleNode( _
                                     "./properties/property[@Name='PublicKeyToken']" _
                                     ).Attributes("Value").Value
        ' CreationDate and LastModifiedDate are tick counts turned into UTC dates. Long.Parse
        ' throws on anything but integer text, and the Date constructor throws on a count outside
        ' the DateTime range.
        dttCreationDate = New Date(Long.Parse(assemblyNode.SelectSingleNode( _
                                     "./properties/property[@Name='CreationDate']" _
                                     ).Attributes("Value").Value), DateTimeKind.Utc)
        ' These values feed the constructor below. Type is parsed there with Integer.Parse, so a
        ' non-numeric Type also throws.
        dttLastModifiedDate = New Date(Long.Parse(assemblyNode.SelectSingleNode( _
                                     "./properties/property[@Name='LastModifiedDate']" _
                                     ).Attributes("Value").Value), DateTimeKind.Utc)

        ''' =====================================================================
        ''' Create the Provider Extension object instance from the xml.
        ''' =====================================================================

        ProviderExtensionRef = New ProviderExtension(guidExtension, _
                                                      Integer.Parse(strType), _
                                                      intOnlineServiceType, _
                                                      strName, _
                                                      strFriendlyName, _
                                                      strVersion, _
                                                      strCulture, _
                                                      strPublicKeyToken, _
                                                      dttCreationDate, _
                                                      dttLastModifiedDate, _
                                                      ServerRef.ServerId)

        ''' =====================================================================
        ''' Extract and set the provider extension limits.
        ''' =====================================================================

        objProperties = xmlDoc.DocumentElement.SelectNodes("./settings/limits/limit")
        ' The path is relative to the root element, so it reads
        ' configuration/settings/limits/limit. Each limit takes the Guid, type code and online
        ' service type code from the extension built just above, which is why the extension must
        ' be created first.
        For Each objProperty In objProperties
          strLimitName = objProperty.Attributes("Name").Value
          strLimitFriendlyName = objProperty.Attributes("FriendlyName").Value
          strDataType = objProperty.Attributes("Type").Value
          ' Same split as GetExtensionLimits: a pass-through limit gives one entry with an empty
          ' method name, and any other limit gives one entry per method.
          blnIsPassThrough = Boolean.Parse(objProperty.Attributes("IsPassThrough").Value)
          If blnIsPassThrough Then
            providerExtensionLimits.Add( _
                New ProviderLimit(strLimitName, strLimitFriendlyName, _
                      SOLTAVIK.Base.Enumerators.DataType.ConvertToDataType(strDataType), _
                      ProviderExtensionRef.ExtensionGuid, _
                      ProviderExtensionRef.Type.Code, _
                      ProviderExtensionRef.OnlineServiceType.Code, _
                      String.Empty, _
                      SOLTAVIK.Base.Enumerators.LimitActionType.PassThrough, _
                      dttStartDate, dttStartDate))
          Else
            ' Every child node of methods is visited, not only method elements, so each child must
            ' carry Name and Action attributes. A limit with no methods element makes
            ' SelectSingleNode return Nothing, and reading ChildNodes then throws.
            For Each objMethodNode In objProperty.SelectSingleNode("./methods").ChildNodes
              strLimitMethod = objMethodNode.Attributes("Name").Value
              ' The Action text is matched against LimitActionType member names as in
              ' GetExtensionLimits, and unknown text throws.
              objActionType = CByte([Enum].Parse(GetType(SOLTAVIK.Base.Enumerators.LimitActionType), _
                                                     objMethodNode.Attributes("Action").Value))
              providerExtensionLimits.Add( _
                  New ProviderLimit(strLimitName, strLimitFriendlyName, _
                        SOLTAVIK.Base.Enumerators.DataType.ConvertToDataType(strDataType), _
                        ProviderExtensionRef.ExtensionGuid, _
                        ProviderExtensionRef.Type.Code, _
                        ProviderExtensionRef.OnlineServiceType.Code, _
                        strLimitMethod, objActionType, dttStartDate, dttStartDate))
            Next
          End If
        Next
      Catch ex As Exception

        ''' =====================================================================
        ''' Log and report the error.
        ''' =====================================================================

        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
        "GetProviderExtension", String.Format("The exception {0} occurred " & _
        "while attempting to retrieve a Provider Extension.", ex.Message))

        ''' =====================================================================
        ''' Set the XML error code child.
        ''' =====================================================================

        resultError = New Result
        ' If the caller passed Nothing and parsing failed before the assignment, the If operators
        ' fall back to an empty name and to the requested Guid and version for the error text.
        resultError.SetResponse(ResponseStatus.Failure, 3, _
        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderExtensionError", _
        String.Format("providerextensionname={0}", If(ProviderExtensionRef Is Nothing, String.Empty, ProviderExtensionRef.Name)))
        resultError.AdvancedErrors = String.Format("The Provider " & _
        "Extension: (Name: {0}, Guid: {1}, Version: {2} has an invalid " & _
        "Config XML document.", If(ProviderExtensionRef Is Nothing, String.Empty, ProviderExtensionRef.Name), _
        If(ProviderExtensionRef Is Nothing, ServerProviderExtensionGuid.ToString, ProviderExtensionRef.ExtensionGuid.ToString), _
        If(ProviderExtensionRef Is Nothing, ServerProviderVersion, ProviderExtensionRef.Version.ToString))
        extensionResult.AppendChild(resultError)

      End Try

      ' Runs after the Try whether or not the catch ran. If an exception came after the extension
      ' was built, the limits parsed up to that point are still attached. Skipped only when
      ' ProviderExtensionRef is Nothing.
      If ProviderExtensionRef IsNot Nothing Then ProviderExtensionRef.SetLimits(providerExtensionLimits)

    End If

    Return extensionResult

  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	Updates a Provider Extension in the core database.
  ''' </summary>
  ''' <param name="ProviderExtensionRef">The object instance of the 
  '''   Provider Extension to be updated.</param>
  ''' <param name="ServerRef">The object instance of the parent Server
  '''   containing the Provider Extension.</param>
  ''' <param name="IsSynchronising">Flag to indicate if this method should be
  '''   executed from within the synchronisation engine.</param>
  ''' <returns>The object instance containing the result of the operation.</returns>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function UpdateProviderExtension(ByRef ProviderExtensionRef As ProviderExtension, _
                                                 ByRef ServerRef As Server, _
                                                 ByVal IsSynchronising As Boolean) As Result

    ' objResponse is what the caller receives. objResult holds the latest step's result and, on
    ' failure, is attached to objResponse as the child showing which step failed.
    Dim objResponse As New Result
    Dim objResult As Result = Nothing
    ' Starts True and is cleared at each failing step just before the jump to CleanUp.
    Dim blnSuccess As Boolean = True
    Dim objReturnedService As Service = Nothing
    Dim objMethod As ModuleMethod = Nothing
    Dim objMethodParameter As ProviderMethodParameter = Nothing
    Dim objMethodParameters As ProviderMethodParameterCollection = Nothing
    Dim strVersion As New Text.StringBuilder

    ''' ==========================================================================================
    ''' Log the fact that we are about to save the provider extension.
    ''' ==========================================================================================

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
      "UpdateProviderExtension", String.Format("Attempting to update " & _
      "the Provider Extension (Guid: {0}, Version {1}) from Server Id {2}.", _
      ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
      ProviderExtensionRef.Version, ServerRef.ServerId))


    Dim objProviderMethod As ProviderMethod
    Dim objProviderMethodParameter As ProviderMethodParameter
    Try

      ''' ==========================================================================================
      '''  Save the Provider Extension.
      ''' ==========================================================================================

      objResult = ProviderEngine.Save(ProviderExtensionRef.ExtensionGuid, _
                                        ProviderExtensionRef.Type.Code, _
                                        ProviderExtensionRef.OnlineServiceType.Code, _
                                        ProviderExtensionRef.Name, _
                                        ProviderExtensionRef.FriendlyName, _
                                        False, ProviderExtensionRef.Version)

      ' The method loop runs only after ProviderEngine.Save has stored the extension's Guid, type
      ' code, online service type code, names and version.
      If objResult.Status = ResponseStatus.Success Then

        ' Methods come from ProviderExtensionRef.Methods(IsSynchronising). For each one, the
        ' latest service using it decides the path. With no such service, the method and all its
        ' parameters are created. With one, the stored method is updated in place, subject to a
        ' version check.
        For Each objProviderMethod In ProviderExtensionRef.Methods(IsSynchronising)

          ' Cleared before each lookup, so a service found for the previous method cannot be
          ' mistaken for this method's if the lookup leaves the argument unset.
          objReturnedService = Nothing
          objResult = ServiceEngine.GetLatestServiceUsingMethod(ProviderExtensionRef.ExtensionGuid, _
                                                       objProviderMethod.Name, objReturnedService)

          ' A failed lookup stops the whole update through the final else branch of this If.
          If objResult.Status = ResponseStatus.Success Then

            ' No service uses this method yet, so a new module method is created with the friendly
            ' name from GetFriendlyName(False) and the method's IsReadOnly flag.
            If objReturnedService Is Nothing Then

              ' The parameter loop below reads objMethod.MethodId, so it depends on Create having
              ' set objMethod.
              objResult = ModuleMethodEngine.GetInstance.Create( _
                                        ProviderExtensionRef.ExtensionGuid, _
                                        objProviderMethod.Name, _
                                        objProviderMethod.GetFriendlyName(False), _
                                        objProviderMethod.IsReadOnly, _
                                        objMethod)

              If objResult.Status = ResponseStatus.Success Then

                ' Every incoming parameter is created under the new method's id. The first failure
                ' stops the update, and rows written before it stay, because nothing in this
                ' method removes them.
                For Each objProviderMethodParameter In objProviderMethod.Parameters

                  objResult = ProviderMethodParameterEngine.Create( _
                                      objMethod.MethodId, _
                                      objProviderMethodParameter.Name, _
                                      objProviderMethodParameter.GetFriendlyName(False), _
                                      objProviderMethodParameter.Type, _
                                      objProviderMethodParameter.ReferenceGuid, _
                                      objProviderMethodParameter.RegularExpression, _
                                      objProviderMethodParameter.MinimumValue, _
                                      objProviderMethodParameter.MaximumValue, _
                                      objProviderMethodParameter.DefaultValue, _
                                      objProviderMethodParameter.PossibleValues, _
                                      objProviderMethodParameter.IsRequired, _
                                      objProviderMethodParameter.AllowTagText, _
                                      objProviderMethodParameter.PermittedTags, _
                                      objMethodParameter)

                  ' This check tests for Failure specifically, while the surrounding steps treat
                  ' any status other than Success as failure.
                  If objResult.Status = ResponseStatus.Failure Then

                    ''' =================================================================
                    ''' If there is a failure for any method parameter we get a failure
                    ''' =================================================================
                    blnSuccess = False
                    ' GoTo CleanUp leaves both loops at once, so objResult still holds the failing
                    ' step when it is reported.
                    GoTo CleanUp

                  End If

                Next

              Else

                ' Creating the method failed, and its result becomes the child reported in the
                ' failure response.
                blnSuccess = False
                GoTo CleanUp

              End If

            Else

              ''' ====================================================================
              ''' Find the maximum version of a service which uses this method and then
              ''' write the version on which we are about to save in the class member,
              ''' if it is greater than that or if the class member has no versions.
              ''' ====================================================================

             
              If strVersion.Length = 0 Then
                ' The first service version seen is stored as it is. A later one replaces it only
                ' when CompareDottedNumber of the later version against the stored one is
                ' positive. For example, with services at 2.0 and then 2.5, 2.5 replaces 2.0 when
                ' that comparison returns more than zero.
                strVersion.Append(objReturnedService.Version)
              Else
                If Utility.CompareDottedNumber(objReturnedService.Version, strVersion.ToString) > 0 Then
                  strVersion.Remove(0, strVersion.Length)
                  strVersion.Append(objReturnedService.Version)
                End If
              End If

              ' Updating goes ahead only when CompareDottedNumber of the extension's version
              ' against the service's version is zero or more. Otherwise the final else fails the
              ' whole update. In that case the child reported is the successful
              ' GetLatestServiceUsingMethod result, because no later call has replaced objResult.
              If Utility.CompareDottedNumber(ProviderExtensionRef.Version, objReturnedService.Version) >= 0 Then

                ' The following lines read objMethod, so this lookup by extension Guid and method
                ' name must set it.
                objResult = ModuleMethodEngine.GetInstance.GetMethod(ProviderExtensionRef.ExtensionGuid, _
                                                                       objProviderMethod.Name, objMethod)

                If objResult.Status = ResponseStatus.Success Then

                  ' Only the friendly name of the stored method is refreshed here. Its read-only
                  ' flag is not passed on this path, unlike the create path.
                  objMethod.SetFriendlyName(objProviderMethod.GetFriendlyName(False))

                  objResult = objMethod.Save

                  If objResult.Status = ResponseStatus.Success Then

                    ' A fresh collection is made for each method, so stored parameters from the
                    ' previous method cannot match by name.
                    objMethodParameters = New ProviderMethodParameterCollection
                    objResult = ProviderMethodParameterEngine.GetParameters(objMethod.MethodId, objMethodParameters)

                    If objResult.Status = ResponseStatus.Success Then

                      For Each objProviderMethodParameter In objProviderMethod.Parameters

                        ' Parameters are matched by Name. A match has every descriptive field
                        ' overwritten from the incoming parameter and is saved, while no match
                        ' creates a new row. Stored parameters with no incoming counterpart are
                        ' left as they are.
                        If objMethodParameters.Find(objProviderMethodParameter.Name, objMethodParameter) Then
                          objMethodParameter.SetFriendlyName( _
                                                objProviderMethodParameter.GetFriendlyName(False))
                          objMethodParameter.SetReferenceGuid( _
                                                objProviderMethodParameter.ReferenceGuid)
                          objMethodParameter.SetType( _
                                                objProviderMethodParameter.Type)
                          objMethodParameter.SetRegularExpression( _
                                                objProviderMethodParameter.RegularExpression)
                          objMethodParameter.SetMinimumValue( _
                                                objProviderMethodParameter.MinimumValue)
                          objMethodParameter.SetMaximumValue( _
                                                objProviderMethodParameter.MaximumValue)
                          objMethodParameter.SetDefaultValue( _
                                                objProviderMethodParameter.DefaultValue)
                          objMethodParameter.SetPossibleValues( _
                                                objProviderMethodParameter.PossibleValues)
                          objMethodParameter.SetIsRequired( _
                                                objProviderMethodParameter.IsRequired)
                          objMethodParameter.SetEnabledTags( _
                                                objProviderMethodParameter.AllowTagText)
                          objMethodParameter.SetPermittedTags( _
                                                objProviderMethodParameter.PermittedTags)
                          ' Save's result is checked below, together with the create path's
                          ' result, so a failure on either path stops the update.
                          objResult = objMethodParameter.Save

                        Else

                          objResult = ProviderMethodParameterEngine.Create( _
                                             objMethod.MethodId, _
                                             objProviderMethodParameter.Name, _
                                             objProviderMethodParameter.GetFriendlyName(False), _
                                             objProviderMethodParameter.Type, _
                                             objProviderMethodParameter.ReferenceGuid, _
                                             objProviderMethodParameter.RegularExpression, _
                                             objProviderMethodParameter.MinimumValue, _
                                             objProviderMethodParameter.MaximumValue, _
                                             objProviderMethodParameter.DefaultValue, _
                                             objProviderMethodParameter.PossibleValues, _
                                             objProviderMethodParameter.IsRequired, _
                                             objProviderMethodParameter.AllowTagText, _
                                             objProviderMethodParameter.PermittedTags, _
                                             objMethodParameter)

                        End If

                        If objResult.Status = ResponseStatus.Failure Then

                          ''' =================================================================
                          ''' If there is a failure for any method parameter we get a failure
                          ''' =================================================================
                          blnSuccess = False
                          GoTo CleanUp

                        End If

                      Next

                    Else

                      ' Loading the stored parameters failed, and that load result is reported as
                      ' the failure child.
                      blnSuccess = False
                      GoTo CleanUp

                    End If

                  Else

                    ' Saving the refreshed friendly name failed, and its result is reported.
                    blnSuccess = False
                    GoTo CleanUp

                  End If

                Else

                  ' The stored method could not be fetched, and the lookup result is reported.
                  blnSuccess = False
                  GoTo CleanUp

                End If

              Else

                blnSuccess = False
                GoTo CleanUp

              End If

            End If

          Else

            ' The service lookup failed for this method, and its result is reported as the failure
            ' child.
            blnSuccess = False
            GoTo CleanUp

          End If

        Next

' CleanUp sits inside the If, so each GoTo lands here after leaving both loops, and execution
' continues to the report below.
CleanUp:

      End If

      ' Success carries code 1 with ProviderExtensionSuccess. Failure carries code 1 with
      ' ProviderExtensionError and the last step's result attached as a child.
      If blnSuccess Then

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
          "UpdateProviderExtension", String.Format("Successfully updated " & _
          "the Provider Extension (Guid: {0}, Version {1}) from Server Id {2}.", _
          ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
          ProviderExtensionRef.Version, ServerRef.ServerId))

        objResponse.SetResponse(ResponseStatus.Success, 1, _
        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderExtensionSuccess")

      Else

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
          "UpdateProviderExtension", String.Format("Failed to update " & _
          "the Provider Extension (Guid: {0}, Version {1}) from Server Id {2}.", _
          ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
          ProviderExtensionRef.Version, ServerRef.ServerId))

        ''' =====================================================================
        ''' Set the XML error code child.
        ''' =====================================================================

        objResponse.SetResponse(ResponseStatus.Failure, 1, _
        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderExtensionError")
        ' objResult here is the failing step's own result, so the caller can see which call
        ' failed.
        objResponse.AppendChild(objResult)

      End If

    Catch ex As Exception

      ''' ==========================================================================================
      ''' Log and report the error.
      ''' ==========================================================================================

      SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
        "UpdateProviderExtension", String.Format("The exception " & _
        "{0} occurred while attempting to update a Provider Extension.", ex.ToString))

      ' An exception anywhere above, including inside the loops, turns the response into a Generic
      ' failure whose AdvancedErrors holds the stack trace, while the log gets the full exception
      ' text. No child result is attached on this path.
      objResponse.SetResponse( _
        ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
      objResponse.AdvancedErrors = String.Format("The following exception " & _
        "occurred while attempting to update a Provider Extension: {0}.", _
        ex.StackTrace)

    End Try

    Return objResponse

  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	Tasks the Broker to stream the Provider Extension interface files
  '''   from the approriate server to the machine 
  ''' </summary>
  ''' <param name="ProviderExtensionRef">The Provider Extension object instance.</param>
  ''' <param name="IsSynchronising">Flag to indicate if this method should be
  '''   executed from within the synchronisation engine.</param>
  ''' <returns>Instance of result object describing the result of the operation.</returns>
  ''' <remarks>
  '''   <list type="table">
  '''   <listheader><b>Broker Tasks Used</b></listheader>
  '''   <item>GetProviderExtensionFiles</item>
  '''   <item>DistributeFiles</item>
  '''   </list>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function DistributeProviderExtensionFiles(ByRef ProviderExtensionRef _
                          As ProviderExtension, ByVal IsSynchronising As Boolean) _
                          As Result

    ' One TaskCollection serves both Broker calls, so it is cleared after the first call.
    Dim objTasks As New TaskCollection
    Dim objResult As Result = Nothing
    Dim xmlDoc As XmlDocument = Nothing
    Dim contentNode As XmlNode = Nothing
    Dim objParameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing

    ''' =========================================================================
    ''' Log the fact that we are about to stream the interface files for the
    ''' Provider from the defined HostServer over to the machine that ran this 
    ''' method.
    ''' =========================================================================

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
     "DistributeProviderExtensionFiles", String.Format("Attempting to " & _
     "retrieve the Provider Extension interface files (Guid: {0}, Version {1}) " & _
     "from Server Id {2}.", ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
     ProviderExtensionRef.Version, _
     ProviderExtensionRef.ParentServer.ServerId))

    ' Works in two Broker round trips. GetProviderExtensionFiles on the extension's parent server
    ' returns an XML payload containing the interface archive, which is then sent as a
    ' DistributeFiles task to SystemSetting.ControlServer.
    Try

      ''' =======================================================================
      ''' Build a task collection to get the Provider Extension interface files
      ''' from the Broker.
      ''' =======================================================================

      objParameters = New SOLTAVIK.Base.ParameterPropertyCollection
      ' Adds ParameterProperty objects, unlike the name-value Add calls used by the fetch methods.
      objParameters.Add( _
        New SOLTAVIK.Base.ParameterProperty( _
        "ProviderExtensionGuid", _
        ProviderExtensionRef.ExtensionGuid.ToString.ToUpper))
      objParameters.Add( _
        New SOLTAVIK.Base.ParameterProperty( _
        "ProviderExtensionVersion", _
        ProviderExtensionRef.Version))
      objTasks.Add("GetProviderExtensionFiles", _
        ProviderExtensionRef.ParentServer, objParameters, IsSynchronising)

      ''' =======================================================================
      ''' Execute the task collection to retrieve provider extension interface 
      ''' files from the Broker.
      ''' =======================================================================

      objResult = CoreEngine.GetInstance.ExecuteBrokerTasks(objTasks)
      ' Clearing removes the first task, so the second ExecuteBrokerTasks runs only
      ' DistributeFiles. objParameters is replaced with a new collection below in any case.
      objTasks.Clear()
      objParameters.Clear()

      ' If the fetch does not succeed, its result is returned untouched and no distribution is
      ' attempted.
      If objResult.Status = ResponseStatus.Success Then

        ' A successful fetch with ErrorCode -2 takes the else branch, which logs that no interface
        ' files were present and turns the result into Success with code 7. Any other code goes on
        ' to distribution.
        If objResult.ErrorCode <> -2 Then

          ''' =========================================================================
          ''' Extract the XML document from the result object.
          ''' =========================================================================

          xmlDoc = Result.ConvertByteArrayToXml(objResult.GetBytes)

          ''' =========================================================================
          ''' Extract the Provider Extension interface files.
          ''' =========================================================================

          contentNode = xmlDoc.SelectSingleNode("interface_files")

          ''' =========================================================================
          ''' Build a task collection to distribute the Provider Extension interface 
          ''' files to the machine.
          ''' =========================================================================

          objParameters = New SOLTAVIK.Base.ParameterPropertyCollection
          ' The payload is read from the result's bytes rather than through GetXml. It must have
          ' an interface_files root with Guid and Version attributes and an archive child, or the
          ' catch reports a Generic failure. The Guid and Version sent onward come from this
          ' payload, not from ProviderExtensionRef.
          objParameters.Add( _
            New SOLTAVIK.Base.ParameterProperty( _
            "Guid", _
            contentNode.Attributes("Guid").Value))
          objParameters.Add( _
            New SOLTAVIK.Base.ParameterProperty( _
            "Version", _
            contentNode.Attributes("Version").Value))
          ' InterfaceType is fixed to ProviderExtensions for every call from this engine.
          objParameters.Add( _
            New SOLTAVIK.Base.ParameterProperty( _
            "InterfaceType", _
            "ProviderExtensions"))
          ' The archive's inner text is forwarded unchanged; nothing here decodes or inspects it.
          objParameters.Add( _
            New SOLTAVIK.Base.ParameterProperty( _
            "InterfaceArchive", _
            contentNode.SelectSingleNode("./archive").InnerText))
          ' Sent to the control server from SystemSetting, not to the extension's parent server
          ' that supplied the files.
          objTasks.Add("DistributeFiles", _
            SystemSetting.ControlServer, objParameters, IsSynchronising)

          ''' =========================================================================
          ''' Execute the task collection to distribute files to the Control Center 
          ''' Server.
          ''' =========================================================================

          objResult = CoreEngine.GetInstance.ExecuteBrokerTasks(objTasks)

          ' The distribution result becomes the return value whether it succeeded or failed, and
          ' both outcomes are only logged at debug level.
          If objResult.Status = ResponseStatus.Success Then

            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
              "DistributeProviderExtensionFiles", String.Format("The " & _
              "Broker has successfully distributed interface files for " & _
              "Provider Extension (Guid: {0}, Version: {1}).", _
              ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
              ProviderExtensionRef.Version))

          Else

            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
              "DistributeProviderExtensionFiles", String.Format("The " & _
              "Broker has failed to distribute interface files for " & _
              "Provider Extension (Guid: {0}, Version: {1}).", _
              ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
              ProviderExtensionRef.Version))

          End If

        Else

          SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
            "DistributeProviderExtensionFiles", String.Format("No interface " & _
            "files were present for the Provider Extension (Guid: {0}, " & _
            "Version: {1}) from Server Id: {2}.", _
            ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
            ProviderExtensionRef.Version, _
            ProviderExtensionRef.ParentServer.ServerId))
          ' Callers see Success with code 7 on this path, so only the code tells this case apart
          ' from a run that distributed files.
          objResult.SetResponse( _
           ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
           "Generic")

        End If

      End If

    Catch ex As Exception

      ''' =======================================================================
      ''' Log and report the error.
      ''' =======================================================================

      SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
        "DistributeProviderExtensionFiles", String.Format("The exception {0} " & _
        "occurred while attempting to distribute Provider Extension files.", _
        ex.Message))
      ' The failure is written onto objResult, the result of the most recent completed Broker
      ' call. AdvancedErrors receives the stack trace rather than the message.
      objResult.SetResponse( _
        ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
        "Generic")
      objResult.AdvancedErrors = String.Format("The following exception " & _
        "occurred while attempting to distribute Provider Extension files: " & _
        "{0}.", ex.StackTrace)

    End Try

    Return objResult

  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	Streams the Provider Extension interface files from the appropriate server
  '''   to the machine running the Broker.
  ''' </summary>
  ''' <param name="ProviderExtensionRef">The Provider Extension object instance.</param>
  ''' <param name="ForceRefresh">Flag to indicate if interface files should be 
  '''   re-streamed from the appropriate server Core Server.</param>
  ''' <returns>Instance of result object describing the result of the operation.</returns>
  ''' <remarks>
  '''   <list type="table">
  '''   <listheader><b>Broker Tasks Used</b></listheader>
  '''   <item>DistributeProviderExtensionFiles</item>
  '''   </list>
  '''   <newpara>
  '''   <list type="table">
  '''   <listheader><b>Remote Methods Used</b></listheader>
  '''   <item>DistributeProviderExtensionFiles</item>
  '''   </list>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function UpdateProviderExtensionInterface(ByRef ProviderExtensionRef _
                       As ProviderExtension, ByVal ForceRefresh As Boolean) As Result

    ' interfaceDir first holds the per-extension folder under the site's bin directory and is then
    ' reused as the loop variable for deletions.
    Dim interfaceDir As String
    Dim interfaceDirs As List(Of String)

    ''' =========================================================================
    ''' Log the fact that we are about to update the Provider Extension interface 
    ''' files location on the machine that ran this method.
    ''' =========================================================================

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
      "UpdateProviderExtensionInterface", String.Format("Attempting to " & _
      "update interface files for Provider Extension (Guid: {0}, " & _
      "Version: {1}) installed on Server Id {2}.", _
      ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
      ProviderExtensionRef.Version, _
      ProviderExtensionRef.ParentServer.ServerId))

    ' Skips streaming when ForceRefresh is False and the versioned location from
    ' GetProviderExtensionInterfaceLocation already exists. Otherwise it removes old version
    ' folders and returns the result of DistributeProviderExtensionFiles.
    Try

      ' If the location lookup failed it returns an empty path, which Directory.Exists reports as
      ' absent, so streaming goes ahead.
      If Not (ForceRefresh) AndAlso _
        Directory.Exists( _
        GetProviderExtensionInterfaceLocation(ProviderExtensionRef)) Then

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
          "UpdateProviderExtensionInterface", String.Format("The " & _
          "interface files for the Provider Extension {0} are up to " & _
          "date. No interface streaming is required.", _
          ProviderExtensionRef.ExtensionGuid.ToString()))
        Dim objUpToDateResult As New Result
        ' The up-to-date case returns Success with code 2 without contacting the Broker.
        objUpToDateResult.SetResponse( _
          ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
          "ProviderExtensionSuccess")
        Return objUpToDateResult

      Else

        ''' =========================================================================
        ''' Delete the interface files of previous versions before we start
        ''' interface streaming
        ''' =========================================================================
        Try
          ' The cleanup folder is SitePath\bin\{uppercase Guid}, which is a different tree from
          ' the SitePath\ProviderExtensions\{Guid}\{Version} location checked above. A failure
          ' reading SitePath or combining the path ends up in the inner catch.
          interfaceDir = IO.Path.Combine( _
              IO.Path.Combine(RegistryEditor.ReadEntry( _
              "SOFTWARE\FenreNex\Helm4\SystemSettings", _
              "SitePath"), _
              "bin"), ProviderExtensionRef.ExtensionGuid.ToString.ToUpper)

          If Directory.Exists(interfaceDir) Then

            interfaceDirs = New List(Of String)
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
           "UpdateProviderExtensionInterface", "Getting installed ProviderExtensions versions")

            ' Each subfolder whose name differs from the current version, compared
            ' case-insensitively, is queued for deletion. With subfolders 1.0 and 1.1 and version
            ' 1.1, only 1.0 goes. Files lying directly in the folder are not touched.
            For Each interfaceDir2 As String In Directory.GetDirectories(interfaceDir)

              If Not IO.Path.GetFileName(interfaceDir2).Equals(ProviderExtensionRef.Version.ToString, StringComparison.InvariantCultureIgnoreCase) Then
                'rather than deleting all the existing interface files we will delete only the previous 
                'versions.
                interfaceDirs.Add(interfaceDir2)

              End If

            Next


            ' Deletion runs only when at least one old version was found, which keeps the log free
            ' of an empty deletion pass.
            If interfaceDirs.Count <> 0 Then
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
             "UpdateProviderExtensionInterface", "Deleting redundant versions...")

              For Each interfaceDir In interfaceDirs
                ' Recursive delete. An exception here skips the remaining deletions and goes to
                ' the inner catch.
                Directory.Delete(interfaceDir, True)
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
        "UpdateProviderExtensionInterface", String.Format("Directory ""{0}"" deleted", interfaceDir))
              Next
            End If
          End If
        Catch ex As Exception

          ' Deletion errors are logged at debug level and swallowed, so the streaming below still
          ' runs.
          SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
          "UpdateProviderExtensionInterface", _
          String.Format("Check installed versions or delete directory error. Exception: {0}", ex))

        End Try
        ''' =========================================================================
        ''' Log the fact that we are about to stream new interface files into the
        ''' interface location on the machine that ran this method.
        ''' =========================================================================

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
          "UpdateProviderExtensionInterface", String.Format("The " & _
          "interface files for the Provider Extension {0} require synchronising.", _
          ProviderExtensionRef.ExtensionGuid.ToString()))
        ' IsSynchronising is always True for this call, whatever the caller's context.
        Return ProviderExtensionEngine.DistributeProviderExtensionFiles( _
                ProviderExtensionRef, True)

      End If

    Catch ex As Exception

      ''' =========================================================================
      ''' Log and report the error.
      ''' =========================================================================

      SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
        "UpdateProviderExtensionInterface", String.Format("The exception " & _
        "{0} occurred while attempting to update Provider Extension " & _
        "interface files.", ex.Message))
      ' Only exceptions from the up-to-date check, or any that DistributeProviderExtensionFiles
      ' lets escape, reach here, because deletion has its own catch.
      Dim objResult As New Result
      objResult.SetResponse( _
        ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
        "Generic")
      objResult.AdvancedErrors = String.Format("The following exception " & _
        "occurred while attempting to update Provider Extension interface " & _
        "files: {0}.", ex.StackTrace)
      Return objResult
    End Try

  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	Gets the Provider Extension interface location.
  ''' </summary>
  ''' <param name="ProviderExtensionRef">The Provider Extension to 
  '''   return the interface files location for.</param>
  ''' <returns>String containing the interface files location.</returns>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function GetProviderExtensionInterfaceLocation(ByRef _
     ProviderExtensionRef As ProviderExtension) As String

    ' Returns an empty string when anything in the Try throws, so callers can treat an empty
    ' result as no location.
    Dim strInterfaceLocation As New Text.StringBuilder

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
     "GetProviderExtensionInterfaceLocation", String.Format("Attempting to " & _
     "determine the interface location for the Provider Extension (Guid: {0}, " & _
     "Version: {1}).", ProviderExtensionRef.ExtensionGuid.ToString.ToUpper, _
     ProviderExtensionRef.Version))

    Try
      ' The path is built as SitePath, then \ProviderExtensions\, then the uppercase Guid, a
      ' backslash and the Version. A SitePath of C:\Site and version 1.2 give
      ' C:\Site\ProviderExtensions\{GUID}\1.2.
      strInterfaceLocation.Append(RegistryEditor.ReadEntry( _
                "SOFTWARE\FenreNex\Helm4" & _
                "\SystemSettings", "SitePath"))
      strInterfaceLocation.Append("\ProviderExtensions\")
      strInterfaceLocation.Append(ProviderExtensionRef.ExtensionGuid.ToString.ToUpper)
      strInterfaceLocation.Append("\")
      strInterfaceLocation.Append(ProviderExtensionRef.Version)

    Catch ex As Exception

      SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
       "GetProviderExtensionInterfaceLocation", String.Format("The exception " & _
       "{0} occurred while attempting to determine the Provider Extension " & _
       "interface location.", ex.Message))
      ' On an exception the partly built path is wiped, so callers get an empty string rather than
      ' a half-built path.
      strInterfaceLocation.Remove(0, strInterfaceLocation.Length)

    End Try

    Return strInterfaceLocation.ToString

  End Function

#End Region

End Class
