' Creates, reads, updates and deletes account notes by calling the stored procedures that Helm4DB
' wraps, and turns each outcome into a Result with a status, a code and, on failure, stack-trace
' detail in AdvancedErrors. Callers get the one shared engine through GetInstance. Create builds
' an unsaved AccountNote and passes back whatever the note's own Save returns, while Save here
' decides between insert and update from the note's IsNew and IsDirty flags. Each database method
' opens its own SqlConnection from HelmData's connection string and closes it in a Finally block.
' Notes read back by GetAccountNote and GetAccountNotes are rebuilt from the columns of a data
' reader.
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Text
Imports System.Data.SqlClient

''' <summary>
''' Holds no per-call state, so a single shared instance can serve every caller; NotInheritable
''' together with the private constructor leaves GetInstance as the only way to obtain it.
''' </summary>
Friend NotInheritable Class AccountNoteEngine

#Region "Class Level Declarations"

    ''' <summary>
    ''' Shared cache for the single engine; it stays Nothing until the first GetInstance call fills
    ''' it.
    ''' </summary>
    Private Shared _engine As AccountNoteEngine

    ''' <summary>
    ''' Passed as the class argument of every Log call, so each log entry from this engine carries
    ''' the same source name.
    ''' </summary>
    Private Const ClassName As String = "AccountNoteEngine"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Private, so callers must go through GetInstance; the debug line is written once for each
    ''' instance actually created.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "GetInstance"

    ''' <summary>
    ''' Lazily creates the engine on the first call and returns the same cached object on every
    ''' later call.
    ''' </summary>
    Friend Shared Function GetInstance() As AccountNoteEngine
        If (_engine Is Nothing) Then
            _engine = New AccountNoteEngine
        End If

        Return _engine
    End Function

#End Region

#Region "Create"

    ''' <summary>Creates a Account Note.</summary>
    ''' <param name="AccountId">The id of a account.</param>
    ''' <param name="NoteBody">The message of the note.</param>
    ''' <param name="NotificationDate">The date that an owner/owners of the note should be notified.</param>
    ''' <param name="ExpiryDate">The date that the note will expire.</param>
    ''' <param name="PageId">The page id the note is related to.</param>
    ''' <param name="UrlParameters">The url parameters of the page the note belongs to.</param>
    ''' <param name="AccountNoteRef">The newly create account note.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks>Trace and Error messages are logged.</remarks>
    Friend Function Create(ByVal AccountId As Integer, ByVal NoteBody As String, _
  ByVal NotificationDate As Long, ByVal ExpiryDate As Long, ByVal PageId As String, _
    ByVal UrlParameters As String, ByRef AccountNoteRef As AccountNote) As Result
        ' Stays Nothing until either the note's Save returns or the Catch block builds an error
        ' Result, so one of those two paths always sets it before the Return.
        Dim currentResult As Result = Nothing
        ' Read once so that the creation date and the last-modified date of the new note hold
        ' exactly the same instant.
        Dim currentTimeUTC As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Account Note.")

        ' Check if the NotificationDate or ExpiryDate value is the default value and change it so we don't allow zeros.
        If NotificationDate = 0 Then NotificationDate = Structures.VoidValue.VoidInteger64
        If ExpiryDate = 0 Then ExpiryDate = Structures.VoidValue.VoidInteger64

        ' Unlike the database methods below, this Try catches every Exception type, so a failure
        ' from the note's constructor or its Save comes back as an error Result instead of
        ' propagating.
        Try
            ' Create the account note object.
            AccountNoteRef = New AccountNote(-1, AccountId, NoteBody, NotificationDate, _
                ExpiryDate, PageId, UrlParameters, currentTimeUTC, currentTimeUTC)

            ' The id of -1 and the stamps built above are set here; the Result from the note's own
            ' Save is returned to the caller unchanged, success or failure.
            currentResult = AccountNoteRef.Save

            ' Only logging depends on this check; both branches return the same Result.
            If (currentResult.Status = ResponseStatus.Success) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Successfully created Account Note Id {0}.", AccountNoteRef.NoteId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    "Failed to create Account Note.")
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                String.Format("The exception {0} occurred while attempting to create an Account Note.", ex.Message))

            ' A new Result is built because currentResult may still be Nothing if the exception
            ' came before Save returned.
            currentResult = New Result
            currentResult.SetResponse(ResponseStatus.Error, _
                    1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The message goes to the log, while the full stack trace is kept on the Result for
            ' the caller to inspect.
            currentResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Account Note: {0}.", ex.StackTrace)
        End Try

        Return currentResult
    End Function

#End Region

#Region "GetAccountNote"

    ''' <summary>Retrieves an account note from the database.</summary>
    ''' <param name="AccountNoteId">The id of the account note.</param>
    ''' <param name="AccountNoteRef">The account note object by reference.</param>
    ''' <returns>A result object.</returns>
    ''' <remarks>Trace and Error messages are logged.</remarks>
    Friend Function GetAccountNote(ByVal AccountNoteId As Integer, ByRef AccountNoteRef As AccountNote) As Result
        ' Created up front, so every path through the method returns a non-null Result, with a
        ' response set only by the success or error branches below.
        Dim currentResult As New Result
        Dim currentSqlConn As New SqlConnection
        ' Starts as Nothing and is filled through the ByRef argument of AccountNoteGet; the
        ' Finally block checks for Nothing because the call may fail before a reader is produced.
        Dim currentReader As IDataReader = Nothing
        Dim retVal As Integer
        Dim exceptionVar As SqlException
        Dim sqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNote", _
            "Attempting to retrieve an Account Note from the database.")

        ' The connection string is assigned before the Try, so a failure from HelmData is not
        ' handled by the SqlException catch below.
        currentSqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            currentSqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNote", _
                    String.Format("Executing stored procedure AccountNoteGet with parameters (@AccountNoteId: {0}).", _
                   AccountNoteId))

            ' Runs the stored procedure over the open connection; a return value of 0 is treated
            ' as success and is the only case in which the reader is used.
            retVal = Helm4DB.AccountNoteGet(currentSqlConn, AccountNoteId, currentReader)

            If (retVal = 0) Then

                ' At most one row is read. When no row matches, AccountNoteRef keeps whatever the
                ' caller passed in, yet the Result below is still set to Success.
                If (currentReader.Read) Then
                    ' Each column is converted with CInt, CLng or CStr; a column holding DBNull
                    ' would make the conversion throw InvalidCastException, which the SqlException
                    ' catch does not handle, so it propagates after the Finally block has run.
                    Dim NoteId As Integer = CInt(currentReader("NoteId"))
                    Dim accountId As Integer = CInt(currentReader("AccountId"))
                    Dim NoteBody As String = CStr(currentReader("NoteBody"))
                    Dim NotificationDate As Long = CLng(currentReader("NotificationDate"))
                    Dim ExpiryDate As Long = CLng(currentReader("ExpiryDate"))
                    Dim pageId As String = CStr(currentReader("PageId"))
                    Dim urlParameters As String = CStr(currentReader("UrlParameters"))
                    ' Dates are stored as DateTime tick counts and rebuilt as UTC; for example,
                    ' 864000000000 ticks is one day of 100-nanosecond intervals, giving midnight
                    ' one day after DateTime.MinValue, in UTC.
                    Dim creationDate As DateTime = New DateTime(CLng(currentReader("CreationDate")), DateTimeKind.Utc)
                    Dim lastModified As DateTime = New DateTime(CLng(currentReader("LastModifiedDate")), DateTimeKind.Utc)

                    AccountNoteRef = New AccountNote(NoteId, _
                        accountId, _
                        NoteBody, _
                        NotificationDate, _
                        ExpiryDate, _
                        pageId, _
                        urlParameters, _
                        creationDate, _
                        lastModified)
                    ' Closes the reader once the single row has been read; the Finally block still
                    ' disposes it on every path.
                    currentReader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNote", _
                   "The stored procedure AccountNoteGet executed successfully.")

                ' Success is reported with code 2 and the procedure name, matching the pattern the
                ' other methods use for their own procedures.
                currentResult.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=AccountNoteGet")
            End If

        Catch exceptionVar
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNote", _
                   "The stored procedure AccountNoteGet failed with the following exceptions...")

            ' The error response is set before the individual SQL errors are logged, so the Result
            ' is already complete even if logging throws.
            currentResult.SetResponse(ResponseStatus.Error, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=AccountNoteGet")

            ' A single SqlException can carry several SqlError entries, and each one is logged
            ' separately with its procedure, number and message.
            For Each sqlError In exceptionVar.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNote", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next

            currentResult.AdvancedErrors = String.Format( _
                    "An exception occurred while attempting to retrieve an Account Note: {0}", exceptionVar.StackTrace)

        Finally
            ' The reader is released before the connection, and only when AccountNoteGet actually
            ' produced one.
            If Not (currentReader Is Nothing) Then
                currentReader.Dispose()
            End If

            ' The connection is closed and disposed only when it is still open; when Open itself
            ' failed, neither call is made.
            If (currentSqlConn.State = ConnectionState.Open) Then
                currentSqlConn.Close()
                currentSqlConn.Dispose()
            End If
        End Try

        Return currentResult
    End Function

#End Region

#Region "GetAccountNotes"

    ''' <summary>Retrieves account notes from the database.</summary>
    ''' <param name="AccountId">The id of the account.</param>
    ''' <param name="PageId">The id of the page the notes are related to.</param>
    ''' <param name="AccountNotes">The collection that contains the account notes to be returned to the UI..</param>
    ''' <returns>A result object.</returns>
    ''' <remarks>Trace and Error messages are logged.</remarks>
    Friend Function GetAccountNotes(ByVal AccountId As Integer, ByVal PageId As String, ByRef AccountNotes As AccountNoteCollection) As Result
        ' Every field below is recreated on each call; currentNote only holds the most recent row
        ' before it is added to the collection.
        Dim currentResult As New Result
        Dim currentNote As AccountNote = Nothing
        Dim currentSqlConn As New SqlConnection
        Dim currentReader As IDataReader = Nothing
        Dim retVal As Integer
        Dim exceptionVar As SqlException
        Dim sqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNotes", _
            "Attempting to retrieve Account Notes from the database.")

        currentSqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            currentSqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNotes", _
                    String.Format("Executing stored procedure AccountNotesGet with parameters (@Accountid: {0}, @PageId: {1}).", _
                   AccountId, PageId))

            ' Filters by both account and page; the reader it fills may hold any number of rows,
            ' including none.
            retVal = Helm4DB.AccountNotesGet(currentSqlConn, AccountId, PageId, currentReader)

            ' A return value other than 0 skips the read loop and leaves both the collection and
            ' the Result as they were.
            If (retVal = 0) Then

                ' Create and add all the account notes to the collection (AccountNotes).
                While currentReader.Read()
                    ' The row mapping is the same as in GetAccountNote; pageId2 holds the page
                    ' value read from the row, separate from the PageId parameter used for the
                    ' query.
                    Dim NoteId As Integer = CInt(currentReader("NoteId"))
                    Dim accountvar As Integer = CInt(currentReader("AccountId"))
                    Dim NoteBody As String = CStr(currentReader("NoteBody"))
                    Dim NotificationDate As Long = CLng(currentReader("NotificationDate"))
                    Dim ExpiryDate As Long = CLng(currentReader("ExpiryDate"))
                    Dim pageId2 As String = CStr(currentReader("PageId"))
                    Dim urlParameters As String = CStr(currentReader("UrlParameters"))
                    ' Both dates are tick counts rebuilt as UTC DateTime values, exactly as
                    ' GetAccountNote does.
                    Dim creationDate As DateTime = New DateTime(CLng(currentReader("CreationDate")), DateTimeKind.Utc)
                    Dim lastModified As DateTime = New DateTime(CLng(currentReader("LastModifiedDate")), DateTimeKind.Utc)

                    currentNote = New AccountNote(NoteId, _
                        accountvar, _
                        NoteBody, _
                        NotificationDate, _
                        ExpiryDate, _
                        pageId2, _
                        urlParameters, _
                        creationDate, _
                        lastModified)
                    ' Add the note to the collection.
                    AccountNotes.Add(currentNote)
                End While
                ' Notes are appended to the collection the caller passes in, which must already
                ' exist because Add is called on it; items it already holds remain, so zero rows
                ' leaves it unchanged and still gives a Success Result.
                currentReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNotes", _
                   "The stored procedure AccountNotesGet executed successfully.")

                ' Success is reported only after every row has been converted and added; a
                ' conversion failure part-way through leaves the earlier notes in the collection.
                currentResult.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=AccountNotesGet")
            End If

        Catch exceptionVar
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNotes", _
                  "The stored procedure AccountNotesGet failed with the following exceptions...")

            currentResult.SetResponse(ResponseStatus.Error, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=AccountNotesGet")

            For Each sqlError In exceptionVar.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountNotes", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next

            currentResult.AdvancedErrors = String.Format( _
                    "An exception occurred while attempting to retrieve Account Notes: {0}", exceptionVar.StackTrace)

        Finally
            If Not (currentReader Is Nothing) Then
                currentReader.Dispose()
            End If

            ' The cleanup mirrors GetAccountNote: the reader is disposed first, then the
            ' connection is closed and disposed only if it is still open.
            If (currentSqlConn.State = ConnectionState.Open) Then
                currentSqlConn.Close()
                currentSqlConn.Dispose()
            End If
        End Try

        Return currentResult
    End Function

#End Region

#Region "Save"

    ''' <summary>Save method to save Account Note data.</summary>
    ''' <param name="AccountNoteRef">The account note object to be saved.</param>
    ''' <returns>A result object.</returns>
    ''' <remarks>Trace and Error events are logged</remarks>
    Friend Function Save(ByRef AccountNoteRef As AccountNote) As Result
        ' Returned as built when the note is neither new nor dirty, so in that case no database
        ' call is made and no response is set.
        Dim currentResult As New Result
        Dim accountNoteId As Integer
        Dim rowsAffected As Integer
        Dim retVal As Integer
        Dim sqlConn As New SqlConnection
        ' Collects the parameter values only for the debug log line; the stored procedure receives
        ' the values directly from the note.
        Dim commandDetail As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
         "Attempting to save Account Note data to the database.")

        ' A new note is inserted. An existing note is updated only when IsDirty is set, so calling
        ' Save twice in a row reaches the database once.
        If (AccountNoteRef.IsNew) Then
            sqlConn.ConnectionString = HelmData.GetInstance().GetConnStr
            Try
                ' The log shows the note's Message as @NoteBody and ReminderDateUTC as
                ' @NotificationDate, matching the values passed to AccountNoteAdd below.
                commandDetail.AppendFormat("(@AccountId: {0}, @NoteBody: {1}, ", AccountNoteRef.AccountId, AccountNoteRef.Message)
                commandDetail.AppendFormat("@NotificationDate: {0}, @ExpiryDate: {1}, ", AccountNoteRef.ReminderDateUTC, AccountNoteRef.ExpiryDateUTC)
                commandDetail.AppendFormat("@PageId: {0}, @UrlParameters: {1}, ", AccountNoteRef.PageId, AccountNoteRef.UrlParameters)
                commandDetail.AppendFormat("@CreationDate: {0})", AccountNoteRef.CreationDateUTC.Ticks)

                sqlConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                    String.Format("Executing stored procedure AccountNoteAdd with parameters {0}.", _
                                commandDetail.ToString))

                ' The creation date is passed as a tick count to match how the read methods
                ' rebuild it; the new id and the row count come back through the last two ByRef
                ' arguments.
                retVal = Helm4DB.AccountNoteAdd(sqlConn, AccountNoteRef.AccountId, AccountNoteRef.Message, AccountNoteRef.ReminderDateUTC, AccountNoteRef.ExpiryDate, _
                                                        AccountNoteRef.PageId, AccountNoteRef.UrlParameters, AccountNoteRef.CreationDateUTC.Ticks, accountNoteId, rowsAffected)
                ' The note's flags and the Result's integer change only when the procedure returns
                ' 0; on any other value the Result stays empty and the flags are left as they
                ' were.
                If retVal = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            "The stored procedure AccountNoteAdd executed successfully.")

                    currentResult.SetResponse(ResponseStatus.Success, 2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountNoteAdd")

                    ' The database-assigned id is returned in the Result; the note object itself
                    ' is not given this id here.
                    currentResult.SetInteger(accountNoteId)

                    ' Clearing both flags means a later Save without changes takes the IsDirty
                    ' check below and skips the database.
                    AccountNoteRef.IsNew = False
                    AccountNoteRef.IsDirty = False

                End If

            Catch exceptionVar As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure AccountNoteAdd failed with the following exceptions...")

                currentResult.SetResponse(ResponseStatus.Error, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountNoteAdd")

                For Each exp As SqlError In exceptionVar.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        exp.Procedure, exp.Number, exp.Message))
                Next

                currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an Account Note: {0}", exceptionVar.StackTrace)
            Finally
                If (sqlConn.State = ConnectionState.Open) Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If
            End Try
        Else
            ' Only a note that has been loaded or saved and then changed reaches
            ' AccountNoteUpdate.
            If AccountNoteRef.IsDirty Then

                sqlConn.ConnectionString = HelmData.GetInstance().GetConnStr
                Try
                    ' As in the insert branch, this text only feeds the debug log;
                    ' @LastModifiedDate is logged as a tick count, the same form that is sent to
                    ' the procedure.
                    commandDetail.AppendFormat("(@NoteId: {0}, @AccountId: {1}, ", AccountNoteRef.NoteId, AccountNoteRef.AccountId)
                    commandDetail.AppendFormat("@NoteBody: {0}, @NotificationDate: {1}, ", AccountNoteRef.Message, AccountNoteRef.ReminderDateUTC)
                    commandDetail.AppendFormat("@ExpiryDate: {0}, @PageId: {1}, ", AccountNoteRef.ExpiryDateUTC, AccountNoteRef.PageId)
                    commandDetail.AppendFormat("@UrlParameters: {0}, @LastModifiedDate: {1})", AccountNoteRef.UrlParameters, AccountNoteRef.LastModifiedDateUTC.Ticks)

                    sqlConn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                       String.Format("Executing stored procedure AccountNoteUpdate with parameters {0}.", _
                                   commandDetail.ToString))

                    ' NoteId identifies the row to change, and LastModifiedDateUTC is sent as
                    ' ticks; the creation date is not part of an update.
                    retVal = Helm4DB.AccountNoteUpdate(sqlConn, AccountNoteRef.NoteId, AccountNoteRef.AccountId, AccountNoteRef.Message, AccountNoteRef.ReminderDateUTC, AccountNoteRef.ExpiryDate, _
                                                             AccountNoteRef.PageId, AccountNoteRef.UrlParameters, AccountNoteRef.LastModifiedDateUTC.Ticks, rowsAffected)

                    If retVal = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                "The stored procedure AccountNoteUpdate executed successfully.")

                        currentResult.SetResponse(ResponseStatus.Success, 2, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountNoteUpdate")

                        ' For an update the Result carries the existing NoteId, so callers read
                        ' the note id the same way after an insert or an update.
                        currentResult.SetInteger(AccountNoteRef.NoteId)

                        AccountNoteRef.IsNew = False
                        AccountNoteRef.IsDirty = False

                    End If

                Catch exceptionVar As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure AccountNoteUpdate failed with the following exceptions...")

                    currentResult.SetResponse(ResponseStatus.Error, 3, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountNoteUpdate")

                    For Each exp As SqlError In exceptionVar.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                            exp.Procedure, exp.Number, exp.Message))
                    Next

                    currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an Account Note: {0}", exceptionVar.StackTrace)

                Finally
                    ' The update branch has its own cleanup, since each branch opens the shared
                    ' connection object only inside its own Try.
                    If (sqlConn.State = ConnectionState.Open) Then
                        sqlConn.Close()
                        sqlConn.Dispose()
                    End If
                End Try
            End If
        End If
        ' Every branch, including the one where nothing is saved, reaches this single return.
        Return currentResult
    End Function

#End Region

#Region "Delete"

    ''' <summary>Deletes an Account Note.</summary>
    ''' <param name="AccountNoteRef">The account note to be deleted.</param>
    ''' <returns>A result object.</returns>
    ''' <remarks>Trace and Error messages are logged.</remarks>
    Friend Function Delete(ByRef AccountNoteRef As AccountNote) As Result
        ' Only the note's NoteId is used; the note object itself is not altered by this method.
        Dim currentResult As New Result
        Dim currentSqlConn As New SqlConnection
        Dim recordsAff As Integer
        Dim retVal As Integer
        Dim exceptionVar As SqlException
        Dim sqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            "Attempting to delete an Account Note from the database.")

        currentSqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            currentSqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Executing stored procedure AccountNoteDelete with parameters (@NoteId: {0}).", _
                   AccountNoteRef.NoteId))

            ' The affected-row count comes back in recordsAff but is not inspected, so a NoteId
            ' that matches no row still yields 0 and a Success Result when the procedure returns
            ' 0.
            retVal = Helm4DB.AccountNoteDelete(currentSqlConn, AccountNoteRef.NoteId, recordsAff)

            If (retVal = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                   "The stored procedure AccountNoteDelete executed successfully.")

                currentResult.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=AccountNoteDelete")
                ' The deleted note's id is echoed in the Result, the same way Save returns the id
                ' it inserted or updated.
                currentResult.SetInteger(AccountNoteRef.NoteId)
            End If

        Catch exceptionVar
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                   "The stored procedure AccountNoteDelete failed with the following exceptions...")

            currentResult.SetResponse(ResponseStatus.Error, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=AccountNoteDelete")

            For Each sqlError In exceptionVar.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next

            currentResult.AdvancedErrors = String.Format( _
                    "An exception occurred while attempting to delete an Account Note: {0}", exceptionVar.StackTrace)

        Finally
            ' There is no reader here, so cleanup is only closing and disposing the connection
            ' when it is still open.
            If (currentSqlConn.State = ConnectionState.Open) Then
                currentSqlConn.Close()
                currentSqlConn.Dispose()
            End If
        End Try

        ' The Result has a response set only on success or on a SqlException; a nonzero return
        ' value from AccountNoteDelete leaves it as it was constructed.
        Return currentResult
    End Function

#End Region

End Class
