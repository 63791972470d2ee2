Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' A collection of servers
''' </summary>
Public NotInheritable Class ServerCollection
    Inherits HelmObjectList(Of Server)

    Private Const ClassName As String = "ServerCollection"

#Region " Constructors "

    ''' <summary>
    ''' Class constructor
    ''' </summary>
    ''' <remarks>This method creates an empty collection of servers.</remarks>
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Retrieves a server by its position in the collection
    ''' </summary>
    ''' <param name="Index">The zero-based position of the Server</param>
    ''' <value>The Server at the given position</value>
    ''' <returns>The Server at the given position</returns>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Server
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Overloaded item for determining whether or not a specific value is contained in the collection
    ''' </summary>
    ''' <param name="ServerId">The integer value to test for existance in the collection</param>
    ''' <param name="ServerRef">A reference to the Server object, if found</param>
    ''' <returns>A value indicating whether or not the server was found</returns>
    Public Overloads Function Contains(ByVal ServerId As Integer, ByRef ServerRef As Server) As Boolean
        ' The base lookup is keyed by string, so the integer id is converted with ToString
        ' before searching.
        Return MyBase.Contains(ServerId.ToString, ServerRef)
    End Function

    ''' <summary>
    ''' Retrieves a given server by unique Id
    ''' </summary>
    ''' <param name="ServerId">The Id of the Server to retrieve</param>
    ''' <value>The Server to retrieve</value>
    ''' <returns>The Server requested</returns>
    ''' <remarks>If the server was not already in the collection, this method will attempt to retrieve
    ''' the Server from the database (if found) and automatically add it to the collection.</remarks>
    Public ReadOnly Property Entry(ByVal ServerId As Integer) As Server
        Get
            Dim Result As Result
            Dim ServerLocal As Server

            ServerLocal = Nothing
            Result = Nothing
            Try

                'If the Server is not already in the collection
                '...attempt to retrieve it from the database (if it is there)
                '...and add it to the collection if successful
                If Not Contains(ServerId, ServerLocal) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Server Id {0} is not in the collection. Attempting to retrieve the Server from the database.", ServerId))
                    ' GetServer fills ServerLocal by reference, and the returned status
                    ' reports whether the load succeeded.
                    Result = ServerEngine.GetServer(ServerId, ServerLocal)
                    ' A server is added only when both the status is Success and an object
                    ' came back.
                    If Result.Status = ResponseStatus.Success AndAlso ServerLocal IsNot Nothing Then

                        'The Server was found
                        Me.Add(ServerLocal)

                    End If
                End If

            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Server Id {1} from the collection.", Ex.Message, ServerId))
            End Try

            ' Exceptions are logged and not rethrown, so callers must check for Nothing rather
            ' than catch errors.
            Return ServerLocal
        End Get
    End Property

    ''' <summary>
    ''' Finds a server by IP address in the server collection
    ''' </summary>
    ''' <param name="IpAddress">The IP address to search for</param>
    ''' <param name="AlternativeIpAddress">The alternative IP address to search for</param>
    ''' <returns>The server with the given IP address, or nothing if not found</returns>
    ''' <remarks>Note that this will only find servers in the existing collection,
    ''' not necessarily every server in the database as a whole.</remarks>
    Friend Function Find(ByVal IpAddress As String, ByVal AlternativeIpAddress As String) As Server
        Dim Filter As New HelmCollectionFilter
        ' Matches go into a fresh collection, and its count decides whether the alternative
        ' address is tried.
        Dim ServerIpCollection As New ServerCollection
        Dim Server As Server = Nothing

        ' The match is exact on CommunicationIp and covers only servers already loaded in this
        ' collection, never the database.
        Filter.Criteria.Add(New HelmCollectionFilterCriteria("CommunicationIp", FilterOperators.EqualTo, IpAddress))
        'First find by Ip
        Me.Filter(Filter, ServerIpCollection)

        ' When several servers share the address, only the first match from the filter is
        ' returned.
        If ServerIpCollection.Count = 0 Then

            'If that didn't work, try the other one
            If Not AlternativeIpAddress = String.Empty Then
                ' The alternative address is passed with an empty alternative of its own, so
                ' this recursion goes at most one level deep. With no alternative given,
                ' Nothing is returned.
                Server = Find(AlternativeIpAddress, String.Empty)
            End If
        Else

            'You've found the server
            Server = ServerIpCollection.Item(0)
        End If

        Return Server
    End Function

#End Region

End Class
