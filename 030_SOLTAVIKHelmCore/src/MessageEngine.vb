' Loads, lists, saves and deletes Message records through stored procedures called via Helm4DB,
' and builds Message objects from the returned rows. A single shared MessageEngine returned by
' GetInstance serves every call. Each database method opens its own SqlConnection from HelmData's
' connection string, runs one procedure, then closes and disposes the connection in a Finally
' block. Every method reports its outcome through a Result object rather than by throwing. Dates
' are stored as tick counts and rebuilt as UTC DateTime values on read. Create builds a new
' Message and hands persistence to the Message's own Save.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data

''' <summary>
''' The Message Engine provides the core processing logic for a Message.
''' </summary>
''' <remarks>
''' It implements the following design patterns: singleton.
''' </remarks>
Friend NotInheritable Class MessageEngine

#Region "Private Member Variables"
    ''' <summary>
    ''' Holds the single shared instance; it stays Nothing until the first GetInstance call creates
    ''' it.
    ''' </summary>
    Private Shared _engine As MessageEngine
    ''' <summary>
    ''' Passed as the class argument to every Log call so that entries from this engine can be
    ''' filtered together.
    ''' </summary>
    Private Const ClassName As String = "MessageEngine"
#End Region

#Region "Constructors"
    ' Prevents the class from being instantiated by consumers.
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region "Class Factory"
    ''' <summary>
    ''' Returns a reference to a MessageEngine object.
    ''' </summary>
    ''' <returns>A reference to a MessageEngine object.</returns>
    Friend Shared Function GetInstance() As MessageEngine
        ' Creates the engine lazily on first use, so every later call returns the same object; the
        ' private constructor means this is the only way to get an instance.
        If _engine Is Nothing Then _engine = New MessageEngine()
        Return _engine
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' Creates a Mesage object.
    ''' </summary>
    ''' <param name="AuthorId">The id of the Message author.</param>
    ''' <returns>Success or failure.</returns>
    Friend Function Create(ByVal AuthorId As Integer, _
                           ByVal Subject As String, _
                           ByVal NotificationMessageType As MessageTypeEnum, _
                           ByVal MessagePriority As MessagePriorityLevelEnum, _
                           ByVal MessageBody As String, _
                           ByVal ExpiryDate As Long, _
                           ByRef MessageRef As Message) As Result
        Dim Result As Result = Nothing
        ' Read once so that the creation and last-modified timestamps of the new Message are
        ' identical.
        Dim CurrentDateTime As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Message.")
        Try
            ' Uses -1 as the id of an object that has not been saved yet; the real id comes from
            ' the database insert. MessageRef is assigned before Save runs, so the caller holds
            ' the object even if saving fails.
            MessageRef = New Message(-1, _
                                     AuthorId, _
                                     Subject, _
                                     NotificationMessageType, _
                                     MessagePriority, _
                                     MessageBody, _
                                     ExpiryDate, _
                                     CurrentDateTime, _
                                     CurrentDateTime)
            ' Takes the Result returned by the Message's own Save as this method's result, so its
            ' status and codes come from the save path.
            Result = MessageRef.Save
            If Result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                          String.Format("Successfully created Message Id {0}, Subject: {1}.", MessageRef.MessageId, MessageRef.Subject))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                          String.Format("Failed to create Message Subject {0}.", Subject))
            End If
        Catch ex As Exception
            ' Catches any exception, including ones raised by the Message constructor or by Save.
            ' It replaces Result with a fresh failed response, so the caller never sees the
            ' exception itself.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                      String.Format("The exception {0} occurred while attempting to create a Message.", ex.Message))
            Result = New Result
            Result.SetResponse(ResponseStatus.Failed, _
                               1, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic")
            ' The stack trace, not the exception message, goes into AdvancedErrors; the message
            ' text only reaches the log.
            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Message: {0}.", ex.StackTrace)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Gets Message data from the database.
    ''' </summary>
    ''' <param name="MessageId">The unique id of the Message.</param>
    ''' <param name="MessageRef">A reference of a Message object.</param>
    ''' <returns>Success or failure.</returns>
    Friend Function GetMessage(ByVal MessageId As Integer, _
                               ByRef MessageRef As Message) As Result
        ' The Result starts empty and only gets a response in the success branch or the
        ' SqlException handler.
        Dim Result As Result = New Result
        Dim Connection As New SqlConnection
        Dim Reader As IDataReader = Nothing
        Dim RetVal, MessageId_Ord, AuthorId_Ord, Subject_Ord, MessageType_Ord, Priority_Ord, MessageBody_Ord, ExpiryDate_Ord, CreationDate_Ord, LastModifiedDate_Ord As Integer
        Dim Subject As String
        Dim NotificationMessageType As Byte
        Dim Priority As Byte
        Dim MessageBody As String
        Dim ExpiryDate As Long
        Dim CreationDateUTC As DateTime
        Dim LastModifiedDateUTC As DateTime
        Dim SqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", "Attempting to retrieve a Message from the database.")

        ' The connection string is set outside the Try, so an exception from HelmData propagates
        ' to the caller before any connection is opened.
        Connection.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", _
                      String.Format("Executing stored procedure MessageGet with parameters (@MessageId: {0}).", MessageId))
            ' The procedure returns a status code and hands back an open reader through the ByRef
            ' argument. Reader stays Nothing if the call throws, which the Finally block checks
            ' for.
            RetVal = Helm4DB.MessageGet(Connection, MessageId, Reader)
            ' Only a return value of 0 is handled. Any other value leaves Result as it was
            ' constructed, with no response set, and MessageRef unchanged.
            Select Case RetVal
                Case 0
                    ' Reads at most one row. If the procedure returns no row, MessageRef keeps
                    ' whatever the caller passed in, yet the result below is still set to success.
                    ' The Result alone therefore cannot tell a caller whether the message exists.
                    If (Reader.Read) Then
                        ' Looks columns up by name rather than by position, so the procedure's
                        ' column order can change without breaking this mapping.
                        MessageId_Ord = Reader.GetOrdinal("MessageId")
                        AuthorId_Ord = Reader.GetOrdinal("AuthorId")
                        Subject_Ord = Reader.GetOrdinal("Subject")
                        MessageType_Ord = Reader.GetOrdinal("MessageType")
                        Priority_Ord = Reader.GetOrdinal("Priority")
                        MessageBody_Ord = Reader.GetOrdinal("MessageBody")
                        ExpiryDate_Ord = Reader.GetOrdinal("ExpiryDate")
                        CreationDate_Ord = Reader.GetOrdinal("CreationDate")
                        LastModifiedDate_Ord = Reader.GetOrdinal("LastModifiedDate")
                        Subject = CStr(Reader.Item(Subject_Ord))
                        ' MessageType and Priority are stored as bytes and cast to their enums.
                        ' CType does not check the value, so a byte with no matching enum member
                        ' is kept as that raw number.
                        NotificationMessageType = CByte(Reader.Item(MessageType_Ord))
                        Priority = CByte(Reader.Item(Priority_Ord))
                        MessageBody = CStr(Reader.Item(MessageBody_Ord))
                        ExpiryDate = CLng(Reader.Item(ExpiryDate_Ord))
                        ' Dates are stored as tick counts and rebuilt with Kind set to Utc. For
                        ' example, 864000000000 ticks is exactly one day after DateTime.MinValue,
                        ' giving 2 January 0001 00:00 UTC.
                        CreationDateUTC = New DateTime(CLng(Reader.Item(CreationDate_Ord)), DateTimeKind.Utc)
                        LastModifiedDateUTC = New DateTime(CLng(Reader.Item(LastModifiedDate_Ord)), DateTimeKind.Utc)
                        ' Replaces the caller's reference with a new Message built from the row.
                        ' Unlike Create, this uses the database id and the stored timestamps.
                        MessageRef = New Message(CInt(Reader.Item(MessageId_Ord)), _
                                                      CInt(Reader.Item(AuthorId_Ord)), _
                                                      Subject, _
                                                      CType(NotificationMessageType, MessageTypeEnum), _
                                                      CType(Priority, MessagePriorityLevelEnum), _
                                                      MessageBody, _
                                                      ExpiryDate, _
                                                      CreationDateUTC, _
                                                      LastModifiedDateUTC)
                        ' Closing here releases the reader before the success log is written. The
                        ' Finally block still disposes it in every case.
                        Reader.Close()
                    End If
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", _
                              "The stored procedure MessageGet executed successfully.")
                    Result.SetResponse(ResponseStatus.Success, _
                                       2, _
                                       "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                       "Generic", _
                                       "storedprocedurename=MessageGet")
            End Select
        Catch ex As SqlException
            ' Only SqlException is caught. Other exceptions, such as an invalid cast from an
            ' unexpected column value, leave the method uncaught, though the Finally block still
            ' releases the reader and connection.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", _
                      "The stored procedure MessageGet failed with the following exceptions...")
            Result.SetResponse(ResponseStatus.Failed, _
                               3, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=MessageGet")
            ' Logs each SQL error separately, because one SqlException can carry several errors
            ' from the server.
            For Each SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessage", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Message (Message Id: {0}): {1}", MessageId, ex.StackTrace)
        Finally
            ' Disposes the reader before closing the connection it reads from.
            If Not Reader Is Nothing Then Reader.Dispose()
            ' Close and Dispose run only when the connection reached the Open state. If Open
            ' itself threw, neither call is made here.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Gets Message data from the database.
    ''' </summary>
    ''' <param name="MessagesRef">A reference to a MessageCollection object.</param>
    ''' <returns>Success or failure.</returns>
    Friend Function GetMessages(ByVal AuthorId As Integer, _
                                ByRef MessagesRef As MessageCollection) As Result
        ' Uses the same Result pattern as GetMessage: the response is set only on a zero return
        ' code or on a SqlException.
        Dim Result As Result = New Result
        Dim Connection As New SqlConnection
        Dim Message As Message = Nothing
        Dim Reader As IDataReader = Nothing
        Dim RetVal, MessageId_Ord, AuthorId_Ord, Subject_Ord, MessageType_Ord, Priority_Ord, MessageBody_Ord, ExpiryDate_Ord, CreationDate_Ord, LastModifiedDate_Ord As Integer
        Dim MessageId As Integer
        Dim Subject As String
        Dim NotificationMessageType As Byte
        Dim Priority As Byte
        Dim MessageBody As String
        Dim ExpiryDate As Long
        Dim CreationDateUTC As DateTime
        Dim LastModifiedDateUTC As DateTime
        Dim SqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", "Attempting to retrieve Messages from the database.")

        ' Get the Message data.
        Connection.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", _
                      String.Format("Executing stored procedure MessagesGet with parameters (@AuthorId: {0}).", AuthorId))
            ' Fetches every message for the given author through a single reader.
            RetVal = Helm4DB.MessagesGet(Connection, AuthorId, Reader)
            ' With a nonzero return code, no rows are read and Result is returned without a
            ' response, just as in GetMessage.
            If RetVal = 0 Then
                ' Builds one Message per row. An author with no messages gives a success result
                ' and adds nothing.
                While Reader.Read
                    ' The ordinals are looked up again for every row. They do not change within
                    ' one result set, so each lookup gives the same positions.
                    MessageId_Ord = Reader.GetOrdinal("MessageId")
                    AuthorId_Ord = Reader.GetOrdinal("AuthorId")
                    Subject_Ord = Reader.GetOrdinal("Subject")
                    MessageType_Ord = Reader.GetOrdinal("MessageType")
                    Priority_Ord = Reader.GetOrdinal("Priority")
                    MessageBody_Ord = Reader.GetOrdinal("MessageBody")
                    ExpiryDate_Ord = Reader.GetOrdinal("ExpiryDate")
                    CreationDate_Ord = Reader.GetOrdinal("CreationDate")
                    LastModifiedDate_Ord = Reader.GetOrdinal("LastModifiedDate")
                    MessageId = CInt(Reader.Item(MessageId_Ord))
                    Subject = CStr(Reader.Item(Subject_Ord))
                    NotificationMessageType = CByte(Reader.Item(MessageType_Ord))
                    Priority = CByte(Reader.Item(Priority_Ord))
                    MessageBody = CStr(Reader.Item(MessageBody_Ord))
                    ExpiryDate = CLng(Reader.Item(ExpiryDate_Ord))
                    CreationDateUTC = New DateTime(CLng(Reader.Item(CreationDate_Ord)), DateTimeKind.Utc)
                    LastModifiedDateUTC = New DateTime(CLng(Reader.Item(LastModifiedDate_Ord)), DateTimeKind.Utc)
                    ' Each row's Message carries the database id and the UTC timestamps rebuilt
                    ' from ticks, in the same way as GetMessage.
                    Message = New Message(MessageId, _
                                          CInt(Reader.Item(AuthorId_Ord)), _
                                          Subject, _
                                          CType(NotificationMessageType, MessageTypeEnum), _
                                          CType(Priority, MessagePriorityLevelEnum), _
                                          MessageBody, _
                                          ExpiryDate, _
                                          CreationDateUTC, _
                                          LastModifiedDateUTC)
                    ' Appends to the caller's collection without clearing it first. MessagesRef
                    ' must already exist, and messages from an earlier call remain in it.
                    MessagesRef.Add(Message)
                End While
                ' Closes the reader once all rows are consumed. The Finally block disposes it as
                ' well.
                Reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", "The stored procedure MessagesGet executed successfully.")
                Result.SetResponse(ResponseStatus.Success, _
                                   2, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=MessagesGet")
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", "The stored procedure MessagesGet failed with the following exceptions...")
            Result.SetResponse(ResponseStatus.Failed, _
                               3, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=MessagesGet")
            For Each SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessages", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Messages for Author Id: {0}): {1}", AuthorId, ex.StackTrace)
        Finally
            If Not Reader Is Nothing Then Reader.Dispose()
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Saves Message data to the database.
    ''' </summary>
    ''' <param name="MessageRef">A reference to a Message object.</param>
    ''' <returns>Success or failure.</returns>
    Friend Function Save(ByRef MessageRef As Message) As Result
        Dim Result As Result = New Result
        Dim Connection As New SqlConnection
        ' Starts with Structures.VoidValue.VoidInteger64. This value is passed as the expiry
        ' whenever the Message has no ExpiryDateUTC; otherwise it is replaced by the expiry's tick
        ' count.
        Dim TVarLong As Long = Structures.VoidValue.VoidInteger64
        Dim InsertedId, RowsAffected As Integer
        Dim SqlError As SqlError
        Dim StringBuilder As New StringBuilder
        Dim RetVal As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Message data to the database.")
        ' A new Message is inserted. An existing one is updated only if IsDirty is set. A Message
        ' that is neither new nor dirty causes no database call and returns an empty Result.
        If MessageRef.IsNew Then
            If MessageRef.ExpiryDateUTC.HasValue Then TVarLong = MessageRef.ExpiryDateUTC.Value.Ticks
            Connection.ConnectionString = HelmData.GetInstance.GetConnStr
            Try
                ' This text is built only for the debug log. It includes the full subject and
                ' body, so long bodies produce long log entries.
                StringBuilder.AppendFormat("(@AuthorId: {0}, @Subject: {1}, ", MessageRef.AuthorId, MessageRef.Subject)
                StringBuilder.AppendFormat("@MessageType: {0}, @Priority: {1}, ", MessageRef.Type, MessageRef.Priority)
                StringBuilder.AppendFormat("@MessageBody: {0}, @ExpiryDate: {1}, ", MessageRef.MessageBody, TVarLong)
                StringBuilder.AppendFormat("@CreationDate: {0})", MessageRef.CreationDateUTC.Ticks)
                Connection.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure MessageAdd with parameters {0}.", StringBuilder.ToString))
                ' Enum values are sent as bytes, and dates as ticks, matching how GetMessage reads
                ' them back. The procedure returns the new row's id through InsertedId.
                RetVal = Helm4DB.MessageAdd(Connection, MessageRef.AuthorId, _
                                                             MessageRef.Subject, _
                                                             CType(MessageRef.Type, Byte), _
                                                             CType(MessageRef.Priority, Byte), _
                                                             MessageRef.MessageBody, _
                                                             TVarLong, _
                                                             MessageRef.CreationDateUTC.Ticks, _
                                                             InsertedId, _
                                                             RowsAffected)
                If (RetVal = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure MessageAdd executed successfully.")
                    Result.SetResponse(ResponseStatus.Success, _
                                       2, _
                                       "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                       "Generic", _
                                       "storedprocedurename=MessageAdd")
                    ' The new id reaches the caller through the Result. This method does not write
                    ' it back into MessageRef.
                    Result.SetInteger(InsertedId)
                    ' The flags are cleared only when the object's runtime type is exactly
                    ' Message. An instance of a derived type keeps IsNew and IsDirty set after a
                    ' successful save.
                    If MessageRef.GetType Is GetType(Message) Then
                        MessageRef.IsNew = False
                        MessageRef.IsDirty = False
                    End If
                End If
            Catch ex As SqlException
                ' A failure leaves IsNew and IsDirty unchanged, so a later Save tries the insert
                ' again.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure MessageAdd failed with the following exceptions...")
                Result.SetResponse(ResponseStatus.Failed, _
                                   3, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=MessageAdd")
                For Each SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
                Next
                Result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Message: {0}", ex.StackTrace)
            Finally
                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                    Connection.Dispose()
                End If
            End Try
        Else
            ' Only dirty existing messages reach the database. AuthorId and CreationDateUTC are
            ' not sent on update, so those stored values stay as they are.
            If MessageRef.IsDirty Then
                If MessageRef.ExpiryDateUTC.HasValue Then TVarLong = MessageRef.ExpiryDateUTC.Value.Ticks
                Connection.ConnectionString = HelmData.GetInstance.GetConnStr
                Try
                    ' The update identifies the row by MessageId. The creation time is not
                    ' included, because only the last-modified time is written.
                    StringBuilder.AppendFormat("(@MessageId: {0}, @Subject: {1}, ", MessageRef.MessageId, MessageRef.Subject)
                    StringBuilder.AppendFormat("@MessageType: {0}, @Priority: {1}, ", MessageRef.Type, MessageRef.Priority)
                    StringBuilder.AppendFormat("@MessageBody: {0}, @ExpiryDate: {1}, ", MessageRef.MessageBody, TVarLong)
                    StringBuilder.AppendFormat("@LastModifiedDate: {0})", MessageRef.LastModifiedDateUTC.Ticks)
                    Connection.Open()
                    ' Sends the LastModifiedDateUTC the object already holds. This method does not
                    ' refresh the timestamp, so the caller must set it before saving.
                    RetVal = Helm4DB.MessageUpdate(Connection, _
                                                   MessageRef.MessageId, _
                                                   MessageRef.Subject, _
                                                   CType(MessageRef.Type, Byte), _
                                                   CType(MessageRef.Priority, Byte), _
                                                   MessageRef.MessageBody, _
                                                   TVarLong, _
                                                   MessageRef.LastModifiedDateUTC.Ticks, _
                                                   RowsAffected)
                    If (RetVal = 0) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure MessageUpdate executed successfully.")
                        Result.SetResponse(ResponseStatus.Success, _
                                           2, _
                                           "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                           "Generic", _
                                           "storedprocedurename=MessageUpdate")
                        ' On update the Result carries the existing MessageId, so the insert and
                        ' update paths both return the row id through SetInteger.
                        Result.SetInteger(MessageRef.MessageId)
                        If MessageRef.GetType Is GetType(Message) Then
                            MessageRef.IsNew = False
                            MessageRef.IsDirty = False
                        End If
                    End If
                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure MessageUpdate failed with the following exceptions...")
                    ' Follows the same failure pattern as the insert branch: a failed response,
                    ' one log line per SQL error, and the stack trace in AdvancedErrors.
                    Result.SetResponse(ResponseStatus.Failed, _
                                       3, _
                                       "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                       "Generic", _
                                       "storedprocedurename=MessageUpdate")
                    For Each SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                  String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
                    Next
                    Result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Message: {0}", ex.StackTrace)
                Finally
                    If Connection.State = ConnectionState.Open Then
                        Connection.Close()
                        Connection.Dispose()
                    End If
                End Try
            End If
        End If

        ' Reached by all branches, including the no-op case where the Result was never given a
        ' response.
        Return Result
    End Function

    ''' <summary>
    ''' Deletes a Message from the database.
    ''' </summary>
    ''' <param name="MessageRef">The reference to the Message to delete.</param>
    ''' <returns>Success or failure.</returns>
    Friend Function Delete(ByRef MessageRef As Message) As Result
        Dim Result As Result = New Result
        Dim Connection As New SqlConnection
        Dim RowsAffected As Integer
        Dim SqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Message from the database.")

        ' As in the other methods, a fresh connection is used for this one call and is released in
        ' the Finally block.
        Connection.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                      String.Format("Executing stored procedure MessageDelete with parameters (@MessageId: {0}).", MessageRef.MessageId))
            ' Success depends only on the procedure's return code. RowsAffected is filled but not
            ' checked, so deleting an id that no longer exists still counts as success if the
            ' procedure returns 0.
            If Helm4DB.MessageDelete(Connection, MessageRef.MessageId, RowsAffected) = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                          "The stored procedure MessageDelete executed successfully.")
                Result.SetResponse(ResponseStatus.Success, _
                                   2, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=MessageDelete")
                ' Returns the deleted id through the Result. The Message object itself is left
                ' unchanged, including its IsNew and IsDirty flags.
                Result.SetInteger(MessageRef.MessageId)
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure MessageDelete failed with the following exceptions...")
            Result.SetResponse(ResponseStatus.Failed, _
                               3, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=MessageDelete")
            For Each SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            ' As in the other handlers, only the stack trace goes into AdvancedErrors, while each
            ' SQL error's procedure, number and message are logged above.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Message: {0}", ex.StackTrace)
        Finally
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        Return Result
    End Function
#End Region

End Class
