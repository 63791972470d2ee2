' Reads, adds, updates and deletes per-account message plugin records through a single shared
' engine and Helm4DB stored-procedure wrappers. GetMessagePlugin and GetMessagePlugins open a
' connection, run a procedure, and turn each reader row into a MessagePlugin whose dates are
' rebuilt from stored tick counts. Create builds a MessagePlugin stamped with the current UTC
' time, flags it as new and calls the object's own Save. The engine's Save picks an add or an
' update from the object's IsNew and IsDirty flags and clears both once the procedure returns 0.
' Every method reports through a Result, where a SqlException becomes a logged failure and a
' procedure return of 0 becomes success.
#Region " Imports "

Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data

#End Region

''' <summary>
''' The class holds no per-call state, so one instance can serve every caller and each method opens
''' and closes its own connection.
''' </summary>
Friend NotInheritable Class MessagePluginEngine

#Region " Class Scoped Variables "

    ''' <summary>
    ''' Holds the single instance handed out by GetInstance and stays Nothing until the first call.
    ''' </summary>
    Private Shared _engine As MessagePluginEngine
    Private Const ClassName As String = "MessagePluginEngine"

#End Region


#Region " Constructors & Destructors "

    ''' <summary>
    ''' Being private, the constructor leaves GetInstance as the only way to obtain an engine.
    ''' </summary>
    Private Sub New() ' Ensure only this singleton class can create MessagePluginEngine objects.

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
            "Creating a new object instance.")

    End Sub

#End Region


#Region " Class Methods "

    ''' <summary>
    ''' Builds the engine lazily on the first call and returns that same object on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As MessagePluginEngine

        If _engine Is Nothing Then _engine = New MessagePluginEngine

        Return _engine

    End Function

    ''' <summary>
    ''' Builds a new plugin and persists it at once, returning the Result from the plugin's Save.
    ''' MessagePluginRef is set before saving, so the caller receives the object even when the save
    ''' fails.
    ''' </summary>
    Friend Function Create(ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByVal CanDeliver As Boolean, ByVal CanReceive As Boolean, ByVal CanReceiveByDefault As Boolean, ByRef MessagePluginRef As MessagePlugin) As Result

        Dim Result As Result = Nothing
        ' A single timestamp is taken once and used for both creation and last-modified, so a
        ' fresh plugin's two dates are identical.
        Dim DateCreated As Date = Date.UtcNow

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
            "Attempting to create a Message Plugin.")

        ' Unlike the other methods, this catches every exception type and not only SqlException,
        ' so a failure anywhere in construction or saving comes back as a failure Result.
        Try

            MessagePluginRef = New MessagePlugin(PluginGuid, AccountId, CanDeliver, CanReceive, CanReceiveByDefault, DateCreated, DateCreated)
            ' Flagging the object as new is what sends the engine's Save down the insert path
            ' instead of the update path.
            MessagePluginRef.IsNew = True

            Result = MessagePluginRef.Save()

            If Result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Message Plugin Guid: {0} for Account Id {1}.", _
                    MessagePluginRef.PluginGuid.ToString, AccountId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Message Plugin Guid: {0} for Account Id {1}.", _
                    PluginGuid.ToString, AccountId))
            End If

        Catch Ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Message Plugin.", _
                Ex.Message))

            Result = New Result
            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' Only the stack trace goes into AdvancedErrors; the exception message is written to
            ' the error log just above.
            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Message Plugin: {0}.", Ex.StackTrace)

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Loads one plugin by guid and account into MessagePluginRef. When the procedure returns 0 but
    ''' yields no row, MessagePluginRef keeps whatever the caller passed in and the Result still
    ''' reports success.
    ''' </summary>
    Friend Function GetMessagePlugin(ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByRef MessagePluginRef As MessagePlugin) As Result

        Dim Result As Result = New Result
        Dim DBConn As New SqlConnection
        ' Starts as Nothing so the Finally block can tell whether a reader was ever handed back
        ' before disposing it.
        Dim DB_DR As IDataReader = Nothing


        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugin", _
            "Attempting to retrieve a Message Plugin from the database.")

        DBConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            DBConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugin", _
                String.Format("Executing stored procedure MessagePluginGet with parameters (@PluginGuid: {0}, @AccountId: {1}).", _
                    PluginGuid.ToString, AccountId))

            ' The reader comes back through the ByRef argument and is only read when the
            ' procedure's return value is 0; for any other value no response is set on Result.
            Dim ProcReturn As Integer = Helm4DB.MessagePluginGet(DBConn, PluginGuid, AccountId, DB_DR)

            If ProcReturn = 0 Then

                If DB_DR.Read = True Then

                    ' Dates are stored as Long tick counts and rebuilt as UTC, so 864000000000
                    ' ticks (10,000,000 per second times 86,400 seconds) gives DateTime.MinValue
                    ' plus exactly one day.
                    Dim DateCreated As New DateTime(CType(DB_DR("CreationDate"), Long), DateTimeKind.Utc)
                    Dim DateLastModified As New DateTime(CType(DB_DR("LastModifiedDate"), Long), DateTimeKind.Utc)

                    ' The column named CanSend feeds the constructor argument that Create receives
                    ' as CanDeliver.
                    MessagePluginRef = New MessagePlugin(CType(DB_DR("PluginGuid"), Global.System.Guid), _
                                                         CType(DB_DR("AccountId"), Integer), _
                                                         CType(DB_DR("CanSend"), Boolean), _
                                                         CType(DB_DR("CanReceive"), Boolean), _
                                                         CType(DB_DR("CanReceiveByDefault"), Boolean), _
                                                         DateCreated, _
                                                         DateLastModified)

                    DB_DR.Close()

                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugin", _
                    "The stored procedure MessagePluginGet executed successfully.")

                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginGet")

            End If

        Catch DBExcept As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugin", _
                "The stored procedure MessagePluginGet failed with the following exceptions...")

            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginGet")

            For Each DBError As SqlError In DBExcept.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugin", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    DBError.Procedure, DBError.Number, DBError.Message))

            Next

            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Message Plugin: {0}", _
                DBExcept.StackTrace)

        Finally

            ' The reader is disposed before the connection is closed so it is released even when
            ' an exception left it open.
            If Not DB_DR Is Nothing Then DB_DR.Dispose()
            ' Close and Dispose run only when the connection reached the Open state.
            If DBConn.State = ConnectionState.Open Then
                DBConn.Close()
                DBConn.Dispose()
            End If

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Appends every plugin row for the account to MessagePluginsRef. The caller must pass an
    ''' existing collection, because this method only calls Add on it and never creates or clears
    ''' it, so earlier contents remain.
    ''' </summary>
    Friend Function GetMessagePlugins(ByVal AccountId As Integer, ByRef MessagePluginsRef As MessagePluginCollection) As Result

        Dim Result As Result = New Result
        Dim DBConn As New SqlConnection()
        Dim DB_DR As IDataReader = Nothing
        Dim MessagePluginRef As MessagePlugin = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugins", _
            "Attempting to retrieve Message Plugins from the database.")

        DBConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            DBConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugins", _
                String.Format("Executing stored procedure MessagePluginsGet with parameters (@AccountId: {0}).", _
                    AccountId))

            Dim ProcReturn As Integer = Helm4DB.MessagePluginsGet(DBConn, AccountId, DB_DR)

            If ProcReturn = 0 Then

                ' Each row produces a new MessagePlugin in reader order, and zero rows leave the
                ' collection as it was while still reporting success.
                Do While (DB_DR.Read = True)

                    ' The same tick-to-UTC conversion as in GetMessagePlugin, so both readers
                    ' yield identical objects for the same row.
                    Dim DateCreated As New DateTime(CType(DB_DR("CreationDate"), Long), DateTimeKind.Utc)
                    Dim DateLastModified As New DateTime(CType(DB_DR("LastModifiedDate"), Long), DateTimeKind.Utc)

                    MessagePluginRef = New MessagePlugin(CType(DB_DR("PluginGuid"), Global.System.Guid), _
                                                         CType(DB_DR("AccountId"), Integer), _
                                                         CType(DB_DR("CanSend"), Boolean), _
                                                         CType(DB_DR("CanReceive"), Boolean), _
                                                         CType(DB_DR("CanReceiveByDefault"), Boolean), _
                                                         DateCreated, _
                                                         DateLastModified)

                    MessagePluginsRef.Add(MessagePluginRef)

                Loop

                ' The reader is closed here only after a successful run; on the exception path the
                ' Finally block disposes it instead.
                DB_DR.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugins", _
                    "The stored procedure MessagePluginsGet executed successfully.")

                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginsGet")

            End If

        Catch DBExcept As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugins", _
                "The stored procedure MessagePluginsGet failed with the following exceptions...")

            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginsGet")

            For Each DBError As SqlError In DBExcept.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMessagePlugins", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    DBError.Procedure, DBError.Number, DBError.Message))

            Next

            ' This message also carries the account id, which the single-plugin read leaves out.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Message Plugins for Account Id: {0}: {1}", _
                AccountId, DBExcept.StackTrace)

        Finally

            If Not DB_DR Is Nothing Then DB_DR.Dispose()
            If DBConn.State = ConnectionState.Open Then
                DBConn.Close()
                DBConn.Dispose()
            End If

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Persists the plugin by insert when IsNew is set, else by update when IsDirty is set. With
    ''' neither flag set, no database call is made and the freshly constructed Result is returned
    ''' without any response set.
    ''' </summary>
    Friend Function Save(ByRef MessagePluginRef As MessagePlugin) As Result

        Dim Result As Result = New Result
        Dim DBConn As New SqlConnection
        ' The builder only assembles readable parameter text for the debug log; the procedure gets
        ' its values directly from the plugin's properties.
        Dim SQLParams As New StringBuilder


        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
            "Attempting to save Message Plugin data to the database.")


        If MessagePluginRef.IsNew Then

            DBConn.ConnectionString = HelmData.GetInstance.GetConnStr

            Try

                ' For a plugin of account 5, sending True, receiving False, receiving by default
                ' True, created at 864000000000 ticks, the logged text is "(@PluginGuid: <guid>,
                ' @AccountId: 5, @CanSend: True, @CanReceive: False, @CanReceiveByDefault: True,
                ' @CreationDate: 864000000000)".
                SQLParams.AppendFormat("(@PluginGuid: {0}, @AccountId: {1}, ", MessagePluginRef.PluginGuid.ToString, _
                                                                               MessagePluginRef.AccountId)
                SQLParams.AppendFormat("@CanSend: {0}, @CanReceive: {1}, ", MessagePluginRef.CanSend, _
                                                                            MessagePluginRef.CanReceive)
                SQLParams.AppendFormat("@CanReceiveByDefault: {0}, @CreationDate: {1})", MessagePluginRef.CanReceiveByDefault, _
                                                                                         MessagePluginRef.CreationDateUTC.Ticks)

                DBConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Executing stored procedure MessagePluginAdd with parameters {0}.", _
                        SQLParams.ToString))

                Dim StoredProcReturn As Integer
                ' The insert sends only the creation ticks; the last-modified date is not passed
                ' on this path.
                Dim ProcReturn As Integer = Helm4DB.MessagePluginAdd(DBConn, MessagePluginRef.PluginGuid, _
                                                                             MessagePluginRef.AccountId, _
                                                                             MessagePluginRef.CanSend, _
                                                                             MessagePluginRef.CanReceive, _
                                                                             MessagePluginRef.CanReceiveByDefault, _
                                                                             MessagePluginRef.CreationDateUTC.Ticks, _
                                                                             StoredProcReturn)

                ' Success depends only on the wrapper's return value; StoredProcReturn is filled
                ' by the call but not examined.
                If ProcReturn = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure MessagePluginAdd executed successfully.")

                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginAdd")

                    ' The plugin's Key is placed on the Result so callers can identify the saved
                    ' record.
                    Result.SetString(MessagePluginRef.Key)

                    ' Both flags are cleared only after a successful insert, so a failed insert
                    ' leaves IsNew set and a later Save tries the insert again.
                    MessagePluginRef.IsNew = False
                    MessagePluginRef.IsDirty = False

                End If

            Catch DBExcept As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure MessagePluginAdd failed with the following exceptions...")

                Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginAdd")

                For Each DBError As SqlError In DBExcept.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        DBError.Procedure, DBError.Number, DBError.Message))

                Next

                Result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Message Plugin: {0}", _
                    DBExcept.StackTrace)

            Finally

                If DBConn.State = ConnectionState.Open Then
                    DBConn.Close()
                    DBConn.Dispose()
                End If

            End Try

        ElseIf MessagePluginRef.IsDirty Then

            DBConn.ConnectionString = HelmData.GetInstance.GetConnStr

            Try

                SQLParams.AppendFormat("(@PluginGuid: {0}, @AccountId: {1}, ", MessagePluginRef.PluginGuid.ToString, _
                                                                               MessagePluginRef.AccountId)
                SQLParams.AppendFormat("@CanSend: {0}, @CanReceive: {1}, ", MessagePluginRef.CanSend, _
                                                                            MessagePluginRef.CanReceive)
                ' The update logs and sends LastModifiedDateUTC exactly as the object holds it;
                ' this method does not refresh that timestamp, so the caller must set it before
                ' saving.
                SQLParams.AppendFormat("@CanReceiveByDefault: {0}, @LastModifiedDate: {1})", MessagePluginRef.CanReceiveByDefault, _
                                                                                             MessagePluginRef.LastModifiedDateUTC.Ticks)

                DBConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Executing stored procedure MessagePluginUpdate with parameters {0}.", _
                        SQLParams.ToString))

                Dim StoredProcReturn As Integer
                ' Guid and account id identify the row, and the three flags plus the last-modified
                ' ticks are the values written.
                Dim ProcReturn As Integer = Helm4DB.MessagePluginUpdate(DBConn, MessagePluginRef.PluginGuid, _
                                                                                MessagePluginRef.AccountId, _
                                                                                MessagePluginRef.CanSend, _
                                                                                MessagePluginRef.CanReceive, _
                                                                                MessagePluginRef.CanReceiveByDefault, _
                                                                                MessagePluginRef.LastModifiedDateUTC.Ticks, _
                                                                                StoredProcReturn)

                If ProcReturn = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure MessagePluginUpdate executed successfully.")

                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginUpdate")

                    Result.SetString(MessagePluginRef.Key)

                    ' As with the insert, the flags are reset only when the procedure returns 0,
                    ' so a failed update leaves the object dirty.
                    MessagePluginRef.IsNew = False
                    MessagePluginRef.IsDirty = False

                End If

            Catch DBExcept As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure MessagePluginUpdate failed with the following exceptions...")

                Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginUpdate")

                For Each DBError As SqlError In DBExcept.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        DBError.Procedure, DBError.Number, DBError.Message))

                Next

                Result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Message Plugin: {0}", _
                    DBExcept.StackTrace)

            Finally

                If DBConn.State = ConnectionState.Open Then
                    DBConn.Close()
                    DBConn.Dispose()
                End If

            End Try

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Removes the record matching the plugin's guid and account id. The object's IsNew and IsDirty
    ''' flags are left untouched, and on success its Key is returned on the Result.
    ''' </summary>
    Friend Function Delete(ByRef MessagePluginRef As MessagePlugin) As Result

        Dim Result As Result = New Result
        Dim DBConn As New SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            "Attempting to delete a Message Plugin from the database.")

        DBConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            DBConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Executing stored procedure MessagePluginDelete with parameters (@PluginGuid: {0}, @AccountId: {1}).", _
                    MessagePluginRef.PluginGuid.ToString, MessagePluginRef.AccountId))

            Dim StoredProcReturn As Integer
            ' Only the guid and account id reach the procedure; the plugin's other fields play no
            ' part in choosing the row.
            Dim ProcReturn As Integer = Helm4DB.MessagePluginDelete(DBConn, MessagePluginRef.PluginGuid, MessagePluginRef.AccountId, StoredProcReturn)

            ' As elsewhere, a return value other than 0 leaves Result without a response and logs
            ' nothing further.
            If ProcReturn = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    "The stored procedure MessagePluginDelete executed successfully.")

                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginDelete")

                Result.SetString(MessagePluginRef.Key)

            End If

        Catch DBExcept As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                "The stored procedure MessagePluginDelete failed with the following exceptions...")

            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePluginDelete")

            For Each DBError As SqlError In DBExcept.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    DBError.Procedure, DBError.Number, DBError.Message))

            Next

            ' The stack trace is kept for AdvancedErrors while each SqlError's procedure, number
            ' and message went to the error log above.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Message Plugin: {0}", _
                DBExcept.StackTrace)

        Finally

            ' The connection is released only if it was opened, matching the cleanup in the other
            ' database methods.
            If DBConn.State = ConnectionState.Open Then
                DBConn.Close()
                DBConn.Dispose()
            End If

        End Try

        Return Result

    End Function

#End Region

End Class
