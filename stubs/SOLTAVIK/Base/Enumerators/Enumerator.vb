' Stand-in for Helm's base assembly (SOLTAVIK.Base.Enumerators): named lists of possible values that the
' core offers for its enumerations and for the properties of providers.
Imports System.Xml

Namespace SOLTAVIK.Base.Enumerators

    ''' <summary>One possible value: a name, the key of its translated text and the value itself.</summary>
    Public Class EnumeratorValue
        Inherits HelmObjectBase

        Private ReadOnly _name As String
        Private ReadOnly _translationKey As String
        Private ReadOnly _value As String

        Public Sub New(ByVal Name As String, ByVal TranslationKey As String, ByVal Value As String)
            _name = Name
            _translationKey = TranslationKey
            _value = Value
        End Sub

        ''' <summary>A value whose name is its own text.</summary>
        Public Sub New(ByVal Name As String, ByVal Value As String)
            Me.New(Name, Name, Value)
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property TranslationKey() As String
            Get
                Return _translationKey
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return _value
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                Return _value
            End Get
        End Property

    End Class

    ''' <summary>A named list of possible values, found in an EnumeratorCollection by its name.</summary>
    Public Class Enumerator
        Inherits HelmObjectBase

        Private ReadOnly _name As String
        Private ReadOnly _values As New HelmObjectList(Of EnumeratorValue)

        Public Sub New(ByVal Name As String)
            _name = Name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Values() As HelmObjectList(Of EnumeratorValue)
            Get
                Return _values
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>Appends the values to the given node (the first one given) as
        ''' &lt;Values&gt;&lt;Value Name=".." Value=".."/&gt;...&lt;/Values&gt;.</summary>
        Public Sub XmlValues(Optional ByVal ParentElement As XmlNode = Nothing, Optional ByVal ParentNode As XmlNode = Nothing)
            Dim parent As XmlNode = If(ParentElement, ParentNode)
            Dim document As XmlDocument = If(TryCast(parent, XmlDocument), parent.OwnerDocument)
            Dim valuesElement As XmlElement = document.CreateElement("Values")
            For Each entry As EnumeratorValue In _values
                Dim valueElement As XmlElement = document.CreateElement("Value")
                valueElement.SetAttribute("Name", entry.Name)
                valueElement.SetAttribute("Value", entry.Value)
                valuesElement.AppendChild(valueElement)
            Next
            parent.AppendChild(valuesElement)
        End Sub

    End Class

    Public Class EnumeratorCollection
        Inherits HelmObjectList(Of Enumerator)
    End Class

End Namespace
