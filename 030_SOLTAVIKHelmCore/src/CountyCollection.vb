Imports SOLTAVIK.Helm.Response

Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Collection of County objects that loads missing entries from the database on lookup.
''' </summary>
Public NotInheritable Class CountyCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of County)

#Region "Declarations"

    Private Const ClassName As String = "CountyCollection"

#End Region

#Region "Constructors"

    Friend Sub New()
        'Write a debug line to indicate the class was instantiated successfully
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Properties (Public)"

    Public Overloads Default ReadOnly Property Item(ByVal Index As Integer) As County
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached County when present. Otherwise it loads the county through
    ''' CountyEngine.GetCounty and adds it only when the load succeeded and returned an object.
    ''' Returns Nothing when the county cannot be found or loaded; exceptions are logged and not
    ''' passed on.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal CountyCode As String, ByVal CountryCode As String) As County
        Get
            'Declare variable for County object
            Dim CountyRef As County = Nothing
            Dim CountiesResult As Result = Nothing

            Try
                'Check to see if the item is already in the collection
                If Not Contains(CountyCode, CountryCode, CountyRef) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                        String.Format("County (County Code {0}, Country Code {1}) is not in the collection. Attempting to retrieve the County from the database.", CountyCode, CountryCode))
                    'Retrieve the County from the database
                    CountiesResult = CountyEngine.GetCounty(CountyCode, CountryCode, CountyRef)

                    'Verify that the County has been returned successfully
                    If CountiesResult.Status = ResponseStatus.Success AndAlso Not CountyRef Is Nothing Then
                        'Add the County to the collection
                        Add(CountyRef)
                    End If
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                    String.Format("The exception {0} occurred while attempting to retrieve the County (County Code {1}, Country Code {2}) from the collection.", ex.Message, CountyCode, CountryCode))

            End Try

            Return CountyRef

        End Get
    End Property

#End Region

#Region "Methods (Friend)"

    ''' <summary>
    ''' The lookup string must match County.Key: county code, "|", then country code.
    ''' </summary>
    Friend Overloads Function Contains(ByVal CountyCode As String, ByVal CountryCode As String, ByRef CountyRef As County) As Boolean

        Return MyBase.Contains(CountyCode & "|" & CountryCode, CountyRef)

    End Function

#End Region

End Class
