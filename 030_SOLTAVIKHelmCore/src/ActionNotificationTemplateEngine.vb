Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Single shared engine that reads and writes Action Notification Templates through the Helm4DB
''' stored procedures. Every method reports its outcome as a Result: status Success with code 2, or
''' Error with code 3 for SQL failures.
''' </summary>
Friend NotInheritable Class ActionNotificationTemplateEngine

#Region " Constants "

    Private Const ClassName As String = "ActionNotificationTemplateEngine"

#End Region

#Region " Private Fields "

    ''' <summary>
    ''' Holds the one instance handed out by GetInstance; it is created on the first call.
    ''' </summary>
    Private Shared _engine As ActionNotificationTemplateEngine

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private so that instances only come from GetInstance.
    ''' </summary>
    Private Sub New()
        'Fire off a debug log entry.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
            "Creating a new object instance.")

        'Setup the engine.
        'No setup right now.
        Return
    End Sub

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Returns the shared engine and creates it the first time it is asked for.
    ''' </summary>
    Friend Shared Function [GetInstance]() As ActionNotificationTemplateEngine
        'See if the engine already exists.
        If _engine Is Nothing Then _engine = New ActionNotificationTemplateEngine()

        'Return the engine to the caller.
        Return _engine
    End Function

#End Region

#Region " Public Interface "

    ''' <summary>
    ''' Builds a template and saves it. Any exception is caught and returned as an Error result with
    ''' code 1, so callers check the Result instead of catching. The ByRef argument receives the new
    ''' object before Save runs, so it is set even when the save fails.
    ''' </summary>
    Friend Function Create(ByVal TemplateId As Integer, ByVal InternalSubject As String, ByVal InternalMessage As String, ByVal SendInternal As Boolean, ByVal Enabled As Boolean, ByVal AccountId As Integer, ByVal Description As String, ByVal Action As String, ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result
        'Define required variables.
        Dim outcome As Result = Nothing
        ' One UTC timestamp is taken so that the creation and last-modified dates start out equal.
        Dim creationDate As DateTime

        'Set required variables.
        creationDate = DateTime.UtcNow

        'Fire off a debug log entry.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
            "Attempting to create an Action Notification Template.")

        'Create the new Action Notification Template.
        Try
            ' The id is -1 because the row does not exist yet. The same creationDate fills both
            ' date arguments.
            ActionNotificationTemplateRef = New ActionNotificationTemplate(-1, TemplateId, InternalSubject, InternalMessage, SendInternal, Enabled, AccountId, Description, Action, creationDate, creationDate)

            'Save the new Action Notification Template
            outcome = ActionNotificationTemplateRef.Save()

            'Check the return status and build the result object accordingly.
            If outcome.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Action Notification Template (Action Notification Template Id: {0}, Action: {1}).", ActionNotificationTemplateRef.ActionNotificationTemplateId, ActionNotificationTemplateRef.Action))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Action Notification Template for Action {0}.", Action))
            End If
        Catch ex As Exception
            ' Only the exception message is logged here; the stack trace goes into AdvancedErrors
            ' below.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create an Action Notification Template.", ex.Message))

            'Setup the return object.
            outcome = New Result
            ' Code 1 marks an unexpected exception, apart from code 2 (success) and code 3 (SQL
            ' failure) used by the other methods.
            outcome.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            outcome.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Action Notification Template: {0}.", ex.StackTrace)
        End Try

        ' Returns either the Result that Save produced or the error Result built in the Catch
        ' block.
        Return outcome
    End Function

    ''' <summary>
    ''' Loads one template by id into the ByRef argument. If the procedure returns 0 but no row
    ''' comes back, the status is still Success and the argument is left untouched. If the procedure
    ''' returns a nonzero code, the new Result is returned with no response set. Only SqlException
    ''' is caught; other exceptions, such as a failed column cast, propagate after the Finally block
    ''' runs.
    ''' </summary>
    Friend Function GetActionNotificationTemplate(ByVal ActionNotificationTemplateId As Integer, ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result
        'Create the response objects.
        Dim outcome As New Result

        'Create the database objects.
        Dim db As New SqlClient.SqlConnection
        ' Stays Nothing unless the procedure hands back a reader; Finally checks for this before
        ' disposing.
        Dim dataReader As IDataReader = Nothing

        'Create local variables.
        Dim ret As Integer
        Dim sqlException As SqlClient.SqlException
        Dim sqlError As SqlClient.SqlError
        Dim creationDate As DateTime
        Dim lastModifiedDate As DateTime

        'Fire off a debug log entry.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplate", _
            "Attempting to retrieve an ActionNotificationTemplate from the database.")

        'Set the connection string for the database connection.
        db.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            'Open the database connection.
            db.Open()

            'Fire off a debug log entry.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplate", String.Format("Executing stored procedure {0} with parameters (@ActionNotificationTemplateId: {1}).", "ActionNotificationTemplateGet", ActionNotificationTemplateId))

            'Execute the stored procedure.
            ret = Helm4DB.ActionNotificationTemplateGet(db, ActionNotificationTemplateId, dataReader)

            'Check the return code from the stored procedure.
            If ret = 0 Then
                'Get the data from the data reader.
                If dataReader.Read Then
                    'Read the data from the data reader into an ActionNotificationTemplate object.
                    creationDate = New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc)
                    ' Dates are stored as Int64 tick counts and rebuilt as UTC. There are
                    ' 10,000,000 ticks per second, so 864,000,000,000 is one day past
                    ' DateTime.MinValue.
                    lastModifiedDate = New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc)
                    ' A DBNull in any of these columns makes its CStr, CInt or CBool conversion
                    ' throw InvalidCastException, which the Catch below does not handle.
                    ActionNotificationTemplateRef = New ActionNotificationTemplate(CInt(dataReader("ActionNotificationTemplateId")), CInt(dataReader("TemplateId")), CStr(dataReader("InternalSubject")), CStr(dataReader("InternalMessage")), CBool(dataReader("SendInternal")), CBool(dataReader("Enabled")), CInt(dataReader("AccountId")), CStr(dataReader("Description")), CStr(dataReader("Action")), creationDate, lastModifiedDate)

                    'Close the datareader.
                    dataReader.Close()
                End If

                'Fire off a debug log entry.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplate", String.Format("The stored procedure {0} executed successfully.", "ActionNotificationTemplateGet"))

                'Build the successful return object.
                outcome.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplateGet")
            End If
        Catch sqlEx As SqlClient.SqlException
            'Save the exception
            sqlException = sqlEx

            'Fire off a log entry for the exception.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplate", String.Format("The stored procedure {0} failed with the following exceptions...", "ActionNotificationTemplateGet"))

            'Setup the exception in the response object.
            outcome.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplateGet")

            'Loop through each SqlError that occurred.
            For Each sqlError In sqlException.Errors
                ' One SqlException can carry several SqlErrors, so each one is logged on its own
                ' line.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplate", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next

            'Save some advanced erros so that they can be displayed for developers.
            outcome.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Action Notification Template (Action Id: {0}): {1}", ActionNotificationTemplateId, sqlException.StackTrace)
        Finally
            'Cleanup.
            'Dispose of the Data Reader.
            If dataReader IsNot Nothing Then dataReader.Dispose()

            'Close the database connection.
            If db.State = ConnectionState.Open Then
                db.Close()
                db.Dispose()
            End If
        End Try

        Return outcome
    End Function

    ''' <summary>
    ''' Appends every template for the account to the caller's collection. The collection must
    ''' already exist because it is not created here. Items already in it are kept, so calling this
    ''' twice with the same collection adds the rows twice. An account with no rows gives Success
    ''' and adds nothing.
    ''' </summary>
    Friend Function GetActionNotificationTemplates(ByVal AccountId As Integer, ByRef ActionNotificationTemplatesRef As ActionNotificationTemplateCollection) As Result
        'Create the response objects.
        Dim outcome As New Result

        'Create the database objects.
        Dim db As New SqlClient.SqlConnection
        Dim dataReader As IDataReader = Nothing

        'Create local variables.
        Dim ret As Integer
        Dim sqlException As SqlClient.SqlException
        Dim sqlError As SqlClient.SqlError
        Dim creationDate As DateTime
        Dim lastModifiedDate As DateTime

        'Create a temp var.
        Dim template As ActionNotificationTemplate = Nothing

        'Fire off a debug log entry.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplates", _
            "Attempting to retrieve Action Notification Templates from the database.")

        'Set the connection string for the database connection.
        db.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            'Open the database connection.
            db.Open()

            'Fire off a debug log entry.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplates", String.Format("Executing stored procedure {0} with parameters (@AccountId: {1}).", "ActionNotificationTemplatesGet", AccountId))

            'Execute the stored procedure.
            ret = Helm4DB.ActionNotificationTemplatesGet(db, AccountId, dataReader)

            'Check the return code from the stored procedure.
            If ret = 0 Then
                'Get the Action Notification Templates from the data reader.
                While dataReader.Read
                    'Read the data from the data reader into an ActionNotificationTemplate object and add it to the collection.
                    creationDate = New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc)
                    ' Same tick-count-to-UTC conversion as the single-row read.
                    lastModifiedDate = New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc)
                    ' A new object is built for each row, so the collection never holds the same
                    ' instance twice.
                    template = New ActionNotificationTemplate(CInt(dataReader("ActionNotificationTemplateId")), CInt(dataReader("TemplateId")), CStr(dataReader("InternalSubject")), CStr(dataReader("InternalMessage")), CBool(dataReader("SendInternal")), CBool(dataReader("Enabled")), CInt(dataReader("AccountId")), CStr(dataReader("Description")), CStr(dataReader("Action")), creationDate, lastModifiedDate)

                    'Add the ActionNotificationTemplate to the collection.
                    ActionNotificationTemplatesRef.Add(template)
                End While

                'Close the datareader.
                dataReader.Close()

                'Fire off a debug log entry.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplates", String.Format("The stored procedure {0} executed successfully.", "ActionNotificationTemplatesGet"))

                'Build the successful return object.
                outcome.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplatesGet")
            End If
        Catch sqlEx As SqlClient.SqlException
            'Save the exception
            sqlException = sqlEx

            'Fire off a log entry for the exception.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplates", String.Format("The stored procedure {0} failed with the following exceptions...", "ActionNotificationTemplatesGet"))

            'Setup the exception in the response object.
            outcome.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplatesGet")

            'Loop through each SqlError that occurred.
            For Each sqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetActionNotificationTemplates", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next

            'Save some advanced erros so that they can be displayed for developers.
            outcome.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Action Notification Templates (Account Id: {0}): {1}", AccountId, sqlException.StackTrace)
        Finally
            'Cleanup.
            'Dispose of the Data Reader.
            If dataReader IsNot Nothing Then dataReader.Dispose()

            'Close the database connection.
            If db.State = ConnectionState.Open Then
                db.Close()
                db.Dispose()
            End If
        End Try

        Return outcome
    End Function

    ''' <summary>
    ''' Inserts the template when IsNew is set, updates it when only IsDirty is set, and otherwise
    ''' touches no database and returns a Result with no response set. Only TemplateId, AccountId,
    ''' Description, Action and one date are passed to the procedures. InternalSubject,
    ''' InternalMessage, SendInternal and Enabled are not sent by either branch.
    ''' </summary>
    Friend Function Save(ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result
        'Create the response objects.
        Dim outcome As New Result

        'Create the database objects.
        Dim db As New SqlClient.SqlConnection
        Dim sb As New Text.StringBuilder

        'Create local variables.  
        Dim ret As Integer
        Dim sqlException As SqlClient.SqlException
        Dim sqlError As SqlClient.SqlError
        Dim actionNotificationTemplateId As Integer
        Dim modified As Integer

        'Fire off a debug log entry.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
          "Attempting to save Action Notification Template data to the database.")

        ' IsNew is tested first, so a new object is always inserted, whatever IsDirty says.
        If ActionNotificationTemplateRef.IsNew Then
            'Set the connection string for the database connection.
            db.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                'Define the parameters used by the stored procedures.  Please note that
                'the quotes are only added to parameters of type string.
                sb.AppendFormat("(@TemplateId: {0}, @AccountId: {1}, ", ActionNotificationTemplateRef.TemplateId, ActionNotificationTemplateRef.AccountId)
                sb.AppendFormat("@Description: {0}, @Action: {1}, ", ActionNotificationTemplateRef.Description, ActionNotificationTemplateRef.Action)
                ' The date is logged as ticks, the same form in which it is stored.
                sb.AppendFormat("@CreationDate: {0})", ActionNotificationTemplateRef.CreationDateUTC.Ticks)

                'Open the database connection.
                db.Open()

                'Fire off a debug log entry.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Executing stored procedure {0} with parameters {1}.", "ActionNotificationTemplateAdd", sb.ToString()))

                'Execute the stored procedure.
                ret = Helm4DB.ActionNotificationTemplateAdd(db, ActionNotificationTemplateRef.TemplateId, ActionNotificationTemplateRef.AccountId, _
                    ActionNotificationTemplateRef.Description, ActionNotificationTemplateRef.Action, ActionNotificationTemplateRef.CreationDateUTC.Ticks, _
                    actionNotificationTemplateId, modified)

                'Check the return code from the stored procedure.
                If ret = 0 Then
                    'Fire off a debug log entry.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The stored procedure {0} executed successfully.", "ActionNotificationTemplateAdd"))

                    'Build the successful return object.
                    outcome.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplateAdd")
                    ' The id assigned by the insert is returned through the Result; it is not
                    ' written back onto the object here.
                    outcome.SetInteger(actionNotificationTemplateId)
                    'Set the IsNew and IsDirty values.
                    ActionNotificationTemplateRef.IsNew = False
                    ' The flags are cleared only when the procedure returns 0, so a failed save
                    ' leaves the object to be saved again.
                    ActionNotificationTemplateRef.IsDirty = False
                End If
            Catch sqlEx As SqlClient.SqlException
                'Save the exception
                sqlException = sqlEx

                'Fire off a log entry for the exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The stored procedure {0} failed with the following exceptions...", "ActionNotificationTemplateAdd"))

                'Setup the exception in the response object.
                outcome.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplateAdd")

                'Loop through each SqlError that occurred.
                For Each sqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                'Save some advanced erros so that they can be displayed for developers.
                outcome.AdvancedErrors = String.Format("An exception occurred while attempting to add an Action Notification Template: {0}", sqlException.StackTrace)
            Finally
                'Close the database connection.
                If db.State = ConnectionState.Open Then
                    db.Close()
                    db.Dispose()
                End If
            End Try
        ElseIf ActionNotificationTemplateRef.IsDirty Then
            'Set the connection string for the database connection.
            db.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                'Define the parameters used by the stored procedures.  Please note that
                'the quotes are only added to parameters of type string.
                sb.AppendFormat("(@ActionNotificationTemplateId: {0}, @TemplateId: {1}, ", ActionNotificationTemplateRef.ActionNotificationTemplateId, ActionNotificationTemplateRef.TemplateId)
                sb.AppendFormat("@AccountId: {0} @Description: {1}, ", ActionNotificationTemplateRef.AccountId, ActionNotificationTemplateRef.Description)
                ' LastModifiedDateUTC is sent exactly as it is on the object; this method does not
                ' stamp a new time.
                sb.AppendFormat("@Action: {0}, @LastModifiedDate: {1})", ActionNotificationTemplateRef.Action, ActionNotificationTemplateRef.LastModifiedDateUTC.Ticks)

                'Open the database connection.
                db.Open()

                'Fire off a debug log entry.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Executing stored procedure {0} with parameters {1}.", "ActionNotificationTemplateUpdate", sb.ToString()))

                'Execute the stored procedure.
                ret = Helm4DB.ActionNotificationTemplateUpdate(db, ActionNotificationTemplateRef.ActionNotificationTemplateId, ActionNotificationTemplateRef.TemplateId, ActionNotificationTemplateRef.AccountId, _
                    ActionNotificationTemplateRef.Description, ActionNotificationTemplateRef.Action, ActionNotificationTemplateRef.LastModifiedDateUTC.Ticks, _
                    modified)

                'Check the return code from the stored procedure.
                If ret = 0 Then
                    'Fire off a debug log entry.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The stored procedure {0} executed successfully.", "ActionNotificationTemplateUpdate"))

                    'Build the successful return object.
                    outcome.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplateUpdate")
                    ' Returns the existing id so that both branches hand the caller an id through
                    ' SetInteger.
                    outcome.SetInteger(ActionNotificationTemplateRef.ActionNotificationTemplateId)

                    'Set the IsNew and IsDirty values.
                    ActionNotificationTemplateRef.IsNew = False
                    ActionNotificationTemplateRef.IsDirty = False
                End If
            Catch sqlEx As SqlClient.SqlException
                'Save the exception
                sqlException = sqlEx

                'Fire off a log entry for the exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The stored procedure {0} failed with the following exceptions...", "ActionNotificationTemplateUpdate"))

                'Setup the exception in the response object.
                outcome.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplateUpdate")

                'Loop through each SqlError that occurred.
                For Each sqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                'Save some advanced erros so that they can be displayed for developers.
                outcome.AdvancedErrors = String.Format("An exception occurred while attempting to update an Action Notification Template: {0}", sqlException.StackTrace)
            Finally
                'Close the database connection.
                If db.State = ConnectionState.Open Then
                    db.Close()
                    db.Dispose()
                End If
            End Try
        End If

        Return outcome
    End Function

    ''' <summary>
    ''' Deletes by the object's id. The object's IsNew and IsDirty flags are left as they were, and
    ''' on success the Result carries the deleted id.
    ''' </summary>
    Friend Function Delete(ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result
        'Create the response objects.
        Dim outcome As New Result

        'Create the database objects.
        Dim db As New SqlClient.SqlConnection

        'Create local variables.
        Dim ret As Integer
        Dim sqlException As SqlClient.SqlException
        Dim sqlError As SqlClient.SqlError
        Dim modified As Integer

        'Fire off a debug log entry.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            "Attempting to delete an Action Notification Template from the database.")

        'Set the connection string for the database connection.
        db.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            'Open the database connection.
            db.Open()

            'Fire off a debug log entry.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Executing stored procedure {0} with parameters (@ActionNotificationTemplateId: {1}).", "ActionNotificationTemplateDelete", ActionNotificationTemplateRef.ActionNotificationTemplateId))

            'Execute the stored procedure.
            ret = Helm4DB.ActionNotificationTemplateDelete(db, ActionNotificationTemplateRef.ActionNotificationTemplateId, modified)

            'Check the return code from the stored procedure.
            If ret = 0 Then
                'Fire off a debug log entry.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The stored procedure {0} executed successfully.", "ActionNotificationTemplateDelete"))

                'Build the successful return object.
                outcome.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplateDelete")
                ' Echoes the id that was passed in; the procedure's return code is the only sign
                ' that the delete ran.
                outcome.SetInteger(ActionNotificationTemplateRef.ActionNotificationTemplateId)
            End If
        Catch sqlEx As SqlClient.SqlException
            'Save the exception
            sqlException = sqlEx

            'Fire off a log entry for the exception.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The stored procedure {0} failed with the following exceptions...", "ActionNotificationTemplateDelete"))

            'Setup the exception in the response object.
            outcome.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ActionNotificationTemplateDelete")

            'Loop through each SqlError that occurred.
            For Each sqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next

            'Save some advanced erros so that they can be displayed for developers.
            outcome.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Action Notification Template: {0}", sqlException.StackTrace)
        Finally
            'Close the database connection.
            If db.State = ConnectionState.Open Then
                db.Close()
                db.Dispose()
            End If
        End Try

        Return outcome
    End Function

#End Region

End Class
