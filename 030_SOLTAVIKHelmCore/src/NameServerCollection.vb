' Holds NameServer objects keyed by name and service id and acts as a read-through cache over the
' database. Entry checks the collection through Contains first. On a miss it asks the
' NameServerEngine singleton to load the row and adds any object it gets back, so later lookups
' for the same pair stay in memory. GetDefaults copies the members whose IsDefault is true into a
' separate, new collection by way of the base class filter.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base
Imports SOLTAVIK.Language

Public NotInheritable Class NameServerCollection
    Inherits HelmObjectList(Of NameServer)

    '*************************************************************************
    '*	Class Scope Variables
    '*************************************************************************
    Const ClassName As String = "NameServerCollection"

    '*************************************************************************
    '*	Constructors/Finalizers
    '*************************************************************************
    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
    '*************************************************************************
    '*  Instance Methods (Public Methods Only)
    '*************************************************************************
    Public Overloads Function Contains(ByVal Name As String, ByVal ServiceId As Integer, ByRef NameServerRef As NameServer) As Boolean
        ' The base lookup takes one composite string, built as the name, a pipe and the service
        ' id, so Name "alpha" with ServiceId 12 is looked up as "alpha|12". On a hit the base call
        ' fills NameServerRef.
        Return MyBase.Contains(String.Concat(Name, "|", ServiceId), NameServerRef)
    End Function

    ''' <summary>
    ''' Returns a new collection and leaves this one unchanged; if no member matches, the result is
    ''' simply empty.
    ''' </summary>
    Friend Function GetDefaults() As NameServerCollection

        Dim Filter As HelmCollectionFilter = New HelmCollectionFilter()
        Dim Defaults As New NameServerCollection
        ' The criterion compares IsDefault with the text "True" (Boolean.TrueString), which
        ' selects only the default name servers.
        Filter.Criteria.Add(New HelmCollectionFilterCriteria("IsDefault", FilterOperators.EqualTo, Boolean.TrueString))
        ' Defaults is the target that the base Filter fills with the matching members.
        Me.Filter(Filter, Defaults)
        Return Defaults

    End Function

#Region "Collection Interface"
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As NameServer
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Read-through lookup: returns the cached member, or loads and caches it, or returns Nothing
    ''' when neither finds it.
    ''' </summary>
    Friend ReadOnly Property Entry(ByVal Name As String, ByVal ServiceId As Integer) As NameServer
        Get

            Dim NameServerRef As NameServer = Nothing
            Dim Response As Response.Result = Nothing

            Try

                If Contains(Name, ServiceId, NameServerRef) = False Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Name Server {0} for Service Id {1} is not in the collection. Attempting to retrieve the Name Server from the database.", Name, ServiceId))

                    ' GetNameServer assigns NameServerRef only when a row is read, so a successful
                    ' call that finds no row still leaves it Nothing.
                    Response = NameServerEngine.GetInstance.GetNameServer(Name, ServiceId, NameServerRef)

                    ' Both checks are needed, because status 0 can come back with no row found,
                    ' and Add must not receive Nothing.
                    If Response.Status = 0 AndAlso Not NameServerRef Is Nothing Then
                        Add(NameServerRef)
                    End If

                End If

            Catch ex As Exception

                ' Exceptions are logged and not rethrown. Because NameServerRef is assigned before
                ' Add, a failure inside Add still returns the loaded object, though it is left
                ' uncached.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Name Server from the collection.", ex.Message()))

            End Try

            Return NameServerRef

        End Get
    End Property

#End Region

End Class
