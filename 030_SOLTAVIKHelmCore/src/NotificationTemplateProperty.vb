Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
''' <summary>Defines the NotificationTemplateProperty object.</summary>
Public Class NotificationTemplateProperty
    Inherits HelmDataObject

#Region " Attributes "

    Private Const CLASS_NAME As String = "NotificationTemplateProperty"
    ''' <summary>
    ''' Fixed at construction with no setter, so a property cannot move to another template.
    ''' </summary>
    Private _NotificationTemplateId As Integer
    Private _propertyName As String
    Private _value As String

#End Region 'Attributes

#Region " Scoped Enumerations "

    ''' <summary>Gateway Notification Property Types</summary>
    Public Enum enumGatewayPropertyType
        ''' <summary>Base System property.</summary>
        System = 1
        ''' <summary>Site created property.</summary>
        UserDefined
    End Enum

#End Region 'Scoped Enumerations

#Region " Constructors "

    ''' <summary>Initializes a class instance with specified <paramref name="PropertyName">key name</paramref>,
    ''' <paramref name="Value">value</paramref>,
    ''' <paramref name="CreationDate">creation date</paramref>, and
    ''' <paramref name="LastModifiedDate">last modified date</paramref> values.
    ''' </summary>
    ''' <param name="NotificationTemplateId">The parent NotificationTemplateId for the properties.</param>
    ''' <param name="PropertyName"> Notification Template Property.</param>
    ''' <param name="Value">Value.</param>
    ''' <param name="CreationDate">The date on which the object was created.</param>
    ''' <param name="LastModifiedDate">The date on which the object was last modified.</param>
    ''' <remarks>All SOLTAVIK Objects are initially created in memory and then optionally persisted to the data store. Upon construction, the object is marked as new.<br></br>
    ''' The <paramref name="NotificationTemplateId">NotificationTemplateId</paramref> cannot be changed once the property is created.</remarks>
    Public Sub New( _
        ByVal NotificationTemplateId As Integer, _
        ByVal PropertyName As String, _
        ByVal Value As String, _
        ByVal CreationDate As System.DateTime, _
        ByVal LastModifiedDate As System.DateTime)

        ' Save only goes to the engine while IsNew or IsDirty is set.
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", _
           "Creating a new object instance.")
        _NotificationTemplateId = NotificationTemplateId
        ' Fields are assigned directly, so construction never sets IsDirty. Only the property
        ' setters do.
        _propertyName = PropertyName
        _value = Value
    End Sub

#End Region 'Constructors

#Region " Properties "

    ''' <summary>
    ''' Gets the NotificationTemplateId of the template property.
    ''' </summary>
    ''' <value>A Integer value representing the NotificationTemplateId of the template property.</value>
    ''' <remarks>This value cannot be changed.</remarks>
    Public ReadOnly Property NotificationTemplateId() As Integer
        Get
            Return _NotificationTemplateId
        End Get
    End Property

    ''' <summary>Gets or sets a value representing the template property name.</summary>
    ''' <value>A String value representing the name of the template property.</value>
    Public Property PropertyName() As String
        Get
            Return _propertyName
        End Get
        Set(ByVal Value As String)
            ' Comparing first means that writing the same name does not mark the object dirty
            ' and trigger a save. VB string comparison treats Nothing and "" as equal, so
            ' changing one to the other is not seen as a change.
            If _propertyName <> Value Then
                _propertyName = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>Gets or sets a value representing the template property value.</summary>
    ''' <value>A String value representing the value of the template property.</value>
    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal Value As String)
            ' Same rule as PropertyName: an equal value, or Nothing versus "", leaves IsDirty
            ' untouched.
            If _value <> Value Then
                _value = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>Gets a value representing the unique identifier for binding the <see cref="NotificationTemplateProperty">template property</see> into an 
    ''' <see cref="Base.HelmObjectList">object list</see>.</summary>
    ''' <value>A String value representing the unique key of the template property.</value>
    ''' <remarks>This value is not settable.</remarks>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' PropertyName doubles as the collection key, so renaming a property changes the
            ' key it is found under.
            Return PropertyName
        End Get
    End Property

#End Region 'Properties

#Region " Methods "

    ''' <summary>Deletes the notification template property from the data source.</summary>
    ''' <returns>Status indicating success or failure of the operation.</returns>
    Public Overloads Overrides Function Delete() As Response.Result
        ' pResult is always the value returned. The engine result is only attached as a child
        ' on failure.
        Dim pResult As New Response.Result
        Dim pEngineResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
           String.Format("Attempting to Delete the NotificationTemplateProperty '{0}' for FormBasedGatewayId '{1}'.", _
           _propertyName, _NotificationTemplateId))

        Try
            'Attempt to delete the property.
            pEngineResult = NotificationTemplatePropertyEngine.GetInstance().Delete(Me)

            ' On failure the engine result is attached as a child, so its detail is kept under
            ' this object's own failure status.
            If CType(pEngineResult, Response.Response).Status = Response.ResponseStatus.SUCCESS Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                   String.Format("Successfully deleted NotificationTemplateProperty '{0}'.", _propertyName))
                CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", CLASS_NAME)
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                   String.Format("Failed to delete NotificationTemplateProperty '{0}'.", _propertyName))
                CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.FAILURE, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "TranslationConstants.NotificationTemplateProperty")
                pResult.AppendChild(pEngineResult)
            End If
        Catch ex As Exception
            ' Exceptions never leave this method. They become a FAILURE result with the stack
            ' trace in AdvancedErrors.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
               String.Format("The exception {0} occurred while attempting to delete the NotificationTemplateProperty.", ex.Message))
            CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.FAILURE, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            CType(pResult, Response.Response).AdvancedErrors = String.Format("The following exception occurred while attempting to delete the NotificationTemplateProperty: {0}.", ex.StackTrace)
        End Try

        Return pResult
    End Function

    ''' <summary>Saves the notification template property to the data source.</summary>
    ''' <returns>Status indicating success or failure of the operation.</returns>
    Public Overloads Overrides Function Save() As Response.Result
        Dim pResult As New Response.Result
        Dim pEngineResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
           String.Format("Attempting to save the NotificationTemplateProperty '{0}' for FormBasedGatewayId '{1}'.", _propertyName, _NotificationTemplateId))

        ' The database is skipped when nothing has changed. A new object is always sent, even
        ' if unchanged.
        If IsDirty = True _
        OrElse IsNew = True Then
            ' LastModifiedDateUTC is set before the engine call, so it keeps the new time even
            ' when the save fails.
            Try
                'Update the LastModified time.
                LastModifiedDateUTC = Date.UtcNow
                'Attempt to save the property.
                pEngineResult = NotificationTemplatePropertyEngine.GetInstance().Save(Me)

                'Check for an error after saving.
                If CType(pEngineResult, Response.Response).Status = Response.ResponseStatus.SUCCESS Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                       String.Format("Successfully saved NotificationTemplateProperty '{0}'.", _propertyName))
                    CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", CLASS_NAME)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                       String.Format("Failed to save NotificationTemplateProperty '{0}'.", _propertyName))
                    ' The failure detail carries the property name so the failing property can
                    ' be identified.
                    CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.FAILURE, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", CLASS_NAME, String.Format("PropertyName={0}", _propertyName))
                    pResult.AppendChild(pEngineResult)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                   String.Format("The exception {0} occurred while attempting to save the NotificationTemplateProperty.", ex.Message))
                CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.FAILURE, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                CType(pResult, Response.Response).AdvancedErrors = String.Format("The following exception occurred while attempting to save the NotificationTemplateProperty: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
               String.Format("No data has changed for NotificationTemplateProperty '{0}'. A save is not required.", _propertyName))
            ' An unchanged object reports SUCCESS, so callers can call Save unconditionally.
            CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.SUCCESS, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
        End If

        Return pResult
    End Function

#End Region 'Methods

End Class
