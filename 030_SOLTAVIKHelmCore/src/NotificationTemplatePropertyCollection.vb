Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
''' <summary>
''' Encapsulates the notification template properties collection.
''' </summary>
''' <seealso cref="NotificationTemplateProperty"></seealso>
Public Class NotificationTemplatePropertyCollection
    Inherits Base.HelmObjectList(Of NotificationTemplateProperty)

#Region " Attributes "

    ''' <summary>
    ''' Parent template id that every property created through this collection is attached to.
    ''' It is set once in the constructor and nothing here changes it.
    ''' </summary>
    Private _NotificationTemplateId As Integer
    Private Const CLASS_NAME As String = "NotificationTemplatePropertyCollection"

#End Region 'Attributes

#Region " Constructor "

    ''' <summary>Initializes a class instance with specified data.</summary>
    ''' <param name="NotificationTemplateId">The parent NotificationTemplateId for the properties.</param>
    ''' <remarks>The parent NotificationTemplateId cannot be changed once the notification template property collection is created and populated.</remarks>
    Friend Sub New(ByVal NotificationTemplateId As Integer)
        MyBase.New()
        ' Create passes this id to the engine, so a collection built for one template only
        ' creates properties under that template.
        _NotificationTemplateId = NotificationTemplateId
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
           "Creating a new object instance.")
    End Sub


#End Region 'Constructor

#Region " Properties "

    ''' <summary>Gets a notification template property from the configured properties based on index.</summary>
    ''' <param name="Index">The index of the notification template property to be retrieved.</param>
    ''' <returns>A notification template property.</returns>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As NotificationTemplateProperty
        Get
            ' Lookup by position only. Use Entry or Contains to look up by property name.
            Return MyBase.Item(Index)
        End Get
    End Property

#End Region 'Properties

#Region " Methods "

    ''' <summary>Gets a notification template property from the configured properties based on the specified property name.</summary>
    ''' <param name="NotificationTemplateId">The parent NotificationTemplateId for the notification template property being retrieved.</param>
    ''' <param name="PropertyName">The name of the notification template property to be retrieved.</param>
    ''' <returns>A notification template property.</returns>
    ''' <remarks>If the property is not in the collection, it is retrieved from the database and added to the collection.</remarks>
    Friend Overloads ReadOnly Property Entry(ByVal NotificationTemplateId As Integer, ByVal PropertyName As String) As NotificationTemplateProperty
        Get
            ' Starts as Nothing, so a name found neither in the collection nor in the
            ' database, or an exception, returns Nothing to the caller.
            Dim pNotificationTemplateProperty As NotificationTemplateProperty = Nothing
            Try
                'Get the notification template property.
                If Not Contains(PropertyName, pNotificationTemplateProperty) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("NotificationTemplateProperty '{0}' is not in the collection. Attempting to retrieve the NotificationTemplateProperty from the database.", NotificationTemplateId))
                    Dim engine As NotificationTemplatePropertyEngine = NotificationTemplatePropertyEngine.GetInstance
                    ' Only a result that is not Nothing is added, so a name missing from the
                    ' database is queried again on every call.
                    engine.GetNotificationTemplateProperty(NotificationTemplateId, PropertyName, pNotificationTemplateProperty)

                    'Add it to the collection.
                    If Not pNotificationTemplateProperty Is Nothing Then
                        Add(pNotificationTemplateProperty)
                    End If
                End If

            Catch ex As Exception
                ' The exception is logged and not rethrown. The caller gets Nothing, the same
                ' as for an unknown name.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
                   String.Format("The exception '{0}' occurred while attempting to retrieve the NotificationTemplateProperty '{1}' from the collection.", _
                   ex.Message, NotificationTemplateId))
            End Try

            Return pNotificationTemplateProperty
        End Get
    End Property

    ''' <summary>Creates a new Notification Template Property with PropertyName and Value as specified.</summary>
    ''' <param name="PropertyName">Property Name.</param>
    ''' <param name="Value">Value.</param>
    ''' <param name="NotificationTemplatePropertyRef">The created NotificationTemplateProperty object.</param>
    Public Overloads Function Create( _
        ByVal PropertyName As String, _
        ByVal Value As String, _
        ByRef NotificationTemplatePropertyRef As NotificationTemplateProperty) As Result

        Dim pResult As Result

        ' PropertyName and Value go to the engine unchecked. The property is always created
        ' under this collection's template id.
        pResult = NotificationTemplatePropertyEngine.GetInstance.Create(_NotificationTemplateId, PropertyName, Value, NotificationTemplatePropertyRef)

        ' The property is added only on SUCCESS, so a failed create leaves the collection
        ' unchanged.
        If CType(pResult, Response.Response).Status = ResponseStatus.SUCCESS Then
            'Add the new property to the collection.
            Add(NotificationTemplatePropertyRef)
        End If

        Return pResult
    End Function

    ''' <summary>Deletes the notification template property with the given PropertyName.</summary>
    ''' <param name="PropertyName">The name of the NotificationTemplateProperty to be deleted.</param>
    Public Overloads Function Delete(ByVal PropertyName As String) As Result
        Dim pNotificationTemplateProperty As NotificationTemplateProperty
        Dim pResult As Result = Nothing

        pNotificationTemplateProperty = Nothing
        ' Only properties already loaded into the collection can be deleted. A name that
        ' exists only in the database returns FAILURE without any database call.
        If Contains(PropertyName, pNotificationTemplateProperty) Then
            ' This deletes through the property itself. The entry is removed from the
            ' collection only on SUCCESS.
            pResult = pNotificationTemplateProperty.Delete()
            If CType(pResult, Response.Response).Status = ResponseStatus.SUCCESS Then
                Remove(pNotificationTemplateProperty)
            End If
        Else
            pResult = New Result()
            ' This failure result carries only a status, with no message code or detail.
            CType(pResult, Response.Response).Status = ResponseStatus.FAILURE
        End If

        Return pResult
    End Function

    ''' <summary>Verifies if the notification template property with the specified PropertyName is in the collection.</summary>
    ''' <param name="PropertyName">The name of the NotificationTemplateProperty to be verified.</param>
    ''' <param name="NotificationTemplatePropertyRef">The NotificationTemplateProperty.</param>
    ''' <returns>True if the object exists in the collection; otherwise returns false.</returns>

    Public Overloads Function Contains( _
        ByVal PropertyName As String, _
        ByRef NotificationTemplatePropertyRef As NotificationTemplateProperty) As Boolean

        ' Matching is on the key, which for a property is its PropertyName.
        Return MyBase.Contains(PropertyName, NotificationTemplatePropertyRef)
    End Function

    ''' <summary>Verifies if the NotificationTemplateProperty exists in the collection.</summary>
    ''' <param name="NotificationTemplatePropertyRef">A reference to the object being verified against the collection.</param>
    ''' <returns>True if the object exists in the collection; otherwise returns false.</returns>
    ''' <remarks>To be verified, only the Key needs to match the check key. You can therefore create a new object in memory
    ''' and then call this function to verify if an instance exists within the collection.</remarks>
    Public Overloads Function Contains(ByRef NotificationTemplatePropertyRef As NotificationTemplateProperty) As Boolean
        ' NotificationTemplatePropertyRef must not be Nothing, because its Key is read.
        Return MyBase.Contains(NotificationTemplatePropertyRef.Key)
    End Function

    ''' <summary>Verifies if the NotificationTemplateProperty (identified by <paramref name="NotificationTemplatePropertyId">NotificationTemplatePropertyId
    ''' </paramref>) exists in the collection.</summary>
    ''' <param name="NotificationTemplatePropertyId">The NotificationTemplatePropertyId of the object being verified against the collection.</param>
    ''' <returns>True if the object exists in the collection; otherwise returns false.</returns>
    Friend Overloads Function Contains( _
        ByVal NotificationTemplatePropertyId As Integer) As Boolean

        ' Property keys are PropertyName values, so an id of 42 matches only an entry keyed
        ' "42".
        Return MyBase.Contains(NotificationTemplatePropertyId.ToString)
    End Function

#End Region 'Methods

End Class
