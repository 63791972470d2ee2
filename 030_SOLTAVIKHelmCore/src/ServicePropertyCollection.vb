Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents a collection of service properties and provides methods for manipulation.
''' </summary>
Public NotInheritable Class ServicePropertyCollection : Inherits Base.HelmObjectList(Of ServiceProperty)

#Region "Class Constants"

    ''' <summary>
    ''' Holds ServiceProperty objects, looked up by the same "Name|ServiceId" key that
    ''' ServiceProperty.Key builds.
    ''' </summary>
    Private Const ClassName As String = "ServicePropertyCollection"

#End Region

#Region "Constructor"

    Friend Sub New()
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Class Property Declarations "

    ''' <summary>
    ''' Gets a <see cref="ServiceProperty" /> object from the collection.
    ''' </summary>
    ''' <param name="Index">The index of the requested service property.</param>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As ServiceProperty
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Gets a <see cref="ServiceProperty" /> object from the collection.
    ''' </summary>
    ''' <param name="PropertyName">The name of the service property.</param>
    Public Overloads ReadOnly Property Entry(ByVal PropertyName As String, ByVal ServiceId As Integer) As ServiceProperty
        Get

            Dim service_property As ServiceProperty = Nothing
            Dim result As Response.Result = Nothing

            Try
                ' The in-memory collection is searched first. A miss loads the property from
                ' the database and adds it, so later lookups are served from the collection.
                If Not Me.Contains(PropertyName, ServiceId, service_property) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Service Property (Name: {0}, Service Id: {1}) is not in the collection. Attempting to retrieve the Service Property from the database.", PropertyName, ServiceId))
                    result = ServicePropertyEngine.GetProperty(PropertyName, ServiceId, service_property)
                    ' Nothing is added when loading fails or finds no property, and the caller
                    ' then gets Nothing.
                    If result.Status = ResponseStatus.Success AndAlso Not service_property Is Nothing Then Me.Add(service_property)
                End If
            Catch ex As Exception
                ' Exceptions are logged and swallowed, so callers must handle a Nothing return
                ' rather than an exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Service Property (Name: {1}, Service Id: {2}) from the collection.", ex.Message, PropertyName, ServiceId))
            End Try

            Return service_property

        End Get
    End Property

#End Region

#Region " Class Method Declarations "

    ''' <summary>
    ''' Determines whether the collection contains the <see cref="ServiceProperty" /> object based on the specified name and Service Id.
    ''' </summary>
    ''' <param name="PropertyName">The name of the Service Property.</param>
    ''' <param name="ServiceId">The Id of the Service to which the Service Property is assigned.</param>
    ''' <param name="ServicePropertyRef">A <see cref="ServiceProperty" /> object.</param>
    ''' <returns>Returns a value indicating the specified service property exists within the collection.</returns>
    Public Overloads Function Contains(ByVal PropertyName As String, ByVal ServiceId As Integer, ByRef ServicePropertyRef As ServiceProperty) As Boolean
        ' The key must match ServiceProperty.Key: name "Port" with service 12 looks up
        ' "Port|12".
        Return MyBase.Contains(String.Concat(PropertyName, "|", ServiceId), ServicePropertyRef)
    End Function

    Public Function GetPublic() As ServicePropertyCollection

        Dim filter As Base.HelmCollectionFilter = New Base.HelmCollectionFilter
        Dim service_properties As ServicePropertyCollection = New ServicePropertyCollection

        ' The criterion compares IsPublic against the text "True" (Boolean.TrueString).
        filter.Criteria.Add(New Base.HelmCollectionFilterCriteria("IsPublic", Base.FilterOperators.Equals, Boolean.TrueString))
        ' Matches are placed into a new collection, which is returned even when it is empty.
        MyBase.Filter(filter, service_properties)

        Return service_properties

    End Function

#End Region

End Class
