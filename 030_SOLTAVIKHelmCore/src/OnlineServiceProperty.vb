' Represents one named, typed setting that belongs to an online service, stored as a string value
' together with the owning service's id. The object tracks its own change state: setting Value
' marks it dirty, and Save only calls OnlineServicePropertyEngine when the object is dirty or new.
' Both Save and Delete run the base class operation first and continue only when it succeeds. They
' then report the outcome by rewriting that same Result. Save requires the UpdateOnlineService
' permission before it writes. Delete performs no permission check of its own.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class OnlineServiceProperty
    Inherits HelmDataObject

#Region " Constants "

    Const CLASS_NAME As String = "OnlineServiceProperty"

#End Region

#Region " Variables "

    Private _propertyName As String
    Private _propertyType As DataTypeEnum
    Private _propertyValue As String
    Private _onlineServiceId As Integer

#End Region

#Region " Constructors & Terminators "

    Friend Sub New(ByVal PropertyName As String, _
                   ByVal PropertyType As DataTypeEnum, _
                   ByVal PropertyValue As String, _
                   ByVal OnlineServiceId As Integer, _
                   ByVal CreationDate As DateTime, _
                   ByVal LastModifiedDate As DateTime)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        _propertyName = PropertyName
        _propertyType = PropertyType
        _propertyValue = PropertyValue
        _onlineServiceId = OnlineServiceId
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Name() As String
        Get
            Return _propertyName
        End Get
    End Property

    Public ReadOnly Property Type() As DataTypeEnum
        Get
            Return _propertyType
        End Get
    End Property

    Public Property Value() As String
        Get
            Return _propertyValue
        End Get
        Set(ByVal Value As String)
            ' String.Compare with ignoreCase False makes this a case-sensitive test. Changing
            ' "abc" to "ABC" counts as a change and marks the object dirty, while assigning the
            ' same text leaves IsDirty untouched.
            If String.Compare(Value, _propertyValue, False) = 0 Then Exit Property
            ' Without the permission the assignment is dropped silently and nothing signals it to
            ' the caller, so the old value stays in place.
            If Not PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then Exit Property

            _propertyValue = Value
            Me.IsDirty = True
        End Set
    End Property

    Public ReadOnly Property OnlineServiceId() As Integer
        Get
            Return _onlineServiceId
        End Get
    End Property

    ''' <summary>
    ''' The key combines name and owning service id, for example "Port|12", so properties with the
    ''' same name on different services get different keys.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _propertyName & "|" & _onlineServiceId
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Function Save() As Result
        Dim reply As Result = Nothing
        Dim engineResult As Result = Nothing

        'Log a debug message indicating that the online service property is about to be saved.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Online Service Property {0}.", _propertyName))

        'Run the base save before checking the permissions necessary to save the online service property.
        reply = MyBase.Save

        If reply.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then

                'Determine whether the online service property has unsaved data, or is a new 
                'online service property.
                If Me.IsDirty OrElse Me.IsNew Then

                    'Update the last modified date.
                    Me.LastModifiedDateUTC = DateTime.UtcNow

                    'Attempt to save the online service property.
                    engineResult = OnlineServicePropertyEngine.Save(Me)

                    If engineResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Online Service Property {0}.", _propertyName))

                        reply.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceSuccess", String.Format("propertyname={0}", _propertyName))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Online Service Property {0}.", _propertyName))

                        reply.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceError", String.Format("propertyname={0}", _propertyName))
                        ' The engine's own Result is attached as a child so callers can read the
                        ' underlying failure detail beneath the generic OnlineServiceError
                        ' response.
                        reply.AppendChild(engineResult)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Online Service Property {0}. A save is not required.", _propertyName))

                    reply.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceSuccess", String.Format("propertyname={0}", _propertyName))
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Online Service Property.", SystemSetting.CurrentLogin.AccountId))

                reply.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return reply
    End Function

    ''' <summary>
    ''' Shadows hides the base Delete for callers inside this assembly, yet it still runs
    ''' MyBase.Delete first and only calls the engine when that succeeds.
    ''' </summary>
    Friend Shadows Function Delete() As Result
        Dim reply As Result = Nothing
        Dim engineResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Online Service Property {0}.", _propertyName))

        reply = MyBase.Delete

        If reply.Status = ResponseStatus.Success Then
            Try
                engineResult = OnlineServicePropertyEngine.Delete(Me)

                If engineResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Online Service Property {0}.", _propertyName))

                    reply.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceSuccess", String.Format("propertyname={0}", _propertyName))

                    ' The deleted flag is set only after the engine reports success, so a failed
                    ' or throwing delete leaves the object marked as not deleted.
                    Me.IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Online Service Property {0}.", _propertyName))

                    reply.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceError", String.Format("propertyname={0}", _propertyName))
                    reply.AppendChild(engineResult)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Online Service Property.", ex.Message))

                reply.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The exception's stack trace, rather than its message, goes into AdvancedErrors,
                ' while the public response carries only the generic code.
                reply.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Online Service Property: {0}.", ex.StackTrace)
            End Try
        End If

        Return reply
    End Function

#End Region

End Class
