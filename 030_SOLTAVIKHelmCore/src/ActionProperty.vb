' Holds the definition of one configurable action property: its name, display name, data type,
' validation pattern, numeric bounds, default value and whether it is required. Creation and
' modification dates are passed to the HelmDataObject base, and PropertyName doubles as the Key.
' The Xml property turns these values into a single "object" element. On the way it translates a
' pipe-encoded friendly name, normalises boolean defaults and appends the values of a lazily
' created options enumerator.
Imports System.Xml
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Language

Public Class ActionProperty : Inherits HelmDataObject

#Region " Constants "

    Private Const CLASS_NAME As String = "ActionProperty"

#End Region

#Region " Private Fields "

    Private _propertyName As String
    Private _friendlyName As String
    Private _dataType As String
    Private _regularExpression As String
    Private _minimumValue As Integer
    Private _maximumValue As Integer
    Private _defaultValue As String
    Private _required As Boolean
    ''' <summary>
    ''' Not set by the constructor, so it stays Nothing until the TagTextName setter is called.
    ''' </summary>
    Private _tagTextName As String
    ''' <summary>
    ''' Created on the first read of AvailableOptions rather than in the constructor.
    ''' </summary>
    Private _availableOptions As Enumerator

#End Region

#Region " Constructors "

    Public Sub New(ByVal PropertyName As String, ByVal FriendlyName As String, _
                   ByVal DataType As String, ByVal RegularExpression As String, _
                   ByVal MinimumValue As Integer, ByVal MaximumValue As Integer, _
                   ByVal DefaultValue As String, ByVal Required As Boolean, _
                   ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        ' The base receives both dates unchanged; this class keeps no date fields of its own.
        MyBase.New(CreationDate, LastModifiedDate)

        'Log a debug method.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

        'Set the Action Property 
        Me._propertyName = PropertyName
        Me._friendlyName = FriendlyName
        Me._dataType = DataType
        Me._regularExpression = RegularExpression
        Me._minimumValue = MinimumValue
        Me._maximumValue = MaximumValue
        Me._defaultValue = DefaultValue
        Me._required = Required
    End Sub

#End Region

#Region " Public Properties "

    Public Property PropertyName() As String
        Get
            Return Me._propertyName
        End Get
        Set(ByVal value As String)
            Me._propertyName = value
        End Set
    End Property

    Public Property FriendlyName() As String
        Get
            Return Me._friendlyName
        End Get
        Set(ByVal value As String)
            Me._friendlyName = value
        End Set
    End Property

    Public Property DataType() As String
        Get
            Return Me._dataType
        End Get
        Set(ByVal value As String)
            Me._dataType = value
        End Set
    End Property

    Public Property RegularExpression() As String
        Get
            Return Me._regularExpression
        End Get
        Set(ByVal value As String)
            Me._regularExpression = value
        End Set
    End Property

    Public Property MinimumValue() As Integer
        Get
            Return Me._minimumValue
        End Get
        Set(ByVal value As Integer)
            Me._minimumValue = value
        End Set
    End Property

    Public Property MaximumValue() As Integer
        Get
            Return Me._maximumValue
        End Get
        Set(ByVal value As Integer)
            Me._maximumValue = value
        End Set
    End Property

    Public Property DefaultValue() As String
        Get
            ' Applies only when DataType is "BOOLEAN" in any letter case and the stored default is
            ' non-empty. Only the first character decides the result: "Yes", "true" or "t" give
            ' "true", while "No", "0" or "x" give "false". An empty default skips the check and is
            ' returned as the empty string.
            If Me.DataType.ToUpperInvariant = "BOOLEAN" And Me._defaultValue.Length > 0 Then
                Select Case Me._defaultValue.Substring(0, 1).ToUpperInvariant
                    Case "Y", "T"
                        Return "true"
                    Case Else
                        Return "false"
                End Select
            Else
                Return Me._defaultValue
            End If
        End Get
        Set(ByVal value As String)
            Me._defaultValue = value
        End Set
    End Property

    Public Property Required() As Boolean
        Get
            Return Me._required
        End Get
        Set(ByVal value As Boolean)
            Me._required = value
        End Set
    End Property

    Public Property TagTextName() As String
        Get
            Return Me._tagTextName
        End Get
        Set(ByVal value As String)
            Me._tagTextName = value
        End Set
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' Key follows PropertyName, so setting PropertyName also changes Key.
            Return Me.PropertyName
        End Get
    End Property

    Public ReadOnly Property AvailableOptions() As Enumerator
        Get
            ' The enumerator is built once, using the PropertyName value at that moment, and then
            ' cached. Renaming the property later does not rebuild it.
            If Me._availableOptions Is Nothing Then Me._availableOptions = New Enumerator(Me.PropertyName)

            Return Me._availableOptions
        End Get
    End Property

    Public ReadOnly Property Xml() As XmlDocument
        Get
            'Create the XML document and root node and define needed variables.
            Dim xmlDoc As New XmlDocument
            Dim root As XmlNode = xmlDoc.CreateElement("object")
            ' Starts as the raw friendly name. It is replaced only by a successful translation
            ' below.
            Dim translatedName As String = Me.FriendlyName
            Dim translations As String()
            Dim categoryId As Integer
            Dim translator As New Translator

            'See if the friendly name field contains the delimiter.
            If Me.FriendlyName.Contains("|") Then
                'Get each component of the friendly name.
                translations = Me.FriendlyName.Split("|"c)

                'See if there are exactly three elements returned.
                If translations.Length = 3 Then
                    'See if the category id is valid.
                    If Integer.TryParse(translations(2), categoryId) Then
                        'Retrieve the translated string and save it as the friendly name.
                        translatedName = translator.Translate(translations(0), translations(1), categoryId)
                    End If
                End If
            End If

            'Build the root node.
            root.Attributes.Append(xmlDoc.CreateAttribute("Id")).InnerText = PropertyName
            ' The friendly name is translated only when it splits into exactly three parts on "|"
            ' and the third part parses as an integer. For example, "Label|Setup|12" becomes
            ' Translate("Label", "Setup", 12). Values such as "Label|Setup" or "Label|Setup|x" are
            ' written as-is, pipes included.
            root.Attributes.Append(xmlDoc.CreateAttribute("FriendlyName")).InnerText = translatedName
            ' Boolean.ToString writes "True" or "False".
            root.Attributes.Append(xmlDoc.CreateAttribute("IsRequired")).InnerText = Me.Required.ToString
            root.Attributes.Append(xmlDoc.CreateAttribute("DataType")).InnerText = Me.DataType
            ' The Regex attribute is added only when RegularExpression is not Nothing. An empty
            ' string still produces an empty attribute.
            If Not Me.RegularExpression Is Nothing Then root.Attributes.Append(xmlDoc.CreateAttribute("Regex")).InnerText = Me.RegularExpression.ToString
            root.Attributes.Append(xmlDoc.CreateAttribute("MinVal")).InnerText = Me.MinimumValue.ToString
            root.Attributes.Append(xmlDoc.CreateAttribute("MaxVal")).InnerText = Me.MaximumValue.ToString
            ' Reads through the DefaultValue getter, so boolean defaults appear here as "true" or
            ' "false" rather than as the stored text.
            root.Attributes.Append(xmlDoc.CreateAttribute("Value")).InnerText = Me.DefaultValue

            'Build the available options.
            Me.AvailableOptions.XmlValues(root)

            'Add the root node to the xml document and return it to the caller.
            xmlDoc.AppendChild(root)

            ' Each read builds a new document, so callers never share or mutate a cached copy.
            Return xmlDoc
        End Get
    End Property

#End Region

#Region " Public Enumerations "

    ''' <summary>
    ''' Byte-backed, with values 1 and 2. No member of this class reads it.
    ''' </summary>
    Public Enum enumActionPropertyType As Byte
        System = 1
        UserDefined = 2
    End Enum

#End Region
End Class
