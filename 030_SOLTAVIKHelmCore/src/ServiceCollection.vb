' A typed list of Service objects that fetches a missing service from the database when it is
' looked up by id and then keeps it. It also finds services by provider GUID, by GUID plus
' version, by id, and by friendly name ignoring case. The id lookups pass the id as text to the
' base list's string-keyed Contains. RetrieveType copies the members matching a type code into a
' new collection. IsIpRequired combines one flag across all members.
Imports SOLTAVIK.Base

Public NotInheritable Class ServiceCollection : Inherits HelmObjectList(Of Service)

#Region " Class Constants "

    Private Const ClassName As String = "ServiceCollection"

#End Region

#Region " Constructors "

    Public Sub New()

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Service
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    Public ReadOnly Property Entry(ByVal ServiceId As Integer) As Service
        Get
            Dim ServiceResponse As Response.Result = Nothing
            Dim Svc As Service = Nothing
            Try
                ' On a miss, GetService is asked for the service. The service is only cached when
                ' the status is Success and an object came back. If a failure still sets Svc, that
                ' object is returned without being added.
                If Not Contains(ServiceId, Svc) Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Service Id {0} is not in the collection. Attempting to retrieve the Service from the database.", ServiceId))
                    ' get the service from the database
                    ServiceResponse = ServiceEngine.GetService(ServiceId, False, Svc)
                    If ServiceResponse.Status = Response.ResponseStatus.Success AndAlso Not Svc Is Nothing Then
                        Add(Svc)
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are logged, not rethrown, so the caller only sees whatever Svc holds
                ' at that point, often Nothing.
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Service Id {1} from the collection.", ex.Message, ServiceId))
            End Try
            Return Svc
        End Get
    End Property

    Public ReadOnly Property IsIpRequired() As Boolean
        Get
            ' Starts as True, so an empty collection reports True. Any single member returning
            ' False makes the whole result False.
            Dim ReturnValue As Boolean = True
            For Each Serv As Service In Me
                If Not Serv.IsIpRequired Then
                    ReturnValue = False
                    Exit For
                End If
            Next
            Return ReturnValue
        End Get
    End Property

    Public Overloads Function Contains(ByVal ProviderGuid As Guid, ByRef ServiceRef As Service) As Boolean
        Dim Found As Boolean = False
        ' Cleared first so that a miss leaves the caller's variable as Nothing rather than a stale
        ' service.
        ServiceRef = Nothing
        For Each Svc As Service In Me
            If Svc.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                ServiceRef = Svc
                Found = True
                Exit For
            End If
        Next
        Return Found
    End Function

    Public Overloads Function Contains(ByVal ProviderGuid As Guid, ByVal Version As String) As Boolean
        Dim Found As Boolean = False
        For Each Svc As Service In Me
            ' Both the GUID and the version must match on the same member; no Service is returned.
            If Svc.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso Svc.Version = Version Then
                Found = True
                Exit For
            End If
        Next
        Return Found
    End Function

    Public Overloads Function Contains(ByVal ServiceId As Integer, ByRef ServiceRef As Service) As Boolean
        ' The id becomes its decimal text, so 42 is looked up as "42".
        Return MyBase.Contains(ServiceId.ToString, ServiceRef)
    End Function

    Public Overloads Function Contains(ByVal ServiceId As Integer) As Boolean
        Return MyBase.Contains(ServiceId.ToString)
    End Function

    Public Function RetrieveType(ByVal ServiceType As Integer) As ServiceCollection
        Dim Filter As New HelmCollectionFilter()
        Dim Collection As New ServiceCollection
        ' Matches members whose Type.Code equals the number's text, such as "3" for ServiceType 3.
        Filter.Criteria.Add(New HelmCollectionFilterCriteria("Type.Code", FilterOperators.EqualTo, ServiceType.ToString))
        Me.Filter(Filter, Collection)
        Return Collection
    End Function

    Public Function GetByName(ByVal FriendlyName As String) As Service
        Dim CurrentService As Service = Nothing
        For Each Svc As Service In Me
            ' Uses an invariant-culture, case-insensitive comparison and returns the first match,
            ' or Nothing if none match.
            If String.Compare(Svc.FriendlyName, FriendlyName, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                CurrentService = Svc
                Exit For
            End If
        Next
        Return CurrentService
    End Function

End Class
