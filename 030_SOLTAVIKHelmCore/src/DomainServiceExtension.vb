' Represents a service extension attached to a domain service. The constructor passes every field
' unchanged to OnlineServiceServiceExtension, and Parent exposes the owner as a DomainService
' rather than the base type.
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

'*****************************************************************
Public NotInheritable Class DomainServiceExtension
    Inherits OnlineServiceServiceExtension

#Region " Private Members "
    Private Const ClassName As String = "DomainServiceExtension"
    ''' <summary>
    ''' Cache for the wrapped parent. It stays Nothing until Parent is first read.
    ''' </summary>
    Private _domainService As DomainService = Nothing
#End Region

#Region " Constructors "

    '************************************************************************
    Friend Sub New(ByVal OnlineServiceId As Integer, _
    ByVal ServiceId As Integer, _
    ByVal ParentServiceId As Integer, _
    ByVal ServerId As Integer, _
    ByVal Name As String, _
    ByVal FriendlyName As String, _
    ByVal ProviderGuid As Guid, _
    ByVal ProviderTypeCode As Integer, _
    ByVal OnlineServiceTypeCode As Integer, _
    ByVal ProviderVersion As String, _
    ByVal IsInstalled As Boolean, _
    ByVal ProviderFriendlyName As String, _
    ByVal IsIpRequired As Boolean, _
    ByVal CreationDate As DateTime, _
    ByVal LastModifiedDate As DateTime)
        MyBase.New(OnlineServiceId, ServiceId, ParentServiceId, ServerId, Name, FriendlyName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ProviderVersion, IsInstalled, ProviderFriendlyName, IsIpRequired, CreationDate, LastModifiedDate)

        ' Runs after the base constructor has finished, once per instance.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Friend Properties"

    Friend Overloads ReadOnly Property Parent() As DomainService
        Get
            ' The wrapper is built from MyBase.Parent on first access, and the same object is
            ' returned afterwards, so callers share its state and later changes to the base parent
            ' are not picked up.
            If _domainService Is Nothing Then
                _domainService = New DomainService(MyBase.Parent)
            End If
            Return _domainService
        End Get
    End Property

#End Region

End Class
'*****************************************************************
