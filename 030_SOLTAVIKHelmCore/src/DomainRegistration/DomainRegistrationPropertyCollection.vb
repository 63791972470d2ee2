Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics


Namespace DomainRegistration
    ''' <summary>
    ''' This class represents a collection of DomainRegistrationProperty objects.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DomainRegistrationPropertyCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of DomainRegistrationProperty)


#Region " Data Members "
        ''' <summary>
        ''' The DomainRegistrationId.
        ''' </summary>
        ''' <remarks></remarks>
        Private _DomainRegistrationId As Integer


        ''' <summary>
        ''' The name of the class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Const CLASS_NAME As String = "DomainRegistrationPropertyCollection"
#End Region


#Region " Constructors "
        ''' <summary>
        ''' Creates a DomainRegistrationPropertyCollection object
        ''' </summary>
        ''' <param name="DomainRegistrationId"></param>
        ''' <remarks></remarks>
        Friend Sub New(ByVal DomainRegistrationId As Integer)
            ' Every database lookup and creation made through this collection uses this id, so all
            ' its entries belong to one domain registration. The constructor is Friend, so only
            ' this assembly can create a collection.
            _DomainRegistrationId = DomainRegistrationId
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub
#End Region


#Region " Private Properties "
        ''' <summary>
        ''' Returns a DomainRegistrationProperty at the specified index.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As DomainRegistrationProperty
            Get
                ' Access by index reads only what is already cached. Unlike Entry, it never loads
                ' anything from the database.
                Return MyBase.Item(Index)
            End Get
        End Property


        ''' <summary>
        ''' Returns a DomainRegistrationProperty in the collection.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Friend Overloads ReadOnly Property Entry(ByVal PropertyName As String) As DomainRegistrationProperty
            Get
                'Define local variable for method/function.
                Dim objDomainRegistrationProperty As DomainRegistrationProperty = Nothing

                'Try and return the DomainRegistrationProperty. Catch any exceptions that occur.
                Try
                    'Check if the DomainRegistrationProperty object is currently contained within the collection.
                    If Contains(PropertyName, objDomainRegistrationProperty) = False Then 'That the DomainRegistrationProperty object currently does not exist in the collection.
                        'Log the fact the the DomainRegistrationProperty object currently does not exist in the collection.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("DomainRegistrationProperty '{0}' is not in the collection. Attempting to retrieve the DomainRegistrationProperty from the database.", PropertyName))

                        ' If we return a failure response then the DomainRegistrationProperty could not be found in the database. If we return success then the objDomainRegistrationProperty will contain 
                        ' the DomainRegistrationProperty object.
                        DomainRegistrationPropertyEngine.GetInstance.GetDomainRegistrationProperty(_DomainRegistrationId, PropertyName, objDomainRegistrationProperty)

                        'Check if the DomainRegistrationProperty has been retrieved. 
                        If Not objDomainRegistrationProperty Is Nothing Then
                            'Since the DomainRegistrationProperty has been retrieved, add it to the collection.
                            Add(objDomainRegistrationProperty)
                        End If
                    End If
                    'Catch any exceptions that occur.
                Catch objEx As Exception
                    'Log the exception.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the DomainRegistrationProperty '{1}' from the collection.", objEx.Message, PropertyName))
                    Throw
                End Try

                'Return the DomainRegistrationProperty.
                Return objDomainRegistrationProperty
            End Get
        End Property
#End Region


#Region " Public Methods "
        ''' <summary>
        ''' Creates a DomainRegistrationProperty object and adds it to the database and the collection.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <param name="PropertyValue"></param>
        ''' <param name="DomainRegistrationPropertyRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Create(ByVal PropertyName As String, ByVal PropertyValue As String, ByRef DomainRegistrationPropertyRef As DomainRegistrationProperty) As Result
            'Define local variables for method/function.
            Dim objResponse As Result = Nothing

            'Create the new DomainRegistrationProperty object in the database.
            objResponse = DomainRegistrationPropertyEngine.GetInstance.Create(_DomainRegistrationId, PropertyName, PropertyValue, DomainRegistrationPropertyRef)

            'Check that everything went OK.
            If objResponse.Status = ResponseStatus.Success Then
                'If everything was OK then add the new DomainRegistrationProperty object to the collection.
                Add(DomainRegistrationPropertyRef)
            End If

            'Return the response.
            Return objResponse
        End Function


        ''' <summary>
        ''' Deletes a domain registration property object from the database.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function Delete(ByVal PropertyName As String) As Result
            'Define local variables for method/function.
            Dim objResponse As Result = Nothing
            ' Contains fills this variable with the cached object when the name is found, and that
            ' object is what gets deleted.
            Dim objRegistrarProperty As DomainRegistrationProperty = Nothing

            'Check if the DomainRegistrationProperty object is currently contained within the collection.
            If Contains(PropertyName, objRegistrarProperty) Then 'That the DomainRegistrationProperty object currently exists in the collection.
                'Delete the DomainRegistrationProperty object from the database.
                objResponse = objRegistrarProperty.Delete
            Else 'The DomainRegistrationProperty object currently does not exist in the collection.
                'Create a failure response.
                objResponse = New Result
                ' Delete by name looks only at properties already in the collection. A property
                ' that exists in the database but was never loaded through Entry or Create gives
                ' this Failure without any database call. This result has only its Status set,
                ' with no response code or message.
                objResponse.Status = ResponseStatus.Failure
            End If

            ' Return the response.
            Return objResponse
        End Function


        ''' <summary>
        ''' Determines if the DomainRegistrationProperty object is currently contained with in this collection.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <param name="DomainRegistrationPropertyRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function Contains(ByVal PropertyName As String, ByRef DomainRegistrationPropertyRef As DomainRegistrationProperty) As Boolean
            ' This lookup is by name and hands back the cached object through the ByRef argument.
            ' It never falls back to the database.
            Return MyBase.Contains(PropertyName, DomainRegistrationPropertyRef)
        End Function


        ''' <summary>
        ''' Determines if the DomainRegistrationProperty object is currently contained with in this collection.
        ''' </summary>
        ''' <param name="DomainRegistrationPropertyRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function Contains(ByRef DomainRegistrationPropertyRef As DomainRegistrationProperty) As Boolean
            ' The match is made on Key, which is the current PropertyName, so a different instance
            ' with the same name counts as contained. Passing Nothing raises a
            ' NullReferenceException when Key is read.
            Return MyBase.Contains(DomainRegistrationPropertyRef.Key)
        End Function


        ''' <summary>
        ''' Determines if the DomainRegistrationProperty object is currently contained with in this collection.
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overloads Function Contains(ByVal PropertyName As String) As Boolean
            ' This overload is a simple yes/no check by name for use inside the assembly, and it
            ' does not return the matching object.
            Return MyBase.Contains(PropertyName)
        End Function
#End Region
    End Class
End Namespace
