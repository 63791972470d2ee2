' Describes an extension registered on a server and lists such extensions. A ProviderExtension is
' built only inside the assembly from raw codes and ids. Its related objects (online service type,
' provider type, properties, limits, methods and parent server) are fetched from the matching
' engine on first read and cached in fields. The engine fills the field or collection passed to
' it. ProviderExtensionCollection holds these objects and exposes a read-only positional indexer.
Imports SOLTAVIK.Helm.Licensing
Public NotInheritable Class ProviderExtension
    Inherits SOLTAVIK.Base.HelmObjectBase

#Region "Fields"
    Private Const ClassName As String = ("ProviderExtension")
    Private _extensionGuid As Guid = Nothing
    ''' <summary>
    ''' Each integer code below is paired with a cached object field that stays Nothing until its
    ''' property first resolves it from the code.
    ''' </summary>
    Private _extensionTypeCode As Integer
    Private _extensionType As ProviderType = Nothing
    Private _onlineServiceTypeCode As Integer
    Private _onlineServiceType As OnlineServiceType
    Private _extensionName As String
    Private _extensionFriendlyName As String
    Private _extensionVersion As String
    Private _extensionCulture As String
    Private _extensionPublicKeyToken As String
    Private _extensionCreationDate As Date
    Private _extensionLastModifiedDate As Date
    Private _serverId As Integer
    Private _server As Server = Nothing

    Private _properties As SOLTAVIK.Base.Provider.ProviderPropertyCollection = Nothing
    Private _limits As ProviderLimitCollection = Nothing
    Private _methods As ProviderMethodCollection = Nothing

#End Region
#Region "Constructor"
    ''' <summary>
    ''' Only plain values are stored here, so building an instance triggers no engine lookups.
    ''' </summary>
    Friend Sub New(ByVal ExtensionGuid As Guid, ByVal ExtensionTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal ExtensionName As String, ByVal ExtensionFriendlyName As String, ByVal ExtensionVersion As String, ByVal ExtensionCulture As String, ByVal ExtensionPublicKeyToken As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date, ByVal ParentServerId As Integer)
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _extensionGuid = ExtensionGuid
        _extensionTypeCode = ExtensionTypeCode
        _onlineServiceTypeCode = OnlineServiceTypeCode
        _extensionName = ExtensionName
        _extensionFriendlyName = ExtensionFriendlyName
        _extensionVersion = ExtensionVersion
        _extensionCulture = ExtensionCulture
        _extensionPublicKeyToken = ExtensionPublicKeyToken
        _extensionCreationDate = CreationDate
        _extensionLastModifiedDate = LastModifiedDate
        _serverId = ParentServerId
    End Sub
#End Region
#Region "Public Properties"
    Public ReadOnly Property OnlineServiceType() As OnlineServiceType
        Get
            ' The engine call must assign the field passed last; if it leaves it Nothing, every
            ' later read repeats the lookup.
            If _onlineServiceType Is Nothing Then OnlineServiceTypeEngine.GetOnlineServiceType(_onlineServiceTypeCode, _onlineServiceType)
            Return _onlineServiceType
        End Get
    End Property
    Public ReadOnly Property ExtensionGuid() As Guid
        Get
            Return _extensionGuid
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return _extensionName
        End Get
    End Property
    Public ReadOnly Property FriendlyName() As String
        Get
            Return _extensionFriendlyName
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return _extensionVersion
        End Get
    End Property
    Public ReadOnly Property Type() As ProviderType
        Get
            ' Resolution needs both the online service type code and the extension type code, not
            ' the extension code alone.
            If _extensionType Is Nothing Then ProviderTypeEngine.GetProviderType(_onlineServiceTypeCode, _extensionTypeCode, _extensionType)
            Return _extensionType
        End Get
    End Property
    Public ReadOnly Property Properties() As SOLTAVIK.Base.Provider.ProviderPropertyCollection
        Get
            ' The empty collection is assigned before the engine fills it, so a failure during
            ' filling still leaves a cached, possibly partial collection that later reads will not
            ' reload.
            If _properties Is Nothing Then
                _properties = New SOLTAVIK.Base.Provider.ProviderPropertyCollection
                ProviderExtensionEngine.GetExtensionProperties(Me, _properties, True)
            End If
            Return _properties
        End Get
    End Property

    ''' <summary>
    ''' IsSynchronising only affects the first read that loads the collection; later reads return
    ''' the cached collection whatever flag is passed.
    ''' </summary>
    Friend ReadOnly Property Limits(ByVal IsSynchronising As Boolean) As ProviderLimitCollection
        Get
            If _limits Is Nothing Then
                _limits = New ProviderLimitCollection
                ProviderExtensionEngine.GetExtensionLimits(Me, _limits, IsSynchronising)
            End If
            Return _limits
        End Get
    End Property
    ''' <summary>
    ''' As with Limits, the flag passed on the first read decides how the cached methods were
    ''' loaded.
    ''' </summary>
    Friend ReadOnly Property Methods(ByVal IsSynchronising As Boolean) As ProviderMethodCollection
        Get
            If _methods Is Nothing Then
                _methods = New ProviderMethodCollection
                ProviderExtensionEngine.GetMethods(Me, _methods, IsSynchronising)
            End If
            Return _methods
        End Get
    End Property
    Public ReadOnly Property ParentServer() As Server
        Get
            If _server Is Nothing Then ServerEngine.GetServer(_serverId, _server)
            Return _server
        End Get
    End Property
    ''' <summary>
    ''' Two versions of the same extension get distinct keys, e.g. GUID
    ''' 1b4e28ba-2fa1-11d2-883f-0016d3cca427 with version "1.0" gives
    ''' "1B4E28BA-2FA1-11D2-883F-0016D3CCA427|1.0".
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _extensionGuid.ToString.ToUpper & "|" & _extensionVersion
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Replacing the cache here means a later Limits read returns this collection without calling
    ''' the engine.
    ''' </summary>
    Friend Sub SetLimits(ByRef ProviderExtensionLimitsRef As ProviderLimitCollection)
        _limits = ProviderExtensionLimitsRef
    End Sub
End Class

Public NotInheritable Class ProviderExtensionCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of ProviderExtension)

#Region "Fields"
    Private Const ClassName As String = ("ProviderExtensionCollection")

#End Region
#Region "Constructor"
    Friend Sub New()
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region
#Region "Public Properties"
    ''' <summary>
    ''' Shadows hides the base Item, and with no setter, callers cannot replace elements through
    ''' this indexer.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As ProviderExtension
        Get
            Return MyBase.Item(Index)
        End Get
    End Property
#End Region

End Class
