' Creates, reads, saves and deletes notification template rows through the Helm4DB stored
' procedure wrappers, and reports each outcome as a Result whose status callers check. There is
' one shared engine instance. Every database method builds its own SqlConnection from the HelmData
' connection string, opens it inside a Try block and closes it in Finally, so no connection is
' shared between calls. Templates pass in and out by reference. Dates are stored as tick counts
' and rebuilt as UTC values on read. Save chooses between an insert and an update from the
' template's IsNew and IsDirty flags.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Friend NotInheritable Class NotificationTemplateEngine
#Region " Attributes "

    ''' <summary>
    ''' Holds the single engine instance; it stays Nothing until GetInstance is first called.
    ''' </summary>
    Private Shared _engine As NotificationTemplateEngine
    Private Const ClassName As String = "NotificationTemplateEngine"

#End Region 'Attributes 

#Region " Constructors "

    ''' <summary>
    ''' The constructor is private, so the only way to get an engine is GetInstance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
           "Creating a new object instance.")
    End Sub

#End Region 'Constructors 

#Region " Methods "

    ''' <summary>Retrieves a reference to the NotificationTemplateEngine object.</summary>
    ''' <returns>A reference to the NotificationTemplateEngine object.</returns>
    Friend Shared Function GetInstance() As NotificationTemplateEngine
        ' The instance is created on the first call, and every later call returns that same
        ' object.
        If _engine Is Nothing Then
            _engine = New NotificationTemplateEngine
        End If

        Return _engine
    End Function

    ''' <summary>
    ''' Builds a new in-memory template and persists it at once by calling the template's own Save;
    ''' the new object is handed back through NotificationTemplateRef even when the save fails.
    ''' </summary>
    Friend Function Create( _
        ByVal InternalSubject As String, _
        ByVal InternalMessage As String, _
        ByVal SendInternal As Boolean, _
        ByVal Enabled As Boolean, _
        ByRef NotificationTemplateRef As NotificationTemplate) As Result

        Dim pResult As Result = Nothing
        ' One timestamp is used for both creation and last-modified dates, so a freshly created
        ' template starts with equal dates.
        Dim CreationDateUTC As Date = Date.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
           "Attempting to create a Notification Template.")

        ' The template is given the id -1 because the database has not assigned a real id yet.
        Try
            'Create the notification template.
            NotificationTemplateRef = New NotificationTemplate(-1, InternalSubject, InternalMessage, SendInternal, Enabled, CreationDateUTC, CreationDateUTC)

            'Save the notification template to the database.
            pResult = NotificationTemplateRef.Save()

            ' Logging only; pResult is passed back unchanged, whether it succeeded or failed.
            If CType(pResult, Response.Response).Status = ResponseStatus.SUCCESS Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                   String.Format("Successfully created Notification Template Id {0}.", NotificationTemplateRef.TemplateId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                   "Failed to create Notification Template.")
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
               String.Format("The exception {0} occurred while attempting to create a Notification Template.", ex.Message))
            ' Unlike the other methods, Create catches every exception type and turns it into a
            ' FAILURE result rather than letting it reach the caller.
            pResult = New Result
            CType(pResult, Response.Response).SetResponse(ResponseStatus.FAILURE, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            CType(pResult, Response.Response).AdvancedErrors = String.Format("The following exception occurred while attempting to create a Notification Template: {0}.", ex.StackTrace)
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' Loads one template by id. If the stored procedure returns 0 but yields no row,
    ''' NotificationTemplateRef keeps whatever the caller passed in and the result is still marked
    ''' as a success.
    ''' </summary>
    Friend Function GetNotificationTemplate( _
        ByVal TemplateId As Integer, _
        ByRef NotificationTemplateRef As NotificationTemplate) As Result

        ' If the stored procedure returns a nonzero value, this Result is returned without any
        ' status having been set on it.
        Dim pResult As New Result
        Dim pSqlConnection As New SqlClient.SqlConnection
        Dim pReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotificationTemplate", _
           "Attempting to retrieve a Notification Template from the database.")

        ' The connection string is read on every call, so the connection is not reused between
        ' calls.
        pSqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            pSqlConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotificationTemplate", _
               String.Format("Executing stored procedure NotificationTemplateGet with parameters (@TemplateId: {0}).", TemplateId))

            ' The reader comes back through the ByRef argument and stays Nothing if the call fails
            ' before assigning it.
            Dim retVal As Integer = Helm4DB.NotificationTemplateGet(pSqlConnection, _
                TemplateId, _
                pReader)

            ' A return value of 0 is the only case treated as a successful execution; any other
            ' value skips both the read and the status.
            If retVal = 0 Then
                If pReader.Read() Then
                    ' Columns are read by name, and the two date columns hold Long tick counts,
                    ' which are rebuilt with DateTimeKind.Utc so they match the UtcNow values used
                    ' when the template was created.
                    NotificationTemplateRef = New NotificationTemplate( _
                        CType(pReader("TemplateId"), Integer), _
                        CType(pReader("InternalSubject"), String), _
                        CType(pReader("InternalMessage"), String), _
                        CType(pReader("SendInternal"), Boolean), _
                        CType(pReader("Enabled"), Boolean), _
                        New Date(CType(pReader("CreationDate"), Long), DateTimeKind.Utc), _
                        New Date(CType(pReader("LastModifiedDate"), Long), DateTimeKind.Utc))

                    pReader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotificationTemplate", _
                   "The stored procedure NotificationTemplateGet executed successfully.")
                ' The success status is set even when Read found no row, so callers must also
                ' check whether NotificationTemplateRef was filled.
                CType(pResult, Response.Response).SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NotificationTemplateGet")
            End If
        Catch expSql As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotificationTemplate", _
               "The stored procedure NotificationTemplateGet failed with the following exceptions...")
            CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NotificationTemplateGet")
            ' Every SqlError carried by the exception is logged separately, so one failed call can
            ' write several error lines.
            For Each expSqlError As SqlClient.SqlError In expSql.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNotificationTemplate", _
                   String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                      expSqlError.Procedure, _
                      expSqlError.Number, _
                      expSqlError.Message))
            Next
            ' The stack trace goes into AdvancedErrors, while the status and message come from the
            ' earlier SetResponse call.
            CType(pResult, Response.Response).AdvancedErrors = String.Format( _
               "An exception occurred while attempting to retrieve a Notification Template Id {0}: {1}", _
              TemplateId, expSql.StackTrace)
        Finally
            ' The reader is disposed whenever it was assigned, whether or not a row was read or an
            ' exception occurred.
            If Not (pReader Is Nothing) Then
                pReader.Dispose()
            End If
            ' The connection is closed and disposed only if it reached the Open state.
            If pSqlConnection.State = ConnectionState.Open Then
                pSqlConnection.Close()
                pSqlConnection.Dispose()
            End If
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' Runs an insert when the template is new and an update when it is existing and dirty. An
    ''' existing template that is not dirty causes no database call, and an unset Result is
    ''' returned.
    ''' </summary>
    Friend Function Save(ByRef NotificationTemplateRef As NotificationTemplate) As Result
        ' Only SqlException is caught in this method; any other exception propagates to the caller
        ' after the Finally block runs.
        Dim pResult As New Result
        Dim pSqlConnection As New SqlClient.SqlConnection
        Dim outputSQL As New Text.StringBuilder
        ' TemplateId receives the id generated by the insert procedure, and SQLCode receives a
        ' code from both procedures; neither is copied back onto the template here.
        Dim SQLCode, TemplateId As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
           "Attempting to save Notification Template data to the database.")

        'Determine if we need to do an insert or an update.
        If NotificationTemplateRef.IsNew Then
            'Connect to the database.
            pSqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
            Try
                ' outputSQL only builds the parameter text for the debug log, and the message body
                ' is left out of it; the actual values are passed separately to the procedure
                ' call.
                outputSQL.AppendFormat("(@InternalSubject: {0}, @SendInternal: {1}, ", NotificationTemplateRef.InternalSubject, NotificationTemplateRef.IsSendInternal)
                outputSQL.AppendFormat("@Enabled: {0}, @CreationDate: {1})", NotificationTemplateRef.IsEnabled, NotificationTemplateRef.CreationDateUTC.Ticks)

                pSqlConnection.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                   String.Format("Executing stored procedure NotificationTemplateAdd with parameters {0}.", outputSQL.ToString))
                ' Creation ticks are stored as a Long, which is the form GetNotificationTemplate
                ' reads back.
                Dim retVal As Integer = Helm4DB.NotificationTemplateAdd(pSqlConnection, _
                     NotificationTemplateRef.InternalSubject, _
                     NotificationTemplateRef.InternalMessage, _
                     NotificationTemplateRef.IsSendInternal, _
                     NotificationTemplateRef.IsEnabled, _
                     NotificationTemplateRef.CreationDateUTC.Ticks, _
                     TemplateId, _
                     SQLCode)

                ' On a 0 return, the generated id is exposed to callers through pResult.SetInteger
                ' instead of being written back to the template.
                If retVal = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                       "The stored procedure NotificationTemplateAdd executed successfully.")
                    CType(pResult, Response.Response).SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NotificationTemplateAdd")
                    pResult.SetInteger(TemplateId)

                    If Me.GetType() Is GetType(NotificationTemplate) Then
                        NotificationTemplateRef.IsNew = False
                        NotificationTemplateRef.IsDirty = False
                    End If
                End If
            Catch ex As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                     "The stored procedure NotificationTemplateAdd failed with the following exceptions...")
                CType(pResult, Response.Response).SetResponse(Response.ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NotificationTemplateAdd")
                For Each eSql As SqlClient.SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", eSql.Procedure, eSql.Number, eSql.Message))
                Next
                CType(pResult, Response.Response).AdvancedErrors = String.Format("An exception occurred while attempting to add a Notification Template: {0}", ex.StackTrace)
            Finally
                If pSqlConnection.State = ConnectionState.Open Then
                    pSqlConnection.Close()
                    pSqlConnection.Dispose()
                End If
            End Try
        Else
            ' An existing template is written only if a property change has marked it dirty.
            If NotificationTemplateRef.IsDirty Then
                'Connect to the database.
                pSqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
                Try
                    outputSQL.AppendFormat("(@TemplateId: {0}, @InternalSubject: {1}, ", NotificationTemplateRef.TemplateId, NotificationTemplateRef.InternalSubject)
                    outputSQL.AppendFormat("@SendInternal: {0}, @Enabled: {1}, ", NotificationTemplateRef.IsSendInternal, NotificationTemplateRef.IsEnabled)
                    ' The value logged here is the last-modified tick count, the same value the
                    ' update call receives.
                    outputSQL.AppendFormat("@CreationDate: {0})", NotificationTemplateRef.LastModifiedDateUTC.Ticks)

                    pSqlConnection.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure NotificationTemplateUpdate with parameters {0}.", outputSQL.ToString))

                    ' The update sends LastModifiedDateUTC rather than the creation date, so the
                    ' stored creation time is not overwritten.
                    Dim RetVal As Integer = Helm4DB.NotificationTemplateUpdate(pSqlConnection, _
                        NotificationTemplateRef.TemplateId, _
                        NotificationTemplateRef.InternalSubject, _
                        NotificationTemplateRef.InternalMessage, _
                        NotificationTemplateRef.IsSendInternal, _
                        NotificationTemplateRef.IsEnabled, _
                        NotificationTemplateRef.LastModifiedDateUTC.Ticks, _
                        SQLCode)

                    If RetVal = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                           "The stored procedure NotificationTemplateUpdate executed successfully.")
                        CType(pResult, Response.Response).SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NotificationTemplateUpdate")
                        ' The update returns the template's existing id, so callers can read an id
                        ' from either Save branch in the same way.
                        pResult.SetInteger(NotificationTemplateRef.TemplateId)

                        If Me.GetType() Is GetType(NotificationTemplate) Then
                            NotificationTemplateRef.IsNew = False
                            NotificationTemplateRef.IsDirty = False
                        End If
                    End If

                Catch ex As SqlClient.SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure NotificationTemplateUpdate failed with the following exceptions...")
                    CType(pResult, Response.Response).SetResponse(ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NotificationTemplateUpdate")
                    For Each eSql As SqlClient.SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", eSql.Procedure, eSql.Number, eSql.Message))
                    Next
                    CType(pResult, Response.Response).AdvancedErrors = String.Format("An exception occurred while attempting to update a Notification Template: {0}", ex.StackTrace)
                Finally
                    If pSqlConnection.State = ConnectionState.Open Then
                        pSqlConnection.Close()
                        pSqlConnection.Dispose()
                    End If
                End Try
            End If
        End If

        ' If neither branch ran a procedure, or the procedure returned nonzero, this is still the
        ' new Result with no status set by this method.
        Return pResult
    End Function

    ''' <summary>
    ''' Deletes the row whose id is NotificationTemplateRef.TemplateId. The in-memory object itself
    ''' is not changed.
    ''' </summary>
    Friend Function Delete(ByRef NotificationTemplateRef As NotificationTemplate) As Result

        Dim pResult As New Result
        Dim pSqlConnection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
           "Attempting to delete a Notification Template from the database.")

        pSqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            pSqlConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
               String.Format("Executing stored procedure NotificationTemplateDelete with parameters (@TemplateId: {0}).", NotificationTemplateRef.TemplateId))

            ' Nothing is passed for the third argument, so no output value from the procedure is
            ' collected.
            Dim retVal As Integer = Helm4DB.NotificationTemplateDelete(pSqlConnection, _
                NotificationTemplateRef.TemplateId, _
                Nothing)

            ' On a nonzero return value no status is set, just as in the other database methods.
            If retVal = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                   "The stored procedure NotificationTemplateDelete executed successfully.")
                CType(pResult, Response.Response).SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NotificationTemplateDelete")
                ' The deleted id is placed on the result, so callers can confirm which template
                ' was removed.
                pResult.SetInteger(NotificationTemplateRef.TemplateId)
            End If
        Catch expSql As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure NotificationTemplateDelete failed with the following exceptions...")
            CType(pResult, Response.Response).SetResponse(ResponseStatus.FAILURE, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NotificationTemplateDelete")
            For Each expSqlError As SqlClient.SqlError In expSql.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", expSqlError.Procedure, expSqlError.Number, expSqlError.Message))
            Next
            CType(pResult, Response.Response).AdvancedErrors = String.Format("An exception occurred while attempting to delete a Notification Template: {0}", expSql.StackTrace)
        Finally
            ' Cleanup follows the same rule as the other methods: the connection is closed and
            ' disposed only if it is open.
            If pSqlConnection.State = ConnectionState.Open Then
                pSqlConnection.Close()
                pSqlConnection.Dispose()
            End If
        End Try

        ' A SqlException is reported as a FAILURE result, while any other exception type reaches
        ' the caller.
        Return pResult
    End Function
#End Region 'Methods 


End Class
