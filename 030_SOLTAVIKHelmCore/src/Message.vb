' Holds one message's data and enforces permissions on editing, saving and deleting it. The data
' comes from the creator or the database, and the author's account is loaded only when needed. The
' editable properties change a field only when the value differs and the current login holds
' UpdateMessage, and any accepted change marks the object dirty. Save and Delete first run the
' base class checks, then the permission check, and then hand the object to MessageEngine. Their
' outcome, including any child Result, is folded into one Result for the caller.
#Region " Imports "


Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

#End Region

''' <summary>
''' Holds one message's data, with permission-checked editing and persistence through MessageEngine.
''' </summary>
Public Class Message
    Inherits HelmDataObject

#Region " Private Constants "

    Private Const ClassName As String = "Message"

#End Region

#Region " Private Members "

    Private _messageId As Integer
    Private _authorId As Integer
    Private _subject As String
    Private _messageType As MessageTypeEnum
    Private _priority As MessagePriorityLevelEnum
    Private _messageText As String
    ''' <summary>
    ''' Stores the expiry as raw DateTime ticks in UTC. Structures.VoidValue.VoidInteger64 means
    ''' there is no expiry.
    ''' </summary>
    Private _expiryDateUTC As Long

    'Complex Classes
    Private _authorAccount As Account = Nothing

#End Region

#Region " Constructors "

    ''' <summary>
    ''' All state is supplied by the caller. A MessageId of -1 marks an object that has not been
    ''' stored yet.
    ''' </summary>
    Friend Sub New(ByVal MessageId As Integer, _
                   ByVal AuthorId As Integer, _
                   ByVal MessageSubject As String, _
                   ByVal MessageCategory As MessageTypeEnum, _
                   ByVal MessagePriority As MessagePriorityLevelEnum, _
                   ByVal MessageBody As String, _
                   ByVal ExpiryDate As Long, _
                   ByVal CreationDate As DateTime, _
                   ByVal LastModifiedDate As DateTime)

        ' The creation and last-modified dates are passed to HelmDataObject before any field here
        ' is set.
        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _messageId = MessageId
        _authorId = AuthorId
        _subject = MessageSubject
        _messageType = MessageCategory
        _priority = MessagePriority
        _messageText = MessageBody
        _expiryDateUTC = ExpiryDate

        'A new object will not have a valid ID.
        IsNew = (MessageId = -1)

    End Sub

#End Region

#Region " Public Properties "

    Public ReadOnly Property MessageId() As Integer
        Get
            Return _messageId
        End Get
    End Property

    Public ReadOnly Property AuthorId() As Integer
        Get
            Return _authorId
        End Get
    End Property

    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(ByVal value As String)
            ' The comparison is case-sensitive, so changing only the letter case counts as a
            ' change. If the permission check fails, the new value is dropped silently and nothing
            ' is reported.
            If ((String.Compare(value, _subject, False) <> 0) AndAlso _
                (PermissionEngine.GetInstance().CheckPermission("UpdateMessage"))) Then
                _subject = value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property Type() As MessageTypeEnum
        Get
            Return _messageType
        End Get
        Set(ByVal value As MessageTypeEnum)
            ' Permission is checked only after the value is known to differ, so assigning the
            ' current value never calls PermissionEngine.
            If ((value <> _messageType) AndAlso _
                (PermissionEngine.GetInstance().CheckPermission("UpdateMessage"))) Then
                _messageType = value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property Priority() As MessagePriorityLevelEnum
        Get
            Return _priority
        End Get
        Set(ByVal value As MessagePriorityLevelEnum)
            ' Follows the same rule as the other setters: a different value and the UpdateMessage
            ' permission are both required before the field changes and IsDirty is set.
            If ((value <> _priority) AndAlso _
                (PermissionEngine.GetInstance().CheckPermission("UpdateMessage"))) Then
                _priority = value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property MessageBody() As String
        Get
            Return _messageText
        End Get
        Set(ByVal value As String)
            ' Case-sensitive like Subject. Setting the same text leaves IsDirty unchanged.
            If ((String.Compare(value, _messageText, False) <> 0) AndAlso _
                (PermissionEngine.GetInstance().CheckPermission("UpdateMessage"))) Then
                _messageText = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when no expiry is stored. Otherwise the ticks are read as UTC; for example,
    ''' a stored value of 864000000000 is exactly one day after DateTime.MinValue.
    ''' </summary>
    Public ReadOnly Property ExpiryDateUTC() As DateTime?
        Get

            'Assume no expiry date.
            Dim dateTimeUTC As DateTime? = Nothing

            'Test for valid expiry date.
            If (_expiryDateUTC <> Structures.VoidValue.VoidInteger64) Then
                dateTimeUTC = New DateTime(_expiryDateUTC, DateTimeKind.Utc)
            End If

            Return dateTimeUTC

        End Get
    End Property

    ''' <summary>
    ''' Builds the same UTC value as ExpiryDateUTC and converts it with ToLocalTime, so the result
    ''' depends on the time zone of the machine running the code.
    ''' </summary>
    Public ReadOnly Property ExpiryDateLocal() As DateTime?
        Get

            'Assume no expiry date.
            Dim dateTimeLocal As DateTime? = Nothing

            'Test for valid expiry date.
            If (_expiryDateUTC <> Structures.VoidValue.VoidInteger64) Then
                Dim dateTimeUTC As New DateTime(_expiryDateUTC, DateTimeKind.Utc)
                dateTimeLocal = dateTimeUTC.ToLocalTime()
            End If

            Return dateTimeLocal

        End Get
    End Property

#End Region

#Region " Complex Public Properties "

    ''' <summary>
    ''' Loads the author's account on first access through AccountEngine and caches it. If the
    ''' lookup gives no account, the field stays Nothing and the lookup runs again on the next read.
    ''' </summary>
    Public ReadOnly Property Author() As Account
        Get
            If (_authorAccount Is Nothing) Then
                AccountEngine.GetInstance().GetAccount(_authorId, _authorAccount)
            End If
            Return _authorAccount
        End Get
    End Property

    ''' <summary>
    ''' The message id as text. MessageCollection relies on this key to find messages by id.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return [_messageId].ToString()
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The base Save must report status 0 before anything else runs. After that, the UpdateMessage
    ''' permission is required, and the data is written only when the object is new or dirty. If
    ''' nothing has changed, the call still reports success without touching the database.
    ''' </summary>
    Public Overrides Function Save() As Result

        Dim actionResult As Result = Nothing
        Dim detailsResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Message Id {0}.", _messageId))

        actionResult = MyBase.Save()

        If (actionResult.Status = 0) Then

            'Test for security permissions. ------------------------------------------
            If (PermissionEngine.GetInstance().CheckPermission("UpdateMessage") = True) Then

                'Test if changes exist.
                If (IsDirty = True OrElse IsNew = True) Then

                    Try

                        'Test for author id.
                        detailsResult = AccountEngine.GetInstance().GetAccount(_authorId, _authorAccount)
                        ' If the account lookup fails, the save is skipped, and the lookup's own
                        ' Result is passed on to the failure branch below.
                        If (detailsResult.Status = ResponseStatus.Success) Then

                            'If the account is nothing, reset the author id.
                            If (_authorAccount Is Nothing) Then
                                ' A missing author account is not treated as an error. The message
                                ' is saved with the void author id instead.
                                _authorId = Structures.VoidValue.VoidInteger
                            End If

                            'Update timestamp.
                            LastModifiedDateUTC = DateTime.UtcNow

                            'Save data.
                            detailsResult = MessageEngine.GetInstance().Save(Me)

                        End If

                        ' This result comes either from the failed account lookup or from
                        ' MessageEngine.Save. On success the integer in the result becomes the
                        ' message id, so a new message takes its stored id and its Key changes
                        ' with it.
                        If (detailsResult.Status = ResponseStatus.Success) Then

                            'Save identifier.
                            _messageId = detailsResult.GetInteger

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Mesasge Id {0}.", _messageId))
                            actionResult.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess")
                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Message Id {0}.", _messageId))
                            actionResult.SetResponse(ResponseStatus.Error, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageError")
                            ' The inner Result is attached as a child, so the caller can see why
                            ' the save failed.
                            actionResult.AppendChild(detailsResult)

                        End If

                    Catch ex As Exception

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Message.", ex.Message))
                        ' Any other exception, including one raised by the engines, is turned into
                        ' a generic error here; the exception does not propagate.
                        actionResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        actionResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Message: {0}.", ex.StackTrace)

                    End Try

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Message Id {0}. A save is not required.", _messageId))

                    'Set the success reply.
                    actionResult.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess")

                End If

            Else

                ' The account id of the current login is logged so that a refused save can be
                ' traced to the user who attempted it.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Message.", SystemSetting.CurrentLogin.AccountId))
                actionResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If
        End If

        'Return the result.
        Return actionResult

    End Function

    ''' <summary>
    ''' Uses a separate DeleteMessage permission and has no dirty check. The object is handed
    ''' straight to MessageEngine.Delete once the base Delete reports status 0.
    ''' </summary>
    Public Overrides Function Delete() As Result

        Dim actionResult As Result = Nothing
        Dim detailsResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Message Id {0}.", _messageId))

        actionResult = MyBase.Delete()

        If (actionResult.Status = 0) Then

            'Test for security permissions. ------------------------------------------
            If (PermissionEngine.GetInstance().CheckPermission("DeleteMessage") = True) Then

                'Delete message.
                Try

                    detailsResult = MessageEngine.GetInstance().Delete(Me)

                    If (detailsResult.Status = ResponseStatus.Success) Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Message Id: {0}.", _messageId))
                        ' IsDeleted is set only after the engine reports success. A failed or
                        ' thrown delete leaves the flag unchanged.
                        actionResult.SetResponse(ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess")

                        'Set the deleted flag on the object.
                        IsDeleted = True

                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Message Id: {0}.", _messageId))
                        ' The child Result from MessageEngine is attached below so the caller can
                        ' see the underlying cause.
                        actionResult.SetResponse(ResponseStatus.Error, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageError")
                        actionResult.AppendChild(detailsResult)

                    End If

                Catch ex As Exception

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete a Message.", ex.Message))
                    actionResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    actionResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Message: {0}", ex.StackTrace)

                End Try

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Message.", SystemSetting.CurrentLogin.AccountId))
                actionResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If
        End If

        'Return the result.
        Return actionResult

    End Function

#End Region

End Class
