' Reads a TagText.xml file from the installation folder, whose path comes from a registry value,
' and turns it into tag descriptions. GetTags scans for the object element whose name attribute
' matches the requested type and builds one TagText per text child. GetEntities lists every object
' element's name with its translated friendly name. Each method opens its own read-only stream and
' returns an empty result when the file is absent. Parse errors are logged, and whatever was
' collected before the failure is still returned. TagText instances keep raw strings and translate
' the friendly name and description on every read.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports System.IO
Imports System.Xml
Imports System.Collections.Specialized
Imports System.Globalization
Imports SOLTAVIK.Registry

Public NotInheritable Class TagText

#Region " Constants "

    Private Const ClassName As String = "TagText"

#End Region

#Region " Variable Declarations "

    ''' <summary>
    ''' Parent receives the Target passed to GetTags; _objectName holds the text element's object
    ''' attribute and is Nothing or empty when the tag is plain text.
    ''' </summary>
    Private _parent As String
    Private _name As String
    Private _friendlyName As String
    Private _description As String
    Private _objectName As String

#End Region

#Region " Constructors "

    Public Sub New(ByVal Parent As String, ByVal Name As String, ByVal FriendlyName As String, _
                   ByVal Description As String, ByVal ObjectName As String)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _parent = Parent
        _name = Name
        _friendlyName = FriendlyName
        _description = Description
        _objectName = ObjectName
    End Sub

#End Region

#Region " Component Properties "

    Public ReadOnly Property Parent() As String
        Get
            Return _parent
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property FriendlyName() As String
        Get
            ' Translation runs on every access, so the result follows the translation engine's
            ' current state rather than its state at construction.
            Return TranslationEngine.GetInstance.Translation.Translate(_friendlyName)
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return TranslationEngine.GetInstance.Translation.Translate(_description)
        End Get
    End Property

    Public ReadOnly Property IsObject() As Boolean
        Get
            ' A missing attribute (Nothing) and an empty string both count as plain text.
            Return Not (_objectName Is Nothing OrElse _objectName.Length = 0)
        End Get
    End Property

    Public ReadOnly Property LinkedObject() As String
        Get
            Return _objectName
        End Get
    End Property

#End Region

#Region " Shared Methods "

    Public Shared Function GetTags(ByVal [Target] As String) As TagTextCollection
        ' Load Location of Tag Text File
        Dim _KeyName As String = "SOFTWARE\FenreNex\Helm4\SystemSettings"
        Dim _ValueName As String = "InstallationPath"

        ' The file path is the installation path value with "\TagText.xml" appended.
        Dim _file As New FileInfo(String.Concat(RegistryEditor.ReadEntry(_KeyName, _ValueName.TrimEnd(New Char() {"\"c})), "\", "TagText.xml"))
        Dim _stream As FileStream = Nothing
        Dim _reader As XmlReader = Nothing
        Dim _settings As XmlReaderSettings = Nothing
        ' Returned as is when the file is missing or no object matches, so callers get an empty
        ' collection rather than Nothing.
        Dim _tags As New TagTextCollection
        Dim _objectName As String = String.Empty

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTags", _
            String.Format("Attempting retrieve Tag Text for Type {0}.", Target))

        ' Verify the file exists.
        If _file.Exists Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTags", String.Format("Attempting open file {0}.", _file.FullName))

            ' Other readers may share the file while it is read. An open failure here is outside
            ' the Try, so it reaches the caller instead of being logged.
            _stream = _file.Open(FileMode.Open, FileAccess.Read, FileShare.Read)

            Try
                ' Create the Text Settings
                _settings = New XmlReaderSettings()
                _settings.IgnoreComments = True
                _settings.IgnoreWhitespace = True

                ' This will create an XmlReader Instance with the Settings Supplied.
                _reader = XmlReader.Create(_stream, _settings)

                While _reader.Read()
                    ' Element names are matched case-insensitively through ToLower, and the name
                    ' attribute is compared with Target ignoring case under the invariant culture;
                    ' an object without a name attribute never matches.
                    If _reader.NodeType = XmlNodeType.Element AndAlso _
                            _reader.Name.ToLower() = "object" AndAlso _
                                String.Compare(_reader.GetAttribute("name"), _
                                    Target, True, CultureInfo.InvariantCulture) = 0 Then

                        ' The attribute keeps the file's casing, so a Target of "domain" still
                        ' builds tags from the stored "Domain".
                        _objectName = _reader.GetAttribute("name")

                        ' Get Text Strings.
                        ' If the object has no text element, or the first one has no attributes,
                        ' nothing is added and the search moves on to later object elements.
                        If _reader.ReadToDescendant("text") AndAlso _reader.HasAttributes Then
                            Do
                                ' Each tag name takes the form "[$Object.tag]", so object "Domain"
                                ' with tag "Name" yields "[$Domain.Name]".
                                _tags.Add(New TagText( _
                                        Target, _
                                        String.Format("{0}{1}.{2}]", _
                                                    "[$", _objectName, _reader.GetAttribute("tag")), _
                                        _reader.GetAttribute("friendlyname"), _
                                        _reader.GetAttribute("description"), _
                                        _reader.GetAttribute("object") _
                                        ))
                            Loop While _reader.ReadToNextSibling("text")
                            ' Once siblings run out, ReadToNextSibling leaves the reader on the
                            ' object's end tag, which ReadEndElement consumes. Exit While then
                            ' stops at the first object that produced tags, so later objects with
                            ' the same name are ignored.
                            _reader.ReadEndElement()
                            Exit While
                        End If
                    End If
                End While
            Catch _ex As Exception
                ' Tags added before the exception remain in the collection and are still returned.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetTags", _
                    String.Format("The exception {0} occurred while attempting to retrieve Tag Text for the object {1}.", _ex.Message, Target))
            Finally
                _reader.Close()
                _stream.Close()
                _stream.Dispose()
            End Try
        End If

        Return _tags
    End Function

    ''' <summary>
    ''' Returns a list of entities from the Tag Text XML file.
    ''' </summary>
    Public Shared Function GetEntities() As NameValueCollection
        ' Load Location of Tag Text File
        Dim _KeyName As String = "SOFTWARE\FenreNex\Helm4\SystemSettings"
        Dim _ValueName As String = "InstallationPath"

        Dim _file As New FileInfo(String.Concat(RegistryEditor.ReadEntry(_KeyName, _ValueName.TrimEnd(New Char() {"\"c})), "\", "TagText.xml"))
        Dim _stream As FileStream = Nothing
        Dim _reader As XmlReader = Nothing
        Dim _settings As XmlReaderSettings = Nothing
        ' NameValueCollection keys compare without regard to case, and a repeated object name adds
        ' another value under the same key rather than a new entry.
        Dim _entities As New NameValueCollection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetEntities", "Attempting retrieve Tag Text Objects.")

        ' Verify the file exists.
        If _file.Exists Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetEntities", String.Format("Attempting open file {0}.", _file.FullName))

            _stream = _file.Open(FileMode.Open, FileAccess.Read, FileShare.Read)

            Try
                ' Create the Text Settings
                _settings = New XmlReaderSettings()
                _settings.IgnoreComments = True
                _settings.IgnoreWhitespace = True

                ' This will create an XmlReader Instance with the Settings Supplied.
                _reader = XmlReader.Create(_stream, _settings)

                ' Unlike GetTags, the scan runs to the end of the document, so every object
                ' element is listed.
                While _reader.Read()
                    If _reader.NodeType = XmlNodeType.Element AndAlso _
                            _reader.Name.ToLower() = "object" Then

                        _entities.Add(_reader.GetAttribute("name"), _
                            TranslationEngine.GetInstance.Translation.Translate(_reader.GetAttribute("friendlyname")))
                    End If
                End While
            Catch _ex As Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetEntities", _
                    String.Format("The exception {0} occurred while attempting to retrieve the Tag Text Objects.", _ex.Message))
            Finally
                _reader.Close()
                _stream.Close()
                _stream.Dispose()
            End Try
        End If

        Return _entities
    End Function

#End Region

End Class

''' <summary>
''' Plain list of TagText items in insertion order; Add accepts Nothing and duplicates without
''' checks.
''' </summary>
Public NotInheritable Class TagTextCollection
    Inherits CollectionBase

    Private Const ClassName As String = "TagTextCollection"

#Region " Constructors "

    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Add an object to the collection.
    ''' </summary>
    Public Sub Add(ByVal TagTextObj As TagText)
        InnerList.Add(TagTextObj)
    End Sub

#End Region

End Class
