' Represents one named setting value that belongs to an online service, service and service
' extension combination, and tracks whether it is new, changed or deleted. The constructor copies
' the supplied values and treats a setting id of -1 as a new record. Only SettingValue can change
' after construction, and a real change marks the object dirty. Save and Delete first run the base
' class versions and continue only when those succeed, then hand the object to
' OnlineServiceServiceSettingEngine. Any exception from the engine is logged and returned as an
' error result rather than thrown.
Imports System.Globalization
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Public NotInheritable Class OnlineServiceServiceSetting
    Inherits HelmDataObject
    Private Const CLASS_NAME As String = "OnlineServiceServiceSetting"

#Region "Class Variables"
    Private _settingId As Integer
    Private _onlineServiceId As Integer
    Private _serviceId As Integer
    Private _serviceExtensionId As Integer
    Private _settingName As String
    Private _settingValue As String
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Declared Friend, so only code in the same assembly can create instances; the dates are
    ''' passed to the base class.
    ''' </summary>
    Friend Sub New(ByVal SettingId As Integer, ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal ServiceExtensionId As Integer, _
                  ByVal SettingName As String, ByVal SettingValue As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        _settingId = SettingId
        _onlineServiceId = OnlineServiceId
        _serviceId = ServiceId
        _serviceExtensionId = ServiceExtensionId
        _settingName = SettingName
        _settingValue = SettingValue

        'Check if this is a new Online Service Service Setting and set the IsNew flag as appropriate
        If _settingId = -1 Then
            IsNew = True
        Else
            IsNew = False
        End If
    End Sub
#End Region

#Region "Class Properties"
    Public ReadOnly Property SettingId() As Integer
        Get
            Return _settingId
        End Get
    End Property

    Public ReadOnly Property OnlineServiceId() As Integer
        Get
            Return _onlineServiceId
        End Get
    End Property

    Public ReadOnly Property ServiceId() As Integer
        Get
            Return _serviceId
        End Get
    End Property

    Public ReadOnly Property ServiceExtensionId() As Integer
        Get
            Return _serviceExtensionId
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _settingName
        End Get
    End Property

    Public Property SettingValue() As String
        Get
            Return _settingValue
        End Get
        Set(ByVal Value As String)
            ' The comparison is case-sensitive under the invariant culture, so "abc" to "ABC"
            ' counts as a change. An identical value or a failed "UpdateOnlineService" permission
            ' check leaves both the value and IsDirty untouched, with no error reported.
            If (String.Compare(Value, _settingValue, False, CultureInfo.InvariantCulture) <> 0) AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateOnlineService") Then
                _settingValue = Value
                IsDirty = True
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The identity joins the three ids and the name with "|", so online service 5, service
            ' 7, extension 0 and name "Port" give "5|7|0|Port". The setting id is not part of it,
            ' so the key is the same before and after the first save.
            Return _onlineServiceId & "|" & _serviceId & "|" & _serviceExtensionId & "|" & _settingName
        End Get
    End Property
#End Region

#Region "Public Methods"
    'Summary - Save performs a database save or update based on whether the setting is new or has changed. 
    'Parameters - N/A
    Public Overrides Function Save() As Result
        Dim result As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Online Service Setting {0}.", Key))

        ' The base result gates the rest of the method; a failure from it is returned unchanged.
        result = MyBase.Save()
        If result.Status = ResponseStatus.Success Then
            ' When the object is neither dirty nor new, the successful base result is returned
            ' without calling the engine.
            If IsDirty OrElse IsNew Then
                Try
                    ' The timestamp is set before the engine call, so it stays updated even if the
                    ' engine fails or throws.
                    LastModifiedDateUTC = DateTime.UtcNow
                    result = OnlineServiceServiceSettingEngine.Save(Me)
                    If result.Status = ResponseStatus.Success Then
                        ' The engine's integer replaces the id; for a new setting this turns -1
                        ' into the id the engine returned.
                        _settingId = result.GetInteger
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Online Service Service Setting Id {0}.", _settingId))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Online Service Service Setting Id {0}.", _settingId))
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Online Service Service Setting.", ex.Message))
                    ' Replaces whatever result was held with a generic error, keeping the stack
                    ' trace in AdvancedErrors for diagnosis.
                    result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Online Service Service Setting: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Online Service Service Setting Id {0}. A save is not required.", _settingId))
            End If
        End If

        Return result
    End Function

    Public Overrides Function Delete() As Result
        Dim result As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Online Service Service Setting Id {0}.", _settingId))

        ' Only a successful base result lets the engine delete run; otherwise that result is
        ' returned as is.
        result = MyBase.Delete() 'Will mark the object as deleted

        If result.Status = ResponseStatus.Success Then
            Try
                result = OnlineServiceServiceSettingEngine.Delete(Me)              'Will delete the object from the database
                If result.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Online Service Service Setting Id {0}.", _settingId))
                    ' IsDeleted is set only after the engine reports success, so a failed or
                    ' thrown delete leaves the flag unchanged.
                    IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Online Service Service Setting Id {0}.", _settingId))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Online Service Service Setting.", ex.Message))
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Online Service Service Setting: {0}.", ex.StackTrace)
            End Try
        End If

        Return result
    End Function
#End Region

End Class
