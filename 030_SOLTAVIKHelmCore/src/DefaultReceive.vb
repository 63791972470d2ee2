' Represents a per-account default receive option for a message plugin, plus a keyed list of such
' options. Save and Delete each run the base class check first, then a permission check, then the
' DefaultReceivePropertyEngine call. Every outcome is reported through the Result returned by the
' base call. The list lets callers look up an entry by name, plugin GUID and account. When no
' entry is found locally, the lookup goes to the engine.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Identity is the property name plus plugin GUID and account id, as reflected in Key.
''' </summary>
Public NotInheritable Class DefaultReceiveProperty
    Inherits PropertyBase

#Region " Private Members "
    Private Const ClassName As String = "DefaultReceiveProperty"
    ''' <summary>
    ''' Value is set only through the constructor; there is no setter.
    ''' </summary>
    Private _pluginGuid As Guid = Nothing
    Private _accountId As Integer
    ''' <summary>
    ''' Filled on the first read of Values and reused afterwards.
    ''' </summary>
    Private _possibleValues As Base.Enumerators.Enumerator = Nothing
#End Region

#Region " Constructors "

    Friend Sub New(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByVal PropertyValue As String, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        MyBase.New(PropertyName, PropertyValue, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _pluginGuid = PluginGuid
        _accountId = AccountId
    End Sub

#End Region

#Region " Public Properties "
    Public ReadOnly Property PluginGuid() As Guid
        Get
            Return _pluginGuid
        End Get
    End Property

    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    ''' <summary>
    ''' Loads the allowed options on first access through CoreEngine, which fills the ByRef field.
    ''' It asks for ReceiveOption entries for this name and plugin. If that call leaves the field
    ''' Nothing, each later read asks again.
    ''' </summary>
    Public ReadOnly Property Values() As Base.Enumerators.Enumerator
        Get
            If _possibleValues Is Nothing Then CoreEngine.GetInstance.GetMessagePluginPropertyOptions(Name, PluginGuid, MessagePropertyTypeEnum.ReceiveOption, _possibleValues)

            Return _possibleValues
        End Get
    End Property

    ''' <summary>
    ''' Appends the upper-cased plugin GUID and the account id to the base key. For example, base
    ''' key "K", account 42 and GUID "ab12…" give "K|AB12…|42". The upper-casing lets keys match
    ''' however the GUID was written.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return String.Concat(MyBase.Key, "|", _pluginGuid.ToString.ToUpper, "|", _accountId)
        End Get
    End Property
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns Success without storing anything when nothing is dirty or new. It also returns the
    ''' base result unchanged when the base Save did not succeed.
    ''' </summary>
    Public Overrides Function Save() As Result
        Dim returnResult As Result = Nothing
        Dim tmpResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Default Receive Property {0}.", Key))

        ' The base Save runs first, and its Result object is the one that gets updated and
        ' returned, so base failures pass through untouched.
        returnResult = MyBase.Save

        If returnResult.Status = ResponseStatus.Success Then
            'Verify that the user has permission to save a Default Receive Property
            If PermissionEngine.GetInstance.CheckPermission("UpdateNotificationTemplate") Then
                'Save the Default Receive Property
                If IsDirty OrElse IsNew Then
                    Try
                        ' The modified time is stamped in UTC before the engine call, so the
                        ' engine persists the new timestamp.
                        LastModifiedDateUTC = DateTime.UtcNow
                        tmpResult = DefaultReceivePropertyEngine.GetInstance.Save(Me)
                        If tmpResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Default Receive Property {0}.", Key))
                            ' Message 10 of the given message group is used both for an actual
                            ' save and for the no-change case below.
                            returnResult.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess", String.Format("propertyname={0}", Name))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Default Receive Property {0}.", Key))
                            returnResult.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageError", String.Format("propertyname={0}", Name))
                            ' The engine's failure Result is attached as a child so the caller can
                            ' see the underlying cause.
                            returnResult.AppendChild(tmpResult)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Default Receive Property.", ex.Message))
                        returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' The stack trace goes into AdvancedErrors, while the user-facing response
                        ' stays a generic error.
                        returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Default Receive Property: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Default Receive Property {0}. A save is not required.", Key))
                    returnResult.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess", String.Format("propertyname={0}", Name))
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Default Receive Property.", SystemSetting.CurrentLogin.AccountId))
                ' Permission failure reuses message 1 with the "SecurityError" category, unlike
                ' the generic exception path.
                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Same sequence as Save, but gated on the "DeleteNotificationTemplate" permission, with no
    ''' dirty check: an engine delete is always attempted once base and permission checks pass.
    ''' </summary>
    Public Overrides Function Delete() As Result
        Dim returnResult As Result = Nothing
        Dim tmpResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Default Receive Property {0}.", Key))

        returnResult = MyBase.Delete

        If returnResult.Status = ResponseStatus.Success Then
            'Verify that the user has permission to delete a Default Receive Property
            If PermissionEngine.GetInstance.CheckPermission("DeleteNotificationTemplate") Then
                'Delete the Default Receive Property
                Try
                    tmpResult = DefaultReceivePropertyEngine.GetInstance.Delete(Me)
                    If tmpResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Default Receive Property {0}.", Key))
                        returnResult.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess", String.Format("propertyname={0}", Name))
                        ' The object is flagged deleted only after the engine reports success; on
                        ' failure it is left as it was.
                        IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Default Receive Property {0}.", Key))
                        ' Unlike Save, the engine's failure Result is not attached here.
                        returnResult.SetResponse(ResponseStatus.Failure, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageError", String.Format("propertyname={0}", Name))
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Default Receive Property.", ex.Message))
                    returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Default Receive Property: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Default Receive Property.", SystemSetting.CurrentLogin.AccountId))
                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return returnResult
    End Function

#End Region

End Class

''' <summary>
''' Keyed list of default receive properties, looked up by the same composite key that
''' DefaultReceiveProperty.Key builds.
''' </summary>
Public NotInheritable Class DefaultReceivePropertyCollection
    Inherits HelmObjectList(Of DefaultReceiveProperty)

#Region " Private Members "
    Private Const ClassName As String = "DefaultReceivePropertyCollection"
#End Region

#Region " Constructors "
    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Plain positional access to the underlying list.
    ''' </summary>
    Default Public ReadOnly Property Entry(ByVal Index As Integer) As DefaultReceiveProperty
        Get
            Return Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the engine when the composite key is not found. Returns Nothing if neither the
    ''' list nor the engine yields an entry, or if an exception is thrown.
    ''' </summary>
    Default Friend ReadOnly Property Entry(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Integer) As DefaultReceiveProperty
        Get
            Dim tmpDRP As DefaultReceiveProperty = Nothing
            Dim tmpResult As Result = Nothing

            Try
                ' Contains fills tmpDRP through ByRef when it finds a match, so the database path
                ' runs only on a miss.
                If Not Contains(PropertyName, PluginGuid, AccountId, tmpDRP) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Default Receive Property {0} is not in the collection. Attempting to retrieve the Default Receive Property from the database.", PropertyName))
                    'Retrieve the property from the database
                    DefaultReceivePropertyEngine.GetInstance.GetProperty(PropertyName, PluginGuid, AccountId, tmpDRP)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the the Default Receive Property {1} from the collection.", ex.Message, PropertyName))
            End Try

            Return tmpDRP
        End Get
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Builds the lookup key in the same name|GUID|account shape as Key, upper-casing the GUID, and
    ''' passes the match out through the ByRef argument.
    ''' </summary>
    Public Overloads Function Contains(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByRef DefaultReceivePropertyRef As DefaultReceiveProperty) As Boolean
        Return MyBase.Contains(String.Concat(PropertyName, "|", PluginGuid.ToString.ToUpper, "|", AccountId), DefaultReceivePropertyRef)
    End Function

#End Region

End Class
