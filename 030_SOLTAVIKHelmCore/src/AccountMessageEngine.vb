' Moves account messages between callers and the database. One shared engine instance creates,
' loads, updates and deletes per-account copies of a Message through Helm4DB stored-procedure
' wrappers. Each database call opens its own SqlConnection from HelmData's connection string and
' closes it in a Finally block. Create turns a Message into a new AccountMessage and hands it to
' that object's Save, while Save here picks between an add and an update from the IsNew and
' IsDirty flags and clears them on success. Results report success with response number 2, SQL
' failures with 3, and other exceptions in Create with 1, with stack traces in AdvancedErrors.
#Region " Imports "

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text


#End Region

''' <summary>
''' The class cannot be inherited and its constructor is private, so other code reaches it only
''' through GetInstance.
''' </summary>
Friend NotInheritable Class AccountMessageEngine

#Region " Class Member Declarations "

    ''' <summary>
    ''' Stays Nothing until the first GetInstance call fills it; that same object is then returned
    ''' for every later call.
    ''' </summary>
    Private Shared _engine As AccountMessageEngine
    ''' <summary>
    ''' Passed as the class argument to every Log call so log entries can be traced to this engine.
    ''' </summary>
    Private Const ClassName As String = "AccountMessageEngine"

#End Region

#Region " Constructors / Destructors "

    '*******************************************************************************
    ' ACCOUNTMESSAGEENGINE.NEW
    '
    '
    '*******************************************************************************
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Public Methods "

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name: GetInstance
    '
    ' Purpose: Gets an instance of the AccountMessageEngine.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetInstance() As AccountMessageEngine
        ' The first call builds the instance and later calls skip construction, so the
        ' constructor's debug line is normally logged once.
        If (_engine Is Nothing) Then
            _engine = New AccountMessageEngine()
        End If
        Return _engine
    End Function

    '*******************************************************************************
    ' ACCOUNTMESSAGEENGINE.CREATE
    '
    ' Creates a new Message for an Account, returns an object reference.
    '*******************************************************************************
    Friend Function Create(ByRef MessageRef As Message, ByVal AccountId As Integer) As Result
        ' Stays Nothing until either the object's Save returns a Result or the Catch block builds
        ' a failure Result.
        Dim ret As Result = Nothing
        Dim AccountMessage As AccountMessage = Nothing
        Dim CurrentDateUTC As DateTime = DateTime.UtcNow
        ' Expiry travels as raw ticks. A Message with no ExpiryDateUTC keeps the VoidInteger value
        ' from Structures.VoidValue instead of a tick count.
        Dim ExpiryDateTicks As Long = Structures.VoidValue.VoidInteger

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Attempting to create a message for Account Id {0}.", AccountId))

        Try

            If (MessageRef.ExpiryDateUTC.HasValue) Then
                ExpiryDateTicks = MessageRef.ExpiryDateUTC.Value.Ticks
            End If

            ' By the argument order used in GetMessage, the False after the body is IsRead and the
            ' False after the expiry ticks is the sent flag. A new copy therefore starts unread
            ' and not sent, with creation and last-modified both equal to the single instant
            ' captured in CurrentDateUTC.
            AccountMessage = New AccountMessage(MessageRef.MessageId, AccountId, MessageRef.AuthorId, _
                MessageRef.Subject, MessageRef.Type, MessageRef.Priority, _
                MessageRef.MessageBody, False, ExpiryDateTicks, _
                False, CurrentDateUTC, CurrentDateUTC)
            ' IsNew is the flag this engine's Save tests first to choose AccountMessageAdd over
            ' AccountMessageUpdate.
            AccountMessage.IsNew = True
            ret = AccountMessage.Save()

            ' The outcome is only logged, and the Result from Save is returned unchanged on both
            ' branches.
            If ret.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Account Message (Identity: {0} for Account Id {1}).", AccountMessage.MessageId, AccountId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Account Message {0} for Account Id {1}.", MessageRef.MessageId, AccountId))
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create an Account Message.", ex.Message))

            ' Any exception type lands here, not only SqlException. It replaces whatever Save
            ' returned with a fresh failure Result numbered 1.
            ret = New Result
            ret.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ret.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Account Message: {0}.", ex.StackTrace)
        End Try

        Return ret
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name: GetMessage
    '
    ' Purpose: Loads a single Account Message from the database.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Function GetMessage(ByVal MessageId As Integer, ByVal AccountId As Integer, _
                                ByVal GetSentMessage As Boolean, ByRef AccountMessageRef As AccountMessage) As Result

        ' Created up front because a nonzero return code from AccountMessageGet returns this
        ' Result without any SetResponse call.
        Dim ret As New Result
        Dim cn As New SqlConnection
        Dim dataReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", "Attempting to retrieve an Account Message from the database.")

        ' Assigned outside the Try, so an exception while obtaining the connection string reaches
        ' the caller instead of becoming a failure Result.
        cn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", String.Format("Executing stored procedure AccountMessageGet with parameters (@MessageId: {0}, @AccountId: {1}, @SentMessage: {2}).", MessageId, AccountId, GetSentMessage))
            ' The wrapper fills dataReader by reference, and the reader is only read when the
            ' wrapper returns 0.
            Dim retCode As Integer = Helm4DB.AccountMessageGet(cn, MessageId, AccountId, GetSentMessage, dataReader)

            If retCode = 0 Then

                ' Only the first row is read. With no row, AccountMessageRef keeps whatever the
                ' caller passed in, yet the response below is still Success, so the caller has to
                ' check the reference itself.
                If (dataReader.Read()) Then
                    ' CreationDate and LastModifiedDate come back as Int64 tick counts and are
                    ' rebuilt as UTC DateTimes, matching the .Ticks values Save writes, while
                    ' ExpiryDate stays as raw ticks. The sent flag comes from the request, not a
                    ' column. A failed conversion here is not a SqlException, so it leaves the
                    ' method once Finally has run.
                    AccountMessageRef = New AccountMessage(CInt(dataReader("MessageId")), CInt(dataReader("AccountId")), CInt(dataReader("AuthorId")), _
                                               CStr(dataReader("Subject")), CType(dataReader("MessageType"), MessageTypeEnum), CType(dataReader("Priority"), MessagePriorityLevelEnum), _
                                               CStr(dataReader("MessageBody")), CBool(dataReader("IsRead")), CLng(dataReader("ExpiryDate")), _
                                               GetSentMessage, New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc))

                    ' The Dispose in Finally still runs whether or not a row was found.
                    dataReader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", "The stored procedure AccountMessageGet executed successfully.")
                ' Response number 2 marks success throughout this engine, and the detail string
                ' names the procedure that ran.
                ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessageGet")

            End If

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", "The stored procedure AccountMessageGet failed with the following exceptions...")
            ' Number 3 marks a database failure. Each SqlError in the exception is then logged on
            ' its own line before the stack trace is stored.
            ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessageGet")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next err

            ret.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Account Message: {0}", ex.StackTrace)
        Finally
            ' The reader is released before the connection. It is still Nothing if Open or the
            ' wrapper threw before assigning it.
            If Not dataReader Is Nothing Then
                dataReader.Dispose()
            End If
            ' Close and Dispose run only when the connection reached the Open state.
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
                cn.Dispose()
            End If
        End Try

        Return ret

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name: GetMessages
    '
    ' Purpose: Loads all of the messages for an account into the collection.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Function GetMessages(ByVal AccountId As Integer, ByVal GetSentMessages As Boolean, ByRef AccountMessagesRef As AccountMessageCollection) As Result

        ' Rows are appended to the collection the caller supplies, so it must already exist. Items
        ' it already holds are kept, and duplicates are not checked here.
        Dim ret As New Result
        Dim cn As New SqlConnection
        Dim AccountMessage As AccountMessage = Nothing
        Dim dataReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", "Attempting to retrieve Account Messages from the database.")

        cn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", String.Format("Executing stored procedure AccountMessagesGet with parameters (@AccountId: {0}, @SentMessages: {1}).", AccountId, GetSentMessages))
            ' As in GetMessage, dataReader is filled by reference and is only used when the return
            ' code is 0.
            Dim retCode As Integer = Helm4DB.AccountMessagesGet(cn, AccountId, GetSentMessages, dataReader)

            If retCode = 0 Then

                ' Each row becomes its own AccountMessage. With zero rows the collection is
                ' unchanged and the call still reports success.
                While (dataReader.Read())

                    ' Uses the same column mapping as GetMessage, with every item's sent flag
                    ' copied from GetSentMessages.
                    AccountMessage = New AccountMessage(CInt(dataReader("MessageId")), CInt(dataReader("AccountId")), CInt(dataReader("AuthorId")), _
                                               CStr(dataReader("Subject")), CType(dataReader("MessageType"), MessageTypeEnum), CType(dataReader("Priority"), MessagePriorityLevelEnum), _
                                               CStr(dataReader("MessageBody")), CBool(dataReader("IsRead")), CLng(dataReader("ExpiryDate")), _
                                               GetSentMessages, New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc))

                    AccountMessagesRef.Add(AccountMessage)
                End While

                dataReader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", "The stored procedure AccountMessagesGet executed successfully.")
                ' Success is set only after the loop has finished, so an exception during the
                ' mapping leaves items already added in the collection.
                ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessagesGet")

            End If

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", "The stored procedure AccountMessagesGet failed with the following exceptions...")
            ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessagesGet")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next err

            ret.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Account Messages: {0}", ex.StackTrace)
        Finally
            If Not dataReader Is Nothing Then
                dataReader.Dispose()
            End If
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
                cn.Dispose()
            End If
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' The flags choose the path: IsNew wins over IsDirty, and an object that is neither is not
    ''' written, so ret is returned without any SetResponse call. On success both flags are cleared,
    ''' so a repeated Save does nothing until the object is marked again.
    ''' </summary>
    Friend Function Save(ByRef AccountMessageRef As AccountMessage) As Result
        Dim ret As New Result
        Dim cn As New SqlConnection
        ' Builds the parameter text for the debug log only; the wrapper receives the values
        ' directly.
        Dim strParams As New System.Text.StringBuilder
        ' Filled by reference from the wrappers; nothing in this method reads it afterwards.
        Dim outRows As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Account Message data to the database.")

        If (AccountMessageRef.IsNew) Then
            ' We will be adding a new Account Message
            cn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                strParams.AppendFormat("(@MessageId: {0}, @AccountId: {1}, ", AccountMessageRef.MessageId, AccountMessageRef.AccountId)
                strParams.AppendFormat("@CreationDate: {0})", AccountMessageRef.CreationDateUTC.Ticks)
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure AccountMessageAdd with parameters {0}.", strParams.ToString()))
                ' Only MessageId, AccountId and the creation ticks go to this procedure; subject,
                ' body and the other object fields are not passed by this call.
                Dim retCode As Integer = Helm4DB.AccountMessageAdd(cn, AccountMessageRef.MessageId, AccountMessageRef.AccountId, AccountMessageRef.CreationDateUTC.Ticks, outRows)
                ' When the return code is nonzero, IsNew stays True, so a later Save attempts the
                ' add again.
                If retCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountMessageAdd executed successfully.")
                    ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessageAdd")

                    ' Set the data stamp
                    ret.SetString(AccountMessageRef.Key)
                    ' Reset the IsNew and IsDirty Flags
                    AccountMessageRef.IsNew = False
                    ' Clearing IsDirty as well means an object edited before its first save is not
                    ' then also sent through the update path.
                    AccountMessageRef.IsDirty = False
                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountMessageAdd failed with the following exceptions...")
                ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessageAdd")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next err

                ret.AdvancedErrors = String.Format("An exception occurred while attempting to add an Account Message: {0}", ex.StackTrace)
            Finally
                If (cn.State = ConnectionState.Open) Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

        ElseIf (AccountMessageRef.IsDirty) Then
            ' We will be updating an existing Account Message
            cn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                strParams.AppendFormat("(@MessageId: {0}, @AccountId: {1}, ", AccountMessageRef.MessageId, AccountMessageRef.AccountId)
                ' The update carries only IsRead and the last-modified ticks, so other property
                ' changes on the object are not persisted by this path.
                strParams.AppendFormat("@IsRead: {0}, @LastModifiedDate: {1})", AccountMessageRef.IsRead, AccountMessageRef.LastModifiedDateUTC.Ticks)
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure AccountMessageUpdate with parameters {0}.", strParams.ToString()))
                Dim retCode As Integer = Helm4DB.AccountMessageUpdate(cn, AccountMessageRef.MessageId, AccountMessageRef.AccountId, _
                    AccountMessageRef.IsRead, AccountMessageRef.LastModifiedDateUTC.Ticks, outRows)
                ' When the return code is nonzero, IsDirty stays True and a later Save retries the
                ' update.
                If retCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountMessageUpdate executed successfully.")
                    ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessageUpdate")

                    ' Set the data stamp
                    ret.SetString(AccountMessageRef.Key)
                    ' Reset the IsNew and IsDirty Flags
                    AccountMessageRef.IsNew = False
                    AccountMessageRef.IsDirty = False
                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountMessageUpdate failed with the following exceptions...")
                ' Uses the same numbering as the add path, so callers cannot tell an add failure
                ' from an update failure except by the procedure name in the detail string.
                ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessageUpdate")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next err

                ret.AdvancedErrors = String.Format("An exception occurred while attempting to update an Account Message: {0}", ex.StackTrace)
            Finally
                If (cn.State = ConnectionState.Open) Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

        End If

        ' Without an exception, the result depends on the return code and flags as described
        ' above.
        Return ret

    End Function

    ''' <summary>
    ''' Removes the row matched by MessageId together with AccountId. The object's IsNew and IsDirty
    ''' flags are left as they were, so the in-memory object still looks saved.
    ''' </summary>
    Friend Function Delete(ByRef AccountMessageRef As AccountMessage) As Result
        Dim ret As New Result
        Dim cn As New SqlConnection
        Dim outRows As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Account Message from the database.")

        cn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure AccountMessageDelete with parameters (@MessageId: {0}, @AccountId: {1}).", AccountMessageRef.MessageId, AccountMessageRef.AccountId))
            Dim retCode As Integer = Helm4DB.AccountMessageDelete(cn, AccountMessageRef.MessageId, AccountMessageRef.AccountId, outRows)
            If retCode = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure AccountMessageDelete executed successfully.")
                ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessageDelete")

                ' Places the object's Key in the Result, as Save does on success.
                ret.SetString(AccountMessageRef.Key)
            End If

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure AccountMessageDelete failed with the following exceptions...")
            ' Only SqlException is turned into this failure Result; any other exception reaches
            ' the caller once the connection is closed.
            ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountMessageDelete")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next err

            ret.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Account Message: {0}", ex.StackTrace)
        Finally
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
                cn.Dispose()
            End If
        End Try

        Return ret

    End Function

#End Region

End Class
