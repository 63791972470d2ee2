' Holds the fixed description of one registered action, which is set once through the
' assembly-only constructor and read through properties. FriendlyName and Description pass their
' stored text through the shared TranslationEngine on every read. Target, Name and PermittedTags
' return their text unchanged. Tags and ActionProperties are created empty on first access.
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents a registered action.  This is used by the various system's engines to find out what the system (registration) actually supports from a code perspective.
''' </summary>
Public NotInheritable Class Action
    Private Const ClassName As String = "Action"
    Private _target As String
    Private _name As String
    Private _friendlyName As String
    Private _description As String
    Private _permittedTags As String
    ''' <summary>
    ''' Stored as given and exposed only inside the assembly through Propogation.
    ''' </summary>
    Private _propogation As Byte
    Private _tags As TagTextCollection = Nothing
    Private _actionProperties As ActionPropertyCollection = Nothing
    ''' <summary>
    ''' Friend, so only code in this assembly creates actions. The two collections are not set here
    ''' and start as Nothing.
    ''' </summary>
    Friend Sub New(ByVal Target As String, ByVal Name As String, ByVal FriendlyName As String, ByVal Description As String, ByVal PermittedTags As String, ByVal Propogation As Byte)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _target = Target
        _name = Name
        _friendlyName = FriendlyName
        _description = Description
        _permittedTags = PermittedTags
        _propogation = Propogation
    End Sub

    Public ReadOnly Property Target() As String
        Get
            Return _target
        End Get
    End Property


    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Translated on each read, so the result follows the translation state at call time rather
    ''' than at construction.
    ''' </summary>
    Public ReadOnly Property FriendlyName() As String
        Get
            Return SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(_friendlyName)
        End Get
    End Property


    Public ReadOnly Property Description() As String
        Get
            Return SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(_description)
        End Get
    End Property

    Friend ReadOnly Property Propogation() As Byte
        Get
            Return _propogation
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty collection on first access, so callers never get Nothing, and later reads
    ''' return that same instance.
    ''' </summary>
    Public ReadOnly Property Tags() As TagTextCollection
        Get
            If _tags Is Nothing Then
                _tags = New TagTextCollection
            End If
            Return _tags
        End Get
    End Property

    Public ReadOnly Property ActionProperties() As ActionPropertyCollection
        Get
            If _actionProperties Is Nothing Then
                _actionProperties = New ActionPropertyCollection
            End If
            Return _actionProperties
        End Get
    End Property
    Public ReadOnly Property PermittedTags() As String
        Get
            Return _permittedTags
        End Get
    End Property
End Class
