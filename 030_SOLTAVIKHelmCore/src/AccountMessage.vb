' Represents a message as seen from one account, adding an account id, a read flag and a sent flag
' to the shared Message data. Save and Delete first run the inherited Message logic and continue
' to AccountMessageEngine only when that step succeeds. Either way they return a single Result
' carrying the outcome. The read-flag setter and both the save and delete paths consult the
' permission engine before changing anything. The key joins the base key with either the author id
' or the account id, depending on the sent flag.
Imports System
Imports System.Text

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Public NotInheritable Class AccountMessage : Inherits Message
    Private Const ClassName As String = "AccountMessage"

#Region " Attributes "
    Private _accountId As Integer
    Private _isRead As Boolean
    ''' <summary>
    ''' True for the sender's copy. It makes Key use the author id, and nothing here changes it
    ''' after construction.
    ''' </summary>
    Private _isSentMessage As Boolean
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Only code in this assembly can create instances. The shared fields go to the Message base
    ''' and the three account fields are stored here.
    ''' </summary>
    Friend Sub New(ByVal MessageId As Integer, ByVal AccountId As Integer, ByVal AuthorId As Integer, ByVal MessageSubject As String, ByVal MessageCategory As MessageTypeEnum, ByVal MessagePriority As MessagePriorityLevelEnum, ByVal MessageBody As String, ByVal Read As Boolean, ByVal ExpiryDate As Long, ByVal Sent As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        MyBase.New(MessageId, AuthorId, MessageSubject, MessageCategory, MessagePriority, MessageBody, ExpiryDate, CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _accountId = AccountId
        _isRead = Read
        _isSentMessage = Sent
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    Public Property IsRead() As Boolean
        Get
            Return _isRead
        End Get
        Set(ByVal Value As Boolean)
            ' A new value is taken only when it differs and the login holds UpdateMessage.
            ' Otherwise the set is silently ignored, so callers cannot tell a refused change from
            ' a no-op. Marking the base dirty is what lets a later Save reach the engine.
            If Value <> _isRead AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateMessage") Then
                _isRead = Value
                MyBase.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Built as the base key, a bar, then the author id for a sent message or the account id
    ''' otherwise. If the base key is "42" and the account is 7, the key is "42|7".
    ''' AccountMessageCollection.Contains searches with MessageId|AccountId, so for a sent message
    ''' that search matches on the author id.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Dim KeyBuilder As StringBuilder = New StringBuilder
            If _isSentMessage Then
                KeyBuilder.Append(MyBase.Key)
                KeyBuilder.Append("|")
                KeyBuilder.Append(MyBase.AuthorId.ToString)
            Else
                KeyBuilder.Append(MyBase.Key)
                KeyBuilder.Append("|")
                KeyBuilder.Append(_accountId.ToString)
            End If
            Return KeyBuilder.ToString
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Order matters: the inherited Save runs first, and if it fails, its Result is returned
    ''' untouched with nothing account-level saved. After that, the permission check, the
    ''' dirty-or-new check and the engine call each overwrite the response in that same Result. The
    ''' caller therefore sees the status of the last step reached.
    ''' </summary>
    Public Overrides Function Save() As Result
        Dim MessageResult As Result = Nothing
        Dim AccountMessageResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Account Message Id {0}.", MyBase.MessageId))

        MessageResult = MyBase.Save()
        If MessageResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("UpdateMessage") Then
                ' An unchanged message that is already stored is reported as saved without calling
                ' the engine.
                If MyBase.IsDirty OrElse MyBase.IsNew Then
                    Try
                        ' The timestamp is set before the engine call so the engine receives the
                        ' new modification time. It stays on the object even if the save then
                        ' fails.
                        MyBase.LastModifiedDateUTC = DateTime.UtcNow
                        AccountMessageResult = AccountMessageEngine.GetInstance.Save(Me)
                        If AccountMessageResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Account Message {0}.", Me.Key))
                            MessageResult.SetResponse(ResponseStatus.Success, LanguageCode.ACCOUNT_MESSAGE_SAVE_SUCCESS, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Account Message {0}.", Me.Key))
                            MessageResult.SetResponse(ResponseStatus.Failure, LanguageCode.ACCOUNT_MESSAGE_SAVE_FAILURE, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                            ' The engine's own Result is kept as a child so its details are not
                            ' lost under the generic failure response.
                            MessageResult.AppendChild(AccountMessageResult)
                        End If
                    Catch SaveEx As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Account Message.", SaveEx.Message))
                        MessageResult.SetResponse(ResponseStatus.Failure, LanguageCode.GENERAL_EXCEPTION_MESSAGE, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' The stack trace goes into AdvancedErrors, while the exception message
                        ' goes only to the log.
                        MessageResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Account Message: {0}.", SaveEx.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Account Message {0}. A save is not required.", Me.Key))
                    MessageResult.SetResponse(ResponseStatus.Success, LanguageCode.ACCOUNT_MESSAGE_SAVE_SUCCESS, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                End If
            Else
                ' A refused save reports SecurityError with the general exception text and leaves
                ' the object's state as it was.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Account Message.", SystemSetting.CurrentLogin.AccountId))
                MessageResult.SetResponse(ResponseStatus.Failure, LanguageCode.GENERAL_EXCEPTION_MESSAGE, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return MessageResult
    End Function

    ''' <summary>
    ''' Follows the same layering as Save, but checks the DeleteMessage permission. The inherited
    ''' Delete runs first and its success gates the account-level delete. There is no dirty check,
    ''' so every permitted call reaches the engine.
    ''' </summary>
    Public Overrides Function Delete() As Result
        Dim MessageResult As Result = Nothing
        Dim AccountMessageResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Account Message Id {0}.", MyBase.MessageId))

        MessageResult = MyBase.Delete()
        If MessageResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("DeleteMessage") Then
                Try
                    AccountMessageResult = AccountMessageEngine.GetInstance.Delete(Me)
                    If AccountMessageResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Account Message {0}.", Me.Key))
                        MessageResult.SetResponse(ResponseStatus.Success, LanguageCode.ACCOUNT_MESSAGE_DELETE_SUCCESS, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                        ' IsDeleted is set only after the engine reports success, so a failed or
                        ' thrown delete leaves the flag as it was.
                        MyBase.IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Account Message Id {0}.", MessageId))
                        MessageResult.SetResponse(ResponseStatus.Failure, LanguageCode.ACCOUNT_MESSAGE_DELETE_FAILURE, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                        MessageResult.AppendChild(AccountMessageResult)
                    End If
                Catch DeleteEx As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Account Message.", DeleteEx.Message))
                    MessageResult.SetResponse(ResponseStatus.Failure, LanguageCode.GENERAL_EXCEPTION_MESSAGE, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    MessageResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Account Message: {0}.", DeleteEx.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete an Account Message.", SystemSetting.CurrentLogin.AccountId))
                MessageResult.SetResponse(ResponseStatus.Failure, LanguageCode.GENERAL_EXCEPTION_MESSAGE, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return MessageResult
    End Function
#End Region

End Class
