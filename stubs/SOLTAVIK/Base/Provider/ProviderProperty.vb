' Stand-in for Helm's base assembly (SOLTAVIK.Base.Provider): the properties, public properties, limit
' values and data that providers and the core hand each other.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace SOLTAVIK.Base.Provider

    ''' <summary>A property a provider declares, with the rules its value must keep.</summary>
    Public Class ProviderProperty
        Inherits HelmObjectBase

        Private ReadOnly _name As String
        Private ReadOnly _friendlyName As String
        Private ReadOnly _type As String
        Private ReadOnly _isPublic As Boolean
        Private ReadOnly _regularExpression As Regex
        Private ReadOnly _minValue As Integer
        Private ReadOnly _maxValue As Integer
        Private ReadOnly _defaultValue As String
        Private ReadOnly _possibleValues As String
        Private ReadOnly _isRequired As Boolean
        Private ReadOnly _allowTagText As Boolean
        Private ReadOnly _permittedTags As String

        Public Sub New(ByVal Name As String, ByVal FriendlyName As String, ByVal Type As String, ByVal IsPublic As Boolean, ByVal RegularExpression As Regex, ByVal MinValue As Integer, ByVal MaxValue As Integer, ByVal DefaultValue As String, ByVal PossibleValues As String, ByVal IsRequired As Boolean, ByVal AllowTagText As Boolean, ByVal PermittedTags As String)
            _name = Name
            _friendlyName = FriendlyName
            _type = Type
            _isPublic = IsPublic
            _regularExpression = RegularExpression
            _minValue = MinValue
            _maxValue = MaxValue
            _defaultValue = DefaultValue
            _possibleValues = PossibleValues
            _isRequired = IsRequired
            _allowTagText = AllowTagText
            _permittedTags = PermittedTags
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property FriendlyName() As String
            Get
                Return _friendlyName
            End Get
        End Property

        Public ReadOnly Property Type() As String
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property IsPublic() As Boolean
            Get
                Return _isPublic
            End Get
        End Property

        Public ReadOnly Property RegularExpression() As Regex
            Get
                Return _regularExpression
            End Get
        End Property

        Public ReadOnly Property MinValue() As Integer
            Get
                Return _minValue
            End Get
        End Property

        Public ReadOnly Property MaxValue() As Integer
            Get
                Return _maxValue
            End Get
        End Property

        Public ReadOnly Property DefaultValue() As String
            Get
                Return _defaultValue
            End Get
        End Property

        Public ReadOnly Property PossibleValues() As String
            Get
                Return _possibleValues
            End Get
        End Property

        Public ReadOnly Property IsRequired() As Boolean
            Get
                Return _isRequired
            End Get
        End Property

        Public ReadOnly Property AllowTagText() As Boolean
            Get
                Return _allowTagText
            End Get
        End Property

        Public ReadOnly Property PermittedTags() As String
            Get
                Return _permittedTags
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                Return _name
            End Get
        End Property

    End Class

    ''' <summary>A provider's properties, found by name.</summary>
    Public Class ProviderPropertyCollection
        Inherits HelmObjectList(Of ProviderProperty)

        Public Overloads Sub Add(ByVal Name As String, ByVal FriendlyName As String, ByVal Type As String, ByVal IsPublic As Boolean, ByVal RegularExpression As Regex, ByVal MinValue As Integer, ByVal MaxValue As Integer, ByVal DefaultValue As String, ByVal PossibleValues As String, ByVal IsRequired As Boolean, ByVal AllowTagText As Boolean, ByVal PermittedTags As String)
            Add(New ProviderProperty(Name, FriendlyName, Type, IsPublic, RegularExpression, MinValue, MaxValue, DefaultValue, PossibleValues, IsRequired, AllowTagText, PermittedTags))
        End Sub

    End Class

    ''' <summary>A property of a service handed to a provider with a task: the provider type it belongs
    ''' to, its name and value, and whether it is local (as the caller marks it).</summary>
    Public Class PublicProperty
        Inherits HelmObjectBase

        Private ReadOnly _providerTypeCode As Integer
        Private ReadOnly _name As String
        Private ReadOnly _value As String
        Private ReadOnly _isLocal As Boolean

        Public Sub New(ByVal ProviderTypeCode As Integer, ByVal Name As String, ByVal Value As String, ByVal IsLocal As Boolean)
            _providerTypeCode = ProviderTypeCode
            _name = Name
            _value = Value
            _isLocal = IsLocal
        End Sub

        Public ReadOnly Property ProviderTypeCode() As Integer
            Get
                Return _providerTypeCode
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return _value
            End Get
        End Property

        Public ReadOnly Property IsLocal() As Boolean
            Get
                Return _isLocal
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                Return String.Concat(_providerTypeCode, "|", _name)
            End Get
        End Property

    End Class

    Public Class PublicPropertiesCollection
        Inherits HelmObjectList(Of PublicProperty)
    End Class

    ''' <summary>A limit's value as a provider reports it.</summary>
    Public Class ProviderLimitBase
        Inherits HelmObjectBase

        Private ReadOnly _name As String
        Private ReadOnly _value As Long

        Public Sub New(ByVal Name As String, ByVal Value As Long)
            _name = Name
            _value = Value
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Value() As Long
            Get
                Return _value
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                Return _name
            End Get
        End Property

    End Class

    Public Class ProviderLimitBaseCollection
        Inherits HelmObjectList(Of ProviderLimitBase)
    End Class

    ''' <summary>Named values handed to and read back from a provider.</summary>
    Public Class ProviderData

        Private ReadOnly _parameters As New ParameterPropertyCollection()

        ''' <summary>Sets the value of the parameter of that name, adding it where there is none.</summary>
        Public Sub SetParameter(ByVal Name As String, ByVal Value As String)
            Dim parameter As ParameterProperty = _parameters.Entry(Name)
            If parameter Is Nothing Then
                _parameters.Add(Name, Value)
            Else
                parameter.Value = Value
            End If
        End Sub

        ''' <summary>The parameter of that name, or Nothing.</summary>
        Public Function GetParameter(ByVal Name As String) As ParameterProperty
            Return _parameters.Entry(Name)
        End Function

    End Class

End Namespace
