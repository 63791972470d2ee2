Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Language

Imports System.Globalization

''' <summary>
''' Represents a collection of Resources sealed to certain requirements
''' </summary>
''' <history>
''' 	10/02/2005	Created
''' </history>
Public NotInheritable Class ResourceCollection
    Inherits HelmObjectList(Of Resource)

#Region " Class Constants "

    ''' <summary>
    ''' Resources are matched by ResourceId, and their Key is that id as text.
    ''' </summary>
    Private Const ClassName As String = "ResourceCollection"

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Create a new instance of the object.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    '''   20/Jan/2006	Created
    ''' </history>
    Public Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#Region " Property Accessors "

    ''' <summary>
    ''' Retrieves an item from the collection based on the supplied index
    ''' </summary>
    ''' <param name="Index">The index of the entry</param>
    ''' <value></value>
    ''' <returns>A Resource object if found, otherwise returns a null/nothing reference</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	28/05/2005	Method updated to use more declarative OO approach
    ''' </history>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As Resource
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Retrieves an Resource object from the collection based on the Resource Id supplied
    ''' </summary>
    ''' <param name="ResourceId">The unique identifier for the Resource to be retrieved</param>
    ''' <value></value>
    ''' <returns>Returns a Resource object if found, otherwise returns Nothing/null</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	28/05/2005	Method updated to use more declarative OO approach
    '''                         	Added ResourceId property
    ''' </history>
    Public ReadOnly Property Entry(ByVal ResourceId As Integer) As Resource
        Get
            Dim obj As Resource = Nothing
            Dim res As SOLTAVIK.Helm.Response.Result = Nothing

            Try
                ' On a miss the resource is fetched from the database and added, so later
                ' lookups find it here. Nothing is returned when it is not found or when an
                ' exception occurs; the exception is logged and swallowed.
                If Not Me.Contains(ResourceId, obj) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ResourceCollection.ClassName, "Entry", _
                            String.Format("Resource Id {0} is not in the collection. Attempting to retrieve the Resource from the database.", ResourceId))

                    'Get the properties for the Resource
                    res = ResourceEngine.GetResource(ResourceId, obj)

                    'Check that the operation was successful
                    If res.Status = ResponseStatus.Success AndAlso obj IsNot Nothing Then
                        Me.Add(obj)
                    End If
                End If
            Catch Exp As System.Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ResourceCollection.ClassName, "Entry", _
                    String.Format("The exception {0} occurred while attempting to retrieve the Resource Id {1} from the collection.", Exp.Message, ResourceId))
            End Try

            'Return the Resource object if found otheriwse 
            'return nothing/null
            Return obj

        End Get
    End Property

#End Region

    ''' <summary>
    ''' Indicates whether the Resource is contained in this collection
    ''' </summary>
    ''' <param name="ResourceId">The unique identifier of the Resource being checked for</param>
    ''' <param name="ResourceRef">A reference parameter which can be used to obtain the Resource object when returns true. Returns nothing when false</param>
    ''' <returns>Returns True if the Resource is contained in this collection, False if it does not exist</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	28/05/2005	Method updated to use more declarative OO approach
    '''                             Changed the Id parameter to System.Int32 instead of System.String
    ''' </history>
    Public Overloads Function Contains(ByVal ResourceId As Integer, ByRef ResourceRef As Resource) As Boolean
        ' Linear scan. ResourceRef is assigned only on a match, otherwise it keeps the value
        ' the caller passed. Entry passes Nothing, so it gets Nothing on a miss.
        Dim blnFound As Boolean = False

        For Each obj As Resource In Me
            If obj.ResourceId = ResourceId Then
                ResourceRef = obj

                blnFound = True

                Exit For
            End If
        Next

        Return blnFound
    End Function

    ''' <summary>
    ''' Indicates whether the Resource is contained in this collection
    ''' </summary>
    ''' <param name="ResourceId">The unique identifier of the Resource being checked for</param>
    ''' <returns>Returns True if the Resource is contained in this collection, False if it does not exist</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	28/05/2005	Method updated to use more declarative OO approach
    '''                             Method overloaded to provide an alternative 'Contains' methods which returns a boolean value only
    '''                             Changed the Id parameter to System.Int32 instead of System.String
    ''' </history>
    Public Overloads Function Contains(ByVal ResourceId As Integer) As Boolean
        'Call the base class's contains method 
        Return MyBase.Contains(ResourceId.ToString)
    End Function

    ''' <summary>
    ''' Bulk checks if a collection of Resource's are in this collection
    ''' </summary>
    ''' <param name="ResourcesRef">A reference to the collection of Resource's to be checked for</param>
    ''' <returns>Returns True if ANY of the Resources are contained in this collection</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	02/02/2006	Created
    ''' </history>
    Public Overloads Function Contains(ByRef ResourcesRef As ResourceCollection) As Boolean
        ' True when at least one id appears in both collections. Returns False if either
        ' collection is empty. The cost is one comparison for each pair of entries.
        Dim blnFound As Boolean = False

        For Each objEntry As Resource In Me

            For Each objItem As Resource In ResourcesRef
                If objEntry.ResourceId = objItem.ResourceId Then blnFound = True : Exit For
            Next

            If blnFound Then Exit For
        Next

        Return blnFound
    End Function

    ''' <summary>
    ''' Matches by the ProviderGuid value passed as upper-cased text. The matches go into a new
    ''' collection.
    ''' </summary>
    Public Function GetByGuid(ByVal ProviderGuid As System.Guid) As ResourceCollection
        Dim Filter As New HelmCollectionFilter()
        Dim objResults As New ResourceCollection

        'Construct a filter object to weed out the others
        Filter.Criteria.Add(New HelmCollectionFilterCriteria("ProviderGuid", FilterOperators.EqualTo, ProviderGuid.ToString.ToUpper))

        'Filter the Resources collection
        Me.Filter(Filter, objResults)

        Return objResults
    End Function


    ''' <summary>
    ''' Returns a Resource based on the Resource Name supplied
    ''' </summary>
    ''' <param name="Name">The name of the Resource to be retrieved</param>
    ''' <returns>Returns Resource object matching the supplied criteria or nothing/null</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	22/01/2006	Created
    ''' </history>
    Public Function GetByName(ByVal Name As String) As Resource
        ' The comparison ignores case and uses the invariant culture, and only the first match
        ' is returned. Save relies on this for its duplicate-name rule. Nothing is returned
        ' when no name matches.
        Dim objResource As Resource = Nothing

        For Each obj As Resource In Me
            If String.Compare(obj.Name, Name, True, CultureInfo.InvariantCulture) = 0 Then
                objResource = obj
                Exit For
            End If
        Next

        Return objResource
    End Function

#End Region
End Class
