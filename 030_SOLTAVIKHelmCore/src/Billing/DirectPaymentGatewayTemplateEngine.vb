Imports System.IO
Imports System.Xml
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

    ''' <summary>
    ''' Reads the direct payment gateway templates installed in a folder (InstallationPath
    ''' \PaymentGateways): one subfolder per gateway, named by its GUID, holding the gateway's dll
    ''' and its config.xml. The file names the gateway's class in /configuration/assembly
    ''' (FullyQualifiedName, which is also the dll's name; Name; SupportsPreAuth and
    ''' SupportsCancelPreAuth, True or False), the settings it asks of the user in
    ''' /configuration/userproperties (one child per property, its name in the name attribute) and
    ''' the card types it accepts in /configuration/cardtypes (name, startdaterequired,
    ''' enddaterequired, issuenumberrequired).
    ''' </summary>
    Public Class DirectPaymentGatewayTemplateEngine

        Private Const CLASS_NAME As String = "DirectPaymentGatewayTemplateEngine"
        Private Shared _engine As DirectPaymentGatewayTemplateEngine

        Private Sub New()
            Log.Debug(LOG_HEADER_NAME, CLASS_NAME, "New", "Creating a new object instance.")
        End Sub

        Public Shared Function GetInstance() As DirectPaymentGatewayTemplateEngine
            If _engine Is Nothing Then
                _engine = New DirectPaymentGatewayTemplateEngine
            End If
            Return _engine
        End Function

        ''' <summary>
        ''' Adds the template of every gateway folder under GatewaysFolder that holds a config.xml.
        ''' </summary>
        Public Function GetDirectPaymentGatewayTemplates(ByVal GatewaysFolder As String, ByRef TemplatesRef As DirectPaymentGatewayTemplateCollection) As Result
            Dim result As New Result
            Log.Debug(LOG_HEADER_NAME, CLASS_NAME, "GetDirectPaymentGatewayTemplates", String.Format("Attempting to load the Direct Payment Gateway Templates from {0}.", GatewaysFolder))
            Try
                If TemplatesRef Is Nothing Then TemplatesRef = New DirectPaymentGatewayTemplateCollection
                If Directory.Exists(GatewaysFolder) Then
                    For Each gatewayFolder As String In Directory.GetDirectories(GatewaysFolder)
                        Dim template As DirectPaymentGatewayTemplate = LoadTemplate(Path.GetFileName(gatewayFolder), Path.Combine(gatewayFolder, "config.xml"))
                        If template IsNot Nothing Then
                            TemplatesRef.Add(template)
                        End If
                    Next
                End If
                result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            Catch ex As Exception
                Log.Error(LOG_HEADER_NAME, CLASS_NAME, "GetDirectPaymentGatewayTemplates", String.Format("The exception {0} occurred while attempting to load the Direct Payment Gateway Templates.", ex.Message))
                result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to load the Direct Payment Gateway Templates: {0}.", ex.StackTrace)
            End Try
            Return result
        End Function

        Private Function LoadTemplate(ByVal GatewayGuid As String, ByVal ConfigFile As String) As DirectPaymentGatewayTemplate
            If Not File.Exists(ConfigFile) Then
                Return Nothing
            End If
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load(ConfigFile)
            Dim assemblyNode As XmlElement = TryCast(doc.SelectSingleNode("/configuration/assembly"), XmlElement)
            If assemblyNode Is Nothing Then
                Return Nothing
            End If
            Dim fullName As String = assemblyNode.GetAttribute("FullyQualifiedName")
            Dim name As String = assemblyNode.GetAttribute("Name")
            If name.Length = 0 Then name = fullName
            Dim template As New DirectPaymentGatewayTemplate(GatewayGuid, name, fullName, IsTrue(assemblyNode, "SupportsPreAuth"), IsTrue(assemblyNode, "SupportsCancelPreAuth"))

            For Each propertyNode As XmlNode In doc.SelectNodes("/configuration/userproperties/*")
                template.UserProperties.Add(New DirectPaymentGatewayTemplateProperty(DirectCast(propertyNode, XmlElement).GetAttribute("name"), False, False, False))
            Next
            For Each cardTypeNode As XmlNode In doc.SelectNodes("/configuration/cardtypes/*")
                Dim cardType As XmlElement = DirectCast(cardTypeNode, XmlElement)
                template.TemplateCardTypes.Add(New DirectPaymentGatewayTemplateProperty("CreditCardType" & cardType.GetAttribute("name"), _
                    IsTrue(cardType, "startdaterequired"), IsTrue(cardType, "enddaterequired"), IsTrue(cardType, "issuenumberrequired")))
            Next
            Return template
        End Function

        Private Shared Function IsTrue(ByVal Node As XmlElement, ByVal AttributeName As String) As Boolean
            Return String.Compare(Node.GetAttribute(AttributeName), Boolean.TrueString, True, Globalization.CultureInfo.InvariantCulture) = 0
        End Function

    End Class

End Namespace
