Imports System.Xml
Imports System.IO
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry

Namespace DomainRegistration

    ''' <summary>
    ''' The Registrar templates in the order the folder lists them, found by registrar GUID.
    ''' </summary>
    Public Class RegistrarTemplateCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of RegistrarTemplate)

        ''' <summary>
        ''' This is the default property, so templates(i) returns a RegistrarTemplate by passing the
        ''' index to HelmObjectList.Item.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As RegistrarTemplate
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Reads the Registrar templates installed under InstallationPath\DomainRegistrars: one folder
    ''' per registrar, named by its GUID, holding the registrar's dll and its Config.xml. The file
    ''' names the registrar's class in /configuration/assembly (FullyQualifiedName, which is also the
    ''' dll's name, and Name), its settings in /configuration/settings/properties (one child per
    ''' property, with the attributes that DomainRegistrationTemplateEngine reads for extension
    ''' properties) and the extensions it registers in /configuration/settings/extensions.
    ''' </summary>
    Public Class RegistrarTemplateEngine

        ''' <summary>
        ''' Holds the single engine that GetInstance creates on first use and returns afterwards.
        ''' </summary>
        Private Shared _engine As RegistrarTemplateEngine
        Private Const CLASS_NAME As String = "RegistrarTemplateEngine"

        ''' <summary>
        ''' The constructor is private, so GetInstance is the only way to obtain an engine.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
        End Sub

        Public Shared Function GetInstance() As RegistrarTemplateEngine
            If _engine Is Nothing Then
                _engine = New RegistrarTemplateEngine
            End If
            Return _engine
        End Function

        Private Shared Function RegistrarsFolder() As String
            ' The path always ends in a backslash, and GetRegistrarTemplate relies on that when it
            ' appends the GUID directly. With an InstallationPath of C:\App the folder is
            ' C:\App\DomainRegistrars\.
            Return RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath") & "\DomainRegistrars\"
        End Function

        ''' <summary>
        ''' Adds the template of every registrar folder that holds a Config.xml.
        ''' </summary>
        Public Function GetRegistrarTemplates(ByRef RegistrarTemplatesRef As RegistrarTemplateCollection) As Result
            Dim result As New Result
            Dim template As RegistrarTemplate = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarTemplates", "Attempting to load the Registrar Templates.")
            Try
                ' A collection passed in is appended to, not cleared, so loading twice into the
                ' same collection adds every template twice.
                If RegistrarTemplatesRef Is Nothing Then RegistrarTemplatesRef = New RegistrarTemplateCollection
                Dim folder As String = RegistrarsFolder()
                ' A missing DomainRegistrars folder is not an error. The result is Success and
                ' nothing is added.
                If Directory.Exists(folder) Then
                    For Each registrarFolder As String In Directory.GetDirectories(folder)
                        ' Path.GetFileName on a directory path gives its last segment, so the
                        ' folder's own name becomes the registrar GUID. Templates are added in the
                        ' order Directory.GetDirectories returns.
                        template = LoadTemplate(Path.GetFileName(registrarFolder), Path.Combine(registrarFolder, "Config.xml"))
                        ' A folder is skipped without any message when it has no Config.xml or its
                        ' file lacks /configuration/assembly.
                        If template IsNot Nothing Then
                            RegistrarTemplatesRef.Add(template)
                        End If
                    Next
                End If
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarTemplates", String.Format("The exception {0} occurred while attempting to load the Registrar Templates.", ex.Message))
                result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to load the Registrar Templates: {0}.", ex.StackTrace)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' The template of one registrar; RegistrarTemplateRef stays Nothing, with a Failure, when
        ''' its folder holds no Config.xml.
        ''' </summary>
        Public Function GetRegistrarTemplate(ByVal RegistrarGuid As String, ByRef RegistrarTemplateRef As RegistrarTemplate) As Result
            Dim result As New Result
            Try
                ' The GUID is appended to the folder path as the caller gave it. Only the
                ' template's own RegistrarGuid is uppercased, inside LoadTemplate.
                RegistrarTemplateRef = LoadTemplate(RegistrarGuid, RegistrarsFolder() & RegistrarGuid & "\Config.xml")
                ' Nothing here means either that the Config.xml is missing or that it has no
                ' /configuration/assembly element. Both cases give the same Failure with code 2.
                If RegistrarTemplateRef Is Nothing Then
                    result.SetResponse(ResponseStatus.Failure, 2, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic", RegistrarGuid)
                Else
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", RegistrarGuid)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarTemplate", String.Format("The exception {0} occurred while attempting to load the Registrar Template {1}.", ex.Message, RegistrarGuid))
                result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to load the Registrar Template: {0}.", ex.StackTrace)
            End Try
            Return result
        End Function

        Private Function LoadTemplate(ByVal RegistrarGuid As String, ByVal ConfigFile As String) As RegistrarTemplate
            ' A missing file returns Nothing rather than throwing, which lets the folder loop skip
            ' the folder.
            If Not File.Exists(ConfigFile) Then
                Return Nothing
            End If
            Dim doc As New XmlDocument
            ' With no resolver, the document does not fetch any external DTD or entity that the
            ' file references.
            doc.XmlResolver = Nothing
            ' Malformed XML throws here, and the error goes on to the caller's Catch.
            doc.Load(ConfigFile)
            Dim assemblyNode As XmlElement = TryCast(doc.SelectSingleNode("/configuration/assembly"), XmlElement)
            If assemblyNode Is Nothing Then
                Return Nothing
            End If
            Dim fullName As String = assemblyNode.GetAttribute("FullyQualifiedName")
            Dim name As String = assemblyNode.GetAttribute("Name")
            ' GetAttribute returns an empty string for a missing attribute. A FullyQualifiedName
            ' of A.B with no Name attribute therefore gives A.B as the name. When both attributes
            ' are missing, the template is still created with empty names.
            If name.Length = 0 Then name = fullName
            ' The GUID is uppercased, so a folder named abc gives the registrar GUID ABC.
            Dim template As New RegistrarTemplate(RegistrarGuid.ToUpper(), name, fullName)

            Dim propertiesNode As XmlNode = doc.SelectSingleNode("/configuration/settings/properties")
            If propertiesNode IsNot Nothing Then
                For Each propertyNode As XmlNode In propertiesNode.ChildNodes
                    ' Only element children count, so comments and whitespace nodes between
                    ' properties are skipped.
                    If TypeOf propertyNode Is XmlElement Then
                        template.TemplateProperties.Add(ReadProperty(template.RegistrarGuid, DirectCast(propertyNode, XmlElement)))
                    End If
                Next
            End If

            Dim extensionsNode As XmlNode = doc.SelectSingleNode("/configuration/settings/extensions")
            If extensionsNode IsNot Nothing Then
                For Each extensionNode As XmlNode In extensionsNode.ChildNodes
                    If TypeOf extensionNode Is XmlElement Then
                        ' An extension takes only its Name attribute. An element without one gives
                        ' an extension with an empty name.
                        template.TemplateExtensions.Add(New RegistrarExtension(DirectCast(extensionNode, XmlElement).GetAttribute("Name")))
                    End If
                Next
            End If
            Return template
        End Function

        Private Function ReadProperty(ByVal RegistrarGuid As String, ByVal PropertyNode As XmlElement) As RegistrarTemplateProperty
            ' These are the values used when a property element lacks the matching attribute.
            Dim propertyName As String = "", friendlyName As String = "", propertyType As String = "", dataType As String = ""
            Dim regularExpression As String = "", defaultValue As String = ""
            Dim minimumValue As Integer = 0, maximumValue As Integer = 0
            Dim required As Boolean = False
            For Each attribute As XmlAttribute In PropertyNode.Attributes
                ' Attribute names match in any case, so friendlyname and FriendlyName are read
                ' alike. Attributes with other names are ignored.
                Select Case attribute.Name.ToUpperInvariant()
                    Case "NAME" : propertyName = attribute.InnerText
                    Case "FRIENDLYNAME" : friendlyName = attribute.InnerText
                    ' The type is uppercased, so list and List both become LIST.
                    Case "TYPE" : propertyType = attribute.InnerText.ToUpperInvariant()
                    Case "DATATYPE" : dataType = attribute.InnerText
                    Case "REGULAREXPRESSION" : regularExpression = attribute.InnerText
                    ' A value that is not an integer leaves 0, because TryParse writes 0 on
                    ' failure. For example, MinimumValue="ten" gives 0.
                    Case "MINIMUMVALUE" : Integer.TryParse(attribute.InnerText, minimumValue)
                    Case "MAXIMUMVALUE" : Integer.TryParse(attribute.InnerText, maximumValue)
                    Case "DEFAULT" : defaultValue = attribute.InnerText
                    ' Boolean.Parse accepts only true or false in any case. A value such as 1
                    ' throws, which ends LoadTemplate and so fails the caller.
                    Case "REQUIRED" : required = Boolean.Parse(attribute.InnerText)
                End Select
            Next
            Dim templateProperty As New RegistrarTemplateProperty(RegistrarGuid, propertyName, friendlyName, propertyType, dataType, regularExpression, minimumValue, maximumValue, defaultValue, required)
            ' The child element must be named propertyvalues, lowercase, because XPath names are
            ' case-sensitive.
            Dim valuesNode As XmlNode = PropertyNode.SelectSingleNode("propertyvalues")
            If valuesNode IsNot Nothing Then
                For Each valueNode As XmlNode In valuesNode.ChildNodes
                    If TypeOf valueNode Is XmlElement Then
                        ' Each element child needs both the description and the value attributes.
                        ' If either is missing, Attributes returns Nothing, reading Value throws,
                        ' and the whole template load fails.
                        templateProperty.PropertyValues.Values.Add(New EnumeratorValue(valueNode.Attributes("description").Value, valueNode.Attributes("value").Value))
                    End If
                Next
            End If
            Return templateProperty
        End Function

    End Class

End Namespace
