' Caches AccountMessage objects for lookup by message and account, and saves them as a batch. The
' indexer checks the cache first. On a miss it loads the message through AccountMessageEngine and
' adds it, so later lookups with the same ids are answered from the list. Save runs each message's
' own Save and gathers the results into one tree.
Imports System

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Public NotInheritable Class AccountMessageCollection : Inherits HelmObjectList(Of AccountMessage)
    Private Const ClassName As String = "AccountMessageCollection"

#Region " Constructors "
    Public Sub New()
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region " Properties "
    Default Public ReadOnly Property Entry(ByVal Index As Integer) As AccountMessage
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the message is neither cached nor loadable, including when an exception
    ''' is caught and logged here. Only a successful load that yields an object is added to the
    ''' list. GetSentMessage affects only the engine fetch, not the cache lookup.
    ''' </summary>
    Default Friend ReadOnly Property Entry(ByVal MessageId As Integer, ByVal AccountId As Integer, ByVal GetSentMessage As Boolean) As AccountMessage
        Get
            Dim AccountMessageObj As AccountMessage = Nothing
            Dim AccountMessageResult As Result = Nothing

            Try
                If Not Contains(MessageId, AccountId, AccountMessageObj) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Account Message Id {0} is not in the collection. Attempting to retrieve the Message from the database.", MessageId))

                    AccountMessageResult = AccountMessageEngine.GetInstance.GetMessage(MessageId, AccountId, GetSentMessage, AccountMessageObj)
                    If AccountMessageResult.Status = ResponseStatus.Success AndAlso AccountMessageObj IsNot Nothing Then
                        MyBase.Add(AccountMessageObj)
                    End If
                End If
            Catch GetAccountSettingEx As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Account Message Id {1} from the collection.", GetAccountSettingEx.Message, MessageId))
            End Try

            Return AccountMessageObj
        End Get
    End Property
#End Region

#Region " Methods "
    Friend Overloads Function Contains(ByVal MessageId As Integer, ByVal AccountId As Integer, ByRef AccountMessageRef As AccountMessage) As Boolean
        ' The cache key is MessageId|AccountId, so message 42 for account 7 is looked up as
        ' "42|7".
        Return MyBase.Contains(MessageId & "|" & AccountId, AccountMessageRef)
    End Function

    ''' <summary>
    ''' An empty collection yields a new success Result. Otherwise the first message's Result
    ''' becomes the parent and each later one is appended as its child. With results A, B and C, the
    ''' caller gets A holding B and C, so the top-level status is the first message's.
    ''' </summary>
    Public Function Save() As Result
        Dim SaveResult As Result = Nothing
        If MyBase.Count = 0 Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "There are no Account Messages to Save.")
            SaveResult = New Result
            SaveResult.SetResponse(ResponseStatus.Success, LanguageCode.ACCOUNT_MESSAGES_SAVE_SUCCESS, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
        Else
            For Each Message As AccountMessage In Me
                If SaveResult Is Nothing Then
                    SaveResult = Message.Save
                Else
                    SaveResult.AppendChild(Message.Save)
                End If
            Next
        End If

        Return SaveResult
    End Function
#End Region

End Class
