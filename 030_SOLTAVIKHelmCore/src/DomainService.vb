Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators

''' <summary>
''' A service installed on a Domain: the online service service of a Domain-type online service,
''' seen with its Domain as Parent, its extensions as Domain Service Extensions, and whether it is
''' name-based or has an IP address of its own.
''' </summary>
Public Class DomainService
    Inherits OnlineServiceService

    Private Const CLASS_NAME As String = "DomainService"
    Private _domain As Domain = Nothing
    Private _extensions As DomainServiceExtensionCollection = Nothing

#Region " Constructors "

    Friend Sub New(ByVal OnlineServiceId As Integer, _
        ByVal ServiceId As Integer, _
        ByVal IpAddress As String, _
        ByVal ServerId As Integer, _
        ByVal Name As String, _
        ByVal FriendlyName As String, _
        ByVal ProviderGuid As System.Guid, _
        ByVal ProviderType As Integer, _
        ByVal ProviderVersion As String, _
        ByVal IsInstalled As Boolean, _
        ByVal ProviderFriendlyName As String, _
        ByVal IsIpRequired As Boolean, _
        ByVal CreationDate As Date, _
        ByVal LastModifiedDate As Date)
        MyBase.New(OnlineServiceId, ServiceId, IpAddress, ServerId, Name, FriendlyName, ProviderGuid, ProviderType, OnlineServiceType.Types.DOMAIN, ProviderVersion, IsInstalled, ProviderFriendlyName, IsIpRequired, CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' The Domain Service of an online service service read from the database.
    ''' </summary>
    Friend Sub New(ByVal OnlineServiceServiceRef As OnlineServiceService)
        Me.New(OnlineServiceServiceRef.OnlineServiceId, OnlineServiceServiceRef.ServiceId, OnlineServiceServiceRef.IpAddressValue, OnlineServiceServiceRef.ServerId, _
               OnlineServiceServiceRef.Name, OnlineServiceServiceRef.FriendlyName, OnlineServiceServiceRef.ProviderGuid, OnlineServiceServiceRef.ProviderTypeCode, _
               OnlineServiceServiceRef.Version, OnlineServiceServiceRef.IsInstalled, OnlineServiceServiceRef.ProviderFriendlyName, OnlineServiceServiceRef.IsIpRequired, _
               OnlineServiceServiceRef.CreationDateUTC, OnlineServiceServiceRef.LastModifiedDateUTC)
    End Sub

#End Region

#Region " Properties "

    Public Shadows ReadOnly Property Parent() As Domain
        Get
            If _domain Is Nothing AndAlso MyBase.Parent IsNot Nothing Then
                _domain = TryCast(MyBase.Parent, Domain)
                If _domain Is Nothing Then
                    _domain = New Domain(MyBase.Parent)
                End If
            End If
            Return _domain
        End Get
    End Property

    Public Shadows ReadOnly Property Extensions() As DomainServiceExtensionCollection
        Get
            If _extensions Is Nothing Then
                _extensions = New DomainServiceExtensionCollection
                DomainServiceExtensionEngine.GetExtensions(OnlineServiceId, ServiceId, _extensions)
            End If
            Return _extensions
        End Get
    End Property

    ''' <summary>
    ''' IPBased while the service holds an IP address of its own, NameBased otherwise.
    ''' </summary>
    Public ReadOnly Property Based() As DomainServiceTypeEnum
        Get
            If String.IsNullOrEmpty(IpAddressValue) OrElse String.Compare(IpAddressValue, "!$%NULL%$!") = 0 Then
                Return DomainServiceTypeEnum.NameBased
            End If
            Return DomainServiceTypeEnum.IPBased
        End Get
    End Property

#End Region

End Class
