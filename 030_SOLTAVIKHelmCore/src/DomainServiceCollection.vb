Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' The services of a Domain as Domain Services, in the order of its online service services.
''' </summary>
Public NotInheritable Class DomainServiceCollection
    Inherits HelmObjectList(Of DomainService)

    Private Const CLASS_NAME As String = "DomainServiceCollection"

    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    Friend Sub New(ByVal OnlineServiceServices As OnlineServiceServiceList)
        Me.New()
        For Each m_service As OnlineServiceService In OnlineServiceServices
            If TypeOf m_service Is DomainService Then
                Add(DirectCast(m_service, DomainService))
            Else
                Add(New DomainService(m_service))
            End If
        Next
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As DomainService
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' The first service whose provider is ProviderGuid. DomainServiceRef is left as passed in
    ''' when none matches.
    ''' </summary>
    Public Overloads Function Contains(ByVal ProviderGuid As Guid, ByRef DomainServiceRef As DomainService) As Boolean
        For Each m_service As DomainService In Me
            If m_service.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                DomainServiceRef = m_service
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The services of one provider type (ProviderTypeEnum), e.g. the DNS services.
    ''' </summary>
    Public Function RetrieveType(ByVal ServiceType As Integer) As DomainServiceCollection
        Dim m_services As New DomainServiceCollection
        For Each m_service As DomainService In Me
            If m_service.Type.Code = ServiceType Then
                m_services.Add(m_service)
            End If
        Next
        Return m_services
    End Function

End Class
