' Represents one named, typed property of a server, with its value held as a string and tied to a
' server id. Changes to Value are gated by the "UpdateServer" permission and flagged through
' IsDirty. Save and Delete each run the base class step first, and only if that succeeds do they
' call ServerPropertyEngine. The engine outcome is then written back into the base class's Result.
' Key joins the name and server id, and ServerPropertyCollection relies on that string for
' lookups.
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class ServerProperty
    Inherits HelmDataObject

#Region "    Constants   "

    Private Const CLASS_NAME As String = "ServerProperty"

#End Region

#Region "    Class Variables "

    Private _propertyName As String
    Private _propertyType As Base.Enumerators.DataTypeEnum
    Private _propertyValue As String
    Private _serverId As Integer

#End Region

#Region "    Constructors    "

    ''' <summary>
    ''' Only code in this assembly can construct instances. The two dates go to the base class, and
    ''' the other arguments are stored as given, without any checks.
    ''' </summary>
    Friend Sub New(ByVal PropertyName As String, ByVal PropertyType As Base.Enumerators.DataTypeEnum, ByVal PropertyValue As String, ByVal ServerId As Integer, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        _propertyName = PropertyName
        _propertyType = PropertyType
        _propertyValue = PropertyValue
        _serverId = ServerId
    End Sub

#End Region

#Region "    Properties  "

    Public ReadOnly Property Name() As String
        Get
            Return _propertyName
        End Get
    End Property

    Public ReadOnly Property Type() As Base.Enumerators.DataTypeEnum
        Get
            Return _propertyType
        End Get
    End Property

    Public Property Value() As String
        Get
            Return _propertyValue
        End Get
        Set(ByVal Value As String)
            ' The comparison is case-sensitive (ignoreCase is False), so changing "On" to "on"
            ' counts as a change. An equal value, or a caller without UpdateServer permission,
            ' leaves both the value and IsDirty untouched, and no error is raised.
            If String.Compare(Value, _propertyValue, False) = 0 OrElse Not PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then Return
            _propertyValue = Value
            ' This flag is what makes Save write the object instead of reporting that no save is
            ' required.
            IsDirty = True
        End Set
    End Property

    Public ReadOnly Property ServerId() As Integer
        Get
            Return _serverId
        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' Builds a composite key, so "Port" on server 7 gives "Port|7".
            ' ServerPropertyCollection.Contains builds the same string, so the two formats must
            ' change together.
            Return _propertyName & "|" & _serverId
        End Get
    End Property

#End Region

#Region "    Methods "

    Public Overrides Function Save() As Response.Result
        Dim returnResult As Response.Result = Nothing
        Dim subResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Server Property {0}.", Key))

        ' The base save runs first. If its status is not Success, that result is returned as is
        ' and the engine is never called.
        returnResult = MyBase.Save()

        ' Attempt to Save the ServerProperty only if no errors have occurred while saving the HelmObject.
        If returnResult.Status = Response.ResponseStatus.Success Then
            ' Permission is checked again here, separately from the setter's check, so a save by
            ' an unauthorised account returns a SecurityError.
            If PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
                If IsDirty OrElse IsNew Then
                    ' The timestamp is set before the engine call so the stored record carries the
                    ' new modification time.
                    LastModifiedDateUTC = DateTime.UtcNow

                    subResult = ServerPropertyEngine.Save(Me)

                    If subResult.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Server Property {0}.", Key))
                        ' SetResponse overwrites the status the base save left in returnResult.
                        returnResult.SetResponse(Response.ResponseStatus.Success, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess", String.Format("propertyname={0}", _propertyName))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save the Server Property {0}.", Key))
                        returnResult.SetResponse(Response.ResponseStatus.Error, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError", String.Format("propertyname={0}", _propertyName))
                        ' The engine's own result is attached as a child, so callers can see the
                        ' underlying cause of the failure.
                        returnResult.AppendChild(subResult)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Server Property {0}. A save is not required.", Key))
                    ' An unchanged object that is not new reports success without touching the
                    ' engine.
                    returnResult.SetResponse(Response.ResponseStatus.Success, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess", String.Format("propertyname={0}", _propertyName))
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Server Property.", SystemSetting.CurrentLogin.AccountId))
                returnResult.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return returnResult
    End Function

    ''' <summary>
    ''' Shadows hides the base Delete only when the object is called through a ServerProperty
    ''' reference. A call through a base-class reference runs the base Delete alone.
    ''' </summary>
    Friend Shadows Function Delete() As Response.Result
        Dim returnResult As Response.Result = Nothing
        Dim subResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Server Property {0}.", Key))

        returnResult = MyBase.Delete()

        ' Attempt to Delete the ServerProperty only if no errors have occurred while deleting the HelmObject.
        If returnResult.Status = Response.ResponseStatus.Success Then
            ' Any exception from the engine becomes a Generic error result, and its stack trace is
            ' stored in AdvancedErrors.
            Try
                subResult = ServerPropertyEngine.Delete(Me)

                If subResult.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Server Property {0}.", Key))
                    returnResult.SetResponse(Response.ResponseStatus.Success, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess", String.Format("propertyname={0}", _propertyName))
                    ' IsDeleted is set only after the engine confirms the delete, so a failed
                    ' delete leaves the object marked as live.
                    IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete the Server Property {0}.", Key))
                    returnResult.SetResponse(Response.ResponseStatus.Error, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError", String.Format("propertyname={0}", _propertyName))
                    returnResult.AppendChild(subResult)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Server Property.", ex.Message))
                returnResult.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Server Property: {0}.", ex.StackTrace)
            End Try
        End If

        Return returnResult
    End Function

#End Region

End Class
