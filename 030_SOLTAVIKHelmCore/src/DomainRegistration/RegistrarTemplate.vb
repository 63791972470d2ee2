' Holds a registrar template: its GUID, its short and fully qualified names, a collection of named
' template properties, and the list of domain extensions it offers. Each extension has its own
' list of registration periods in years. RegistrarTemplate exposes its values read-only and its
' collections as live objects that callers fill directly. RegistrarExtensions adds lookup of an
' extension by its text.
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration
    Public Class RegistrarTemplate
        Inherits HelmDataObject

#Region "Private Data"
        Private Const CLASS_NAME As String = "RegistrarTemplate"
        Private _registrarGuid As String
        Private _RegistrarName As String
        Private _RegistrarFullQualifiedName As String
        ''' <summary>
        ''' Both collections are created with the object and returned by reference from
        ''' TemplateProperties and TemplateExtensions, so callers add entries to these same
        ''' instances.
        ''' </summary>
        Private _RegistrarTemplateProperties As New RegistrarTemplatePropertyCollection
        Private _RegistrarExtensions As New RegistrarExtensions

#End Region

#Region "Constructor"

        Public Sub New(ByVal RegistrarGuid As String, ByVal RegistrarName As String, ByVal RegistrarFullQualifiedName As String)
            ' Both base dates use local DateTime.Now, not UTC. IsNew is set to False below, which
            ' marks a template as an existing object rather than one waiting to be inserted.
            MyBase.New(DateTime.Now, DateTime.Now)
            log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

            _registrarGuid = RegistrarGuid
            _RegistrarName = RegistrarName
            _RegistrarFullQualifiedName = RegistrarFullQualifiedName

            IsNew = False
        End Sub

#End Region

#Region "Public Properties"
        Public ReadOnly Property RegistrarGuid() As String
            Get
                Return _registrarGuid
            End Get
        End Property
        Public ReadOnly Property RegistrarName() As String
            Get
                Return _RegistrarName
            End Get
        End Property
        Public Overrides ReadOnly Property Key() As String
            Get
                Return _registrarGuid.ToString
            End Get
        End Property
        Public ReadOnly Property RegistrarFullQualifiedName() As String
            Get
                Return _RegistrarFullQualifiedName
            End Get
        End Property
#End Region

#Region "Public methods"

        Public Function TemplateProperties() As RegistrarTemplatePropertyCollection
            Return _RegistrarTemplateProperties
        End Function

        Public Function TemplateExtensions() As RegistrarExtensions
            Return _RegistrarExtensions
        End Function

        Public Function TemplateProperty(ByVal PropertyName As String) As RegistrarTemplateProperty
            Dim TempPropertyObj As RegistrarTemplateProperty = Nothing
            ' The Boolean returned by Contains is ignored. The lookup relies on Contains filling
            ' TempPropertyObj by reference, which starts as Nothing, so Nothing comes back unless
            ' Contains assigns a property.
            TemplateProperties.Contains(PropertyName, TempPropertyObj)
            Return TempPropertyObj
        End Function

#End Region

    End Class

#Region "Registrar Extensions"
    Public Class RegistrarExtension
        Private _Extension As String
        Private _PeriodsObj As New RegistrarExtensionPeriods

        Public Sub New(ByVal Extension As String)
            _Extension = Extension
        End Sub

        Public Property Extension() As String
            Get
                Return _Extension
            End Get
            Set(ByVal value As String)
                _Extension = value
            End Set
        End Property

        Public ReadOnly Property Periods() As RegistrarExtensionPeriods
            Get
                Return _PeriodsObj
            End Get
        End Property

    End Class

    Public Class RegistrarExtensions
        Inherits Generic.List(Of RegistrarExtension)
        Public Function ItemByKey(ByVal Key As String) As RegistrarExtension
            ' Linear scan that returns the first extension whose text equals Key, or Nothing when
            ' none matches; a duplicate after the first match is never returned.
            For Each RegistrarExtensionObj As RegistrarExtension In Me
                If RegistrarExtensionObj.Extension = Key Then Return RegistrarExtensionObj
            Next
            Return Nothing
        End Function
    End Class

    Public Class RegistrarExtensionPeriod
        Private _Years As Integer

        Public Sub New(ByVal Years As Integer)
            _Years = Years
        End Sub

        Public Property Years() As Integer
            Get
                Return _Years
            End Get
            Set(ByVal value As Integer)
                _Years = value
            End Set
        End Property

    End Class

	Public Class RegistrarExtensionPeriods
		Inherits Generic.List(Of RegistrarExtensionPeriod)

	End Class

#End Region

End Namespace
