' Keeps server extension records in step between the SQL database, the remote server that defines
' them, and the parent server's config file. Database methods call stored-procedure wrappers on a
' new connection each time and close it in Finally when it is open. Remote methods queue broker
' tasks on CoreEngine and parse the XML the broker returns into ServerExtension objects with
' methods and parameters. UpdateServerExtension drives the rest: it gets the remote ("virtual")
' and stored extensions, then reconciles versions, module methods, provider method parameters,
' server extension methods and parameters, interface files and the config file. Every
' Result-returning method reports failure in its result, and sub-step failures become child
' results.
#Region " Imports "

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Data

#End Region

''' <summary>
''' Has only Shared members and the ClassName constant, so it keeps no state of its own between
''' calls; shared state lives in the database, the config file and the CoreEngine singleton.
''' </summary>
Friend NotInheritable Class ServerExtensionEngine

#Region " Class Members "

    ''' <summary>
    ''' Passed as the class argument of every Log call in this class.
    ''' </summary>
    Private Const ClassName As String = "ServerExtensionEngine"

#End Region

#Region " Shared Constructor "

    ''' <summary>
    ''' A Shared constructor runs once, before the first use of any Shared member, not once per
    ''' object as the log text suggests; it only writes a debug entry.
    ''' </summary>
    Shared Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Builds a new extension, inserts it, then registers it in the parent server's config file.
    ''' ServerExtensionRef is assigned before either step, so the caller gets an object even when a
    ''' later step fails and must judge success by the returned status, not by the reference.
    ''' Success needs both steps to succeed. Otherwise the failing step's result becomes a child of
    ''' a ServerExtensionError failure. UpdateServerExtension calls this when the stored record is
    ''' missing.
    ''' </summary>
    Friend Shared Function Create( _
                               ByVal ExtensionGuid As System.Guid, _
                               ByVal ExtensionVersion As String, _
                               ByVal ServerId As Integer, _
                               ByVal Name As String, _
                               ByVal FriendlyName As String, _
                               ByRef ServerExtensionRef As ServerExtension) As Helm.Response.Result

        Dim ResultRef As New Helm.Response.Result
        Dim SubResultRef As Helm.Response.Result = Nothing
        Dim IsClean As Boolean = True

        ' One UtcNow value is used for both the creation and the last-modified date, so a new
        ' record starts with the two equal.
        Dim Timestamp As Date = Date.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Server Extension.")

        Try
            ServerExtensionRef = New ServerExtension(ExtensionGuid, ExtensionVersion, ServerId, Name, FriendlyName, Timestamp, Timestamp)
            ' Save inserts only when IsNew is True; without this flag Save would take its update
            ' branch, or do nothing when the object is not dirty, and no row would be written.
            ServerExtensionRef.IsNew = True

            ' Persist the Server Extension to the database.
            SubResultRef = ServerExtensionRef.Save()

            ' The config-file entry is added only after the insert succeeds, so a failed insert
            ' never leaves a config entry with no database row behind it.
            If SubResultRef.Status = Response.ResponseStatus.Success Then
                Dim ParentServer As Server = ServerExtensionRef.ParentServer

                SubResultRef = CoreEngine.AddServerExtensionToConfigFile(ParentServer, ServerExtensionRef.ExtensionGuid, ServerExtensionRef.Version, True, False, -1L)
            End If

            ' SubResultRef now holds whichever step ran last: the Save result when the insert
            ' failed, otherwise the config-file result. That result is the one attached as a child
            ' on failure.
            If SubResultRef.Status = Response.ResponseStatus.Success Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Server Extension (ExtensionGuid: {0}, ExtensionVersion: {1}, ServerId: {2}).", ServerExtensionRef.ExtensionGuid.ToString(), ServerExtensionRef.Version, ServerExtensionRef.ServerId))

                ' Create a success response.
                ResultRef.SetResponse(Response.ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionSuccess")

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Server Extension (ExtensionGuid: {0}, ExtensionVersion: {1}, ServerId: {2}).", ExtensionGuid.ToString(), ExtensionVersion, ServerId))

                ' Automatically, an error response xml is appended with the correct parameters.
                ResultRef.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionError")

                ' Append the existing error.
                ResultRef.AppendChild(SubResultRef)

            End If

        Catch err As Exception
            ' Only the exception message is logged; the stack trace goes into the result's
            ' AdvancedErrors below.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Server Extension.", err.Message))

            ' Automatically, an error response xml is appended with the correct parameters.
            ResultRef = New Helm.Response.Result
            ' The catch replaces ResultRef with a fresh object, so no partial response or child
            ' from the steps above reaches the caller.
            ResultRef.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Server Extension: {0}.", err.StackTrace)

        End Try

        Return ResultRef

    End Function

    ''' <summary>
    ''' Loads one stored extension by its key of GUID, version and server id. Only the first row is
    ''' read. When no row matches, the call still reports success and ServerExtensionRef keeps
    ''' whatever the caller passed in. UpdateServerExtension relies on this: it passes Nothing and
    ''' reads a reference still Nothing after a successful call as "not stored". Only SqlException
    ''' is caught here; other exceptions reach the caller after Finally releases the reader and the
    ''' connection.
    ''' </summary>
    Friend Shared Function GetExtension( _
                                ByVal ExtensionGuid As System.Guid, _
                                ByVal ExtensionVersion As String, _
                                ByVal ServerId As Integer, _
                                ByRef ServerExtensionRef As ServerExtension) As Helm.Response.Result

        Dim ResultRef As New Helm.Response.Result
        Dim MyConnection As New SqlConnection
        Dim MyDataReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", "Attempting to retrieve a Service Extension from the database.")

        ' The connection string is read outside the Try, so an exception from GetConnStr reaches
        ' the caller directly and Finally does not run.
        MyConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            MyConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", String.Format("Executing stored procedure ServerExtensionGet with parameters (@ExtensionGuid: {0}, Version: {1}, ServerId: {2}).", ExtensionGuid, ExtensionVersion, ServerId))

            ' The wrapper returns a code and fills MyDataReader through its ByRef argument. Only a
            ' zero code counts as success; any other code leaves ResultRef as it was constructed,
            ' with no response set.
            Dim ReturnCode As Integer = Helm4DB.ServerExtensionGet(MyConnection, ExtensionGuid, ExtensionVersion, ServerId, MyDataReader)

            If ReturnCode = 0 Then

                ' Read the result.
                If MyDataReader.Read() Then

                    ' Create the Server Extension.
                    ServerExtensionRef = New ServerExtension(DirectCast(MyDataReader.Item("ExtensionGuid"), System.Guid), _
                                CType(MyDataReader.Item("Version"), String), _
                                CType(MyDataReader.Item("ServerId"), Integer), _
                                CType(MyDataReader.Item("Name"), String), _
                                CType(MyDataReader.Item("FriendlyName"), String), _
                                New Date(MyDataReader.Item("CreationDate"), DateTimeKind.Utc), _
                                New Date(MyDataReader.Item("LastModifiedDate"), DateTimeKind.Utc))

                    ' The date columns above hold tick counts, rebuilt as UTC dates; for example
                    ' 864000000000 ticks (one day) becomes 2 January 0001 00:00 UTC. The reader is
                    ' closed once the single row has been read, and Finally still disposes it on
                    ' every path.
                    MyDataReader.Close()

                End If

                ' This is logged for any zero return code, whether or not a row was found.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", "The stored procedure ServerExtensionGet executed successfully.")

                ' If the return code is zero, the Server Extension object was correctly retrieved.
                ResultRef.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionGet")

            End If

        Catch ex As SqlException

            ' The SqlException turns into a failure result (code 3) naming the procedure; the
            ' individual SQL errors go only to the log.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", "The stored procedure ServerExtensionGet failed with the following exceptions...")

            ' Automatically, an error response xml is appended with the correct parameters.
            ResultRef.SetResponse(Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionGet")

            ' Create serialised errors.
            For Each MyError As SqlError In ex.Errors

                ' Each SqlError in the exception is logged separately with its procedure, number
                ' and message.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", MyError.Procedure, MyError.Number, MyError.Message))

            Next

            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Server Extension: {0}", ex.StackTrace)

        Finally
            ' Clean up.
            If Not MyDataReader Is Nothing Then MyDataReader.Dispose()

            ' Close and Dispose run only when the connection reached the Open state; if Open
            ' itself threw, neither call runs here.
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
                MyConnection.Dispose()
            End If

        End Try

        Return ResultRef

    End Function

    ''' <summary>
    ''' Loads every stored extension for one server and appends them to the caller's collection. The
    ''' collection must already exist, because only Add is called on it, and it is not cleared
    ''' first, so items already in it stay. A zero return code with no rows is a success that adds
    ''' nothing. Row-to-object mapping and date handling match GetExtension.
    ''' </summary>
    Friend Shared Function GetExtensions( _
                                ByVal ServerId As Integer, _
                                ByRef ServerExtensionsRef As ServerExtensionCollection) As Helm.Response.Result

        Dim ResultRef As New Helm.Response.Result
        Dim MyConnection As New SqlConnection
        Dim MyDataReader As IDataReader = Nothing
        Dim ReturnCode As Integer
        Dim MyServerExtension As ServerExtension = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", "Attempting to retrieve Server Extensions from the database.")

        MyConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            MyConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", String.Format("Executing stored procedure ServerExtensionsGet with parameters (@ServerId: {0}).", ServerId))

            ' Unlike GetExtension, the reader is walked to the end, and each row becomes a
            ' separate ServerExtension.
            ReturnCode = Helm4DB.ServerExtensionsGet(MyConnection, ServerId, MyDataReader)

            If ReturnCode = 0 Then

                ' Read the results.
                While MyDataReader.Read()

                    ' Create the Server Extension.
                    MyServerExtension = New ServerExtension(DirectCast(MyDataReader.Item("ExtensionGuid"), System.Guid), _
                                CType(MyDataReader.Item("Version"), String), _
                                CType(MyDataReader.Item("ServerId"), Integer), _
                                CType(MyDataReader.Item("Name"), String), _
                                CType(MyDataReader.Item("FriendlyName"), String), _
                                New Date(MyDataReader.Item("CreationDate"), DateTimeKind.Utc), _
                                New Date(MyDataReader.Item("LastModifiedDate"), DateTimeKind.Utc))

                    ' MyServerExtension is reassigned on every row, so the collection holds
                    ' distinct objects even though one variable is reused.
                    ServerExtensionsRef.Add(MyServerExtension)

                End While

                ' The reader is closed after the loop ends, so zero rows still reaches the success
                ' response below.
                MyDataReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", "The stored procedure ServerExtensionsGet executed successfully.")

                ' If the return code is zero, the Service Extensions were correctly retrieved.
                ResultRef.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionsGet")

            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", "The stored procedure ServerExtensionsGet failed with the following exceptions...")

            ' Automatically, an error response xml is appended with the correct parameters.
            ResultRef.SetResponse(Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionsGet")

            ' Create serialised errors.
            For Each MyError As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", MyError.Procedure, MyError.Number, MyError.Message))

            Next

            ' The server id is included in AdvancedErrors so the failing query can be identified
            ' from the result alone.
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Server Extensions (Server Id: {0}): {1}", ServerId, ex.StackTrace)

        Finally
            ' Clean up.
            If Not MyDataReader Is Nothing Then MyDataReader.Dispose()

            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
                MyConnection.Dispose()
            End If

        End Try

        Return ResultRef

    End Function

    ''' <summary>
    ''' Asks the LatestServerExtensionGet procedure for the stored extension with this GUID whose
    ''' methods include one called Name; which row counts as latest is decided by the procedure.
    ''' Only the first row is read. When there is no row, ServerExtensionRef is left unchanged,
    ''' which is why UpdateServerExtension sets its variable to Nothing before each call.
    ''' </summary>
    Friend Shared Function GetLatestServerExtensionUsingMethod( _
                                ByVal ExtensionGuid As System.Guid, _
                                ByVal Name As String, _
                                ByRef ServerExtensionRef As ServerExtension) As Helm.Response.Result

        Dim ResultRef As New Helm.Response.Result
        Dim MyConnection As New SqlConnection
        Dim MyDataReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServerExtensionUsingMethod", String.Format("Attempting to retrieve the latest Server Extension containing the method {0}.", Name))

        MyConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            MyConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServerExtensionUsingMethod", String.Format("Executing stored procedure LatestServerExtensionGet with parameters (@ExtensionGuid: {0}, @MethodName: {1}).", ExtensionGuid.ToString(), Name))

            ' The method name is passed as the second key next to the extension GUID; version and
            ' server id are not part of this lookup.
            Dim ReturnCode As Integer = Helm4DB.LatestServerExtensionGet(MyConnection, ExtensionGuid, Name, MyDataReader)

            If ReturnCode = 0 Then

                ' Read the result.
                If MyDataReader.Read() Then

                    ' Create the Server Extension.
                    ServerExtensionRef = New ServerExtension(DirectCast(MyDataReader.Item("ExtensionGuid"), System.Guid), _
                                CType(MyDataReader.Item("Version"), String), _
                                CType(MyDataReader.Item("ServerId"), Integer), _
                                CType(MyDataReader.Item("Name"), String), _
                                CType(MyDataReader.Item("FriendlyName"), String), _
                                New Date(MyDataReader.Item("CreationDate"), DateTimeKind.Utc), _
                                New Date(MyDataReader.Item("LastModifiedDate"), DateTimeKind.Utc))

                    ' Clean up.
                    MyDataReader.Close()

                End If

                ' As in GetExtension, this is logged and reported as success for any zero return
                ' code, found or not.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServerExtensionUsingMethod", "The stored procedure LatestServerExtensionGet executed successfully.")

                ' If the return code is zero, the Server Extension object was correctly retrieved.
                ResultRef.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestServerExtensionGet")

            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServerExtensionUsingMethod", "The stored procedure LatestServerExtensionGet failed with the following exceptions...")

            ' Automatically, an error response xml is appended with the correct parameters.
            ResultRef.SetResponse(Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestServerExtensionGet")

            ' Create serialised errors.
            For Each MyError As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServerExtensionUsingMethod", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", MyError.Procedure, MyError.Number, MyError.Message))

            Next

            ' AdvancedErrors carries the method name used in the lookup.
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a the latest Server Extension using method (Name: {0}): {1}", Name, ex.StackTrace)

        Finally
            ' Clean up.
            If Not MyDataReader Is Nothing Then MyDataReader.Dispose()

            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
                MyConnection.Dispose()
            End If

        End Try

        Return ResultRef

    End Function

    ''' <summary>
    ''' Chooses between insert and update by the object's flags: IsNew inserts through
    ''' ServerExtensionAdd, and otherwise IsDirty updates through ServerExtensionUpdate. When
    ''' neither flag is set, no database call is made and a result with no response is returned. The
    ''' flags are cleared only after a zero return code, so a failed save can be retried with the
    ''' same object. On success the result's string holds the extension's Key.
    ''' </summary>
    Friend Shared Function Save(ByRef ServerExtensionRef As ServerExtension) As Helm.Response.Result

        Dim ResultRef As New Helm.Response.Result
        Dim MyConnection As New SqlConnection
        ' Used only to build the parameter text for the debug log; it is not sent to the database.
        Dim ParameterEnumeration As New Text.StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Server Extension data to the database.")

        If ServerExtensionRef.IsNew Then

            MyConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

            Try

                ' The logged parameters match what is sent: the creation date appears as a tick
                ' count, not as a formatted date.
                ParameterEnumeration.AppendFormat("(@ExtensionGuid: {0}, @Version: {1}, ", ServerExtensionRef.ExtensionGuid.ToString(), ServerExtensionRef.Version)
                ParameterEnumeration.AppendFormat("@ServerId: {0}, @CreationDate: {1})", ServerExtensionRef.ServerId, ServerExtensionRef.CreationDateUTC.Ticks)

                MyConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServerExtensionAdd with parameters {0}.", ParameterEnumeration.ToString()))

                ' Create the Server Extension.
                Dim ReturnCode As Integer
                Dim NewId As Integer

                ' The insert sends only GUID, version, server id and creation ticks; Name and
                ' FriendlyName are not part of this call.
                ReturnCode = Helm4DB.ServerExtensionAdd( _
                                        MyConnection, _
                                        ServerExtensionRef.ExtensionGuid, _
                                        ServerExtensionRef.Version, _
                                        ServerExtensionRef.ServerId, _
                                        ServerExtensionRef.CreationDateUTC.Ticks, _
                                        NewId)

                If ReturnCode = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerExtensionAdd executed successfully.")

                    ' Create a success response.
                    ResultRef.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionAdd")
                    ' The extension's Key is put on the result so callers can identify the saved
                    ' record without holding the object.
                    ResultRef.SetString(ServerExtensionRef.Key)

                    ' Clearing both flags means a second Save on an unchanged object does nothing.
                    ServerExtensionRef.IsNew = False
                    ServerExtensionRef.IsDirty = False
                End If

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerExtensionAdd failed with the following exceptions...")

                ' Automatically, an error response xml is appended with the correct parameters.
                ResultRef.SetResponse(Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionAdd")

                ' Create serialised errors.
                For Each MyError As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", MyError.Procedure, MyError.Number, MyError.Message))

                Next

                ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to add a Server Extension: {0}", ex.StackTrace)

            Finally
                ' Clean up.
                If MyConnection.State = ConnectionState.Open Then
                    MyConnection.Close()
                    MyConnection.Dispose()
                End If

            End Try

        Else

            ' An existing record is written only when it has been marked dirty.
            If ServerExtensionRef.IsDirty Then

                MyConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

                Try

                    ParameterEnumeration.AppendFormat("(@ExtensionGuid: {0}, @Version: {1}, ", ServerExtensionRef.ExtensionGuid.ToString(), ServerExtensionRef.Version)
                    ' For an update the last-modified ticks are sent in place of the creation
                    ' ticks, with the same GUID, version and server id.
                    ParameterEnumeration.AppendFormat("@ServerId: {0}, @LastModifiedDate: {1})", ServerExtensionRef.ServerId, ServerExtensionRef.LastModifiedDateUTC.Ticks)

                    MyConnection.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServerExtensionUpdate with parameters {0}.", ParameterEnumeration.ToString()))

                    ' Update the Server Extension.
                    Dim ReturnCode As Integer
                    Dim AffectedRows As Integer

                    ' AffectedRows is filled by the wrapper, but success is judged by the return
                    ' code alone.
                    ReturnCode = Helm4DB.ServerExtensionUpdate( _
                                            MyConnection, _
                                            ServerExtensionRef.ExtensionGuid, _
                                            ServerExtensionRef.Version, _
                                            ServerExtensionRef.ServerId, _
                                            ServerExtensionRef.LastModifiedDateUTC.Ticks, _
                                            AffectedRows)

                    If ReturnCode = 0 Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerExtensionUpdate executed successfully.")

                        ' Create a success response.
                        ResultRef.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionUpdate")

                        ' As in the insert branch, the Key goes on the result and the flags are
                        ' cleared only on a zero return code.
                        ResultRef.SetString(ServerExtensionRef.Key)

                        ServerExtensionRef.IsNew = False
                        ServerExtensionRef.IsDirty = False

                    End If

                Catch ex As SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerExtensionUpdate failed with the following exceptions...")

                    ' Automatically, an error response xml is appended with the correct parameters.
                    ResultRef.SetResponse(Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionUpdate")

                    ' Create serialised errors.
                    For Each MyError As SqlError In ex.Errors

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", MyError.Procedure, MyError.Number, MyError.Message))

                    Next

                    ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to update a ServerExtension: {0}", ex.StackTrace)

                Finally
                    ' Clean up.
                    If MyConnection.State = ConnectionState.Open Then
                        MyConnection.Close()
                        MyConnection.Dispose()
                    End If

                End Try

            End If

        End If

        Return ResultRef

    End Function

    ''' <summary>
    ''' Deletes the row keyed by the extension's GUID, version and server id. The ByRef argument is
    ''' not changed, and the in-memory object keeps its values. A zero return code gives a success
    ''' response carrying the Key; any other code returns a result with its Status left as
    ''' constructed. Only SqlException is caught.
    ''' </summary>
    Friend Shared Function Delete(ByRef ServerExtensionRef As ServerExtension) As Helm.Response.Result

        Dim ResultRef As New Helm.Response.Result
        Dim MyConnection As New SqlConnection
        Dim IsClean As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Server Extension from the database.")

        MyConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            MyConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ServerExtensionDelete with parameters (@ExtensionGuid: {0}, @Version: {1}, @ServerId: {2}).", ServerExtensionRef.ExtensionGuid.ToString(), ServerExtensionRef.Version, ServerExtensionRef.ServerId))

            Dim ReturnCode As Integer
            Dim AffectedRows As Integer

            ' Delete the server extension.
            ReturnCode = Helm4DB.ServerExtensionDelete(MyConnection, ServerExtensionRef.ExtensionGuid, ServerExtensionRef.Version, ServerExtensionRef.ServerId, AffectedRows)

            ' IsClean records the zero return code, and SetResponse below then sets the full
            ' success response.
            If ReturnCode = 0 Then
                IsClean = True
                ResultRef.Status = Response.ResponseStatus.Success
            End If

            If IsClean Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServerExtensionDelete executed successfully.")

                ' Create a success response.
                ResultRef.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionDelete")

                ' The deleted extension's Key is returned in the result string, as Save does.
                ResultRef.SetString(ServerExtensionRef.Key)

            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServerExtensionDelete failed with the following exceptions...")

            ' Automatically, an error response xml is appended with the correct parameters.
            ResultRef.SetResponse(Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionDelete")

            ' Create serialised errors.
            For Each MyError As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", MyError.Procedure, MyError.Number, MyError.Message))

            Next

            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Server Extension: {0}", ex.StackTrace)

        Finally
            ' Clean up.
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
                MyConnection.Dispose()
            End If

        End Try

        Return ResultRef

    End Function

    ''' <summary>
    ''' Sends one GetServerExtensions broker task to the server and parses the XML it returns into
    ''' ServerExtension objects, appended to the caller's collection. Each server_extension element
    ''' is parsed in its own Try, so a malformed one adds a ServerExtensionError child and the loop
    ''' moves on to the next. The returned object is the broker's own result, with any such children
    ''' attached. When the broker fails, nothing is parsed and that result is returned as it came.
    ''' </summary>
    Friend Shared Function RetrieveServerExtensions( _
                            ByRef ServerRef As Server, _
                            ByRef ServerExtensionsRef As ServerExtensionCollection, _
                            ByVal IsSynchronising As Boolean) As Helm.Response.Result

        Dim ResultRef As Helm.Response.Result = Nothing
        Dim SubResultRef As Helm.Response.Result = Nothing
        Dim Tasks As New TaskCollection
        Dim MyConfigXml As Xml.XmlDocument = Nothing
        Dim MyServerExtensionNodeList As Xml.XmlNodeList = Nothing
        Dim MyConfigAssemblyNode As Xml.XmlNode = Nothing
        Dim MyConfigSettingsNode As Xml.XmlNode = Nothing
        Dim MyConfigMethodNode As Xml.XmlNode = Nothing
        Dim Name As String = String.Empty
        Dim Guid As System.Guid = Nothing
        Dim Version As String = String.Empty
        Dim FriendlyName As String = String.Empty
        Dim ServerExtension As ServerExtension = Nothing
        Dim MyConfigMethodNodeList As Xml.XmlNodeList = Nothing
        Dim Method As ServerExtensionMethod = Nothing
        Dim MyConfigParameterNodeList As Xml.XmlNodeList = Nothing
        Dim ParameterName As String = String.Empty
        Dim ParameterFriendlyName As String = String.Empty
        Dim ParameterType As String = String.Empty
        Dim ParameterReferenceGuid As System.Guid
        Dim ParameterRegex As Text.RegularExpressions.Regex = Nothing
        Dim ParameterMinimumValue As Integer
        Dim ParameterMaximumValue As Integer
        Dim ParameterDefaultValue As String = String.Empty
        Dim ParameterPossibleValues As String = String.Empty
        Dim ParameterIsRequired As Boolean
        Dim ParameterAllowTagText As Boolean = False
        Dim ParameterPermittedTags As String = String.Empty
        ' Taken once before the loop, so every extension built here carries the same
        ' retrieval-time dates rather than dates from the XML, unlike RetrieveServerExtension.
        Dim CreationDate As Date = Date.UtcNow
        Dim LastModifiedDate As Date = Date.UtcNow
        Dim MethodIsReadOnly As Boolean = False
        Dim MethodFriendlyName As String = String.Empty

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensions", String.Format("Attemptinng to retrieve Server Extensions from Server (Ip Address: {0}, NetBios Name: {1}, Is Synchronising: {2}).", ServerRef.CommunicationIp, ServerRef.Name, IsSynchronising.ToString()))

        ' Add task to get an extension from the remote Control Server.
        Tasks.Add("GetServerExtensions", ServerRef, Nothing, IsSynchronising)

        ' Execute the tasks.
        ResultRef = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

        ' If it is transferred correctly, add it to the collection.
        If ResultRef.Status = Response.ResponseStatus.Success Then

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensions", "Successfully retrieved Server Extensions.")

            ' The XPath is relative to the document, so the root element must be
            ' server_extensions; any other root yields an empty list and a success with nothing
            ' added.
            MyConfigXml = ResultRef.GetXml()
            MyServerExtensionNodeList = MyConfigXml.SelectNodes("server_extensions/server_extension")

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensions", String.Format("Successfully retrieved {0} Server Extensions from remote Server.", MyServerExtensionNodeList.Count))

            For Each MyServerExtensionNode As Xml.XmlNode In MyServerExtensionNodeList

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensions", "Processing Server Extension data.")

                Try
                    ' Get configuration and settings.
                    MyConfigAssemblyNode = MyServerExtensionNode.SelectSingleNode("./configuration/assembly")
                    ' Both nodes are required. A missing assembly node fails at the Name read, and
                    ' a missing settings node fails when its methods are selected. Either failure
                    ' goes to the Catch below and affects only this extension.
                    MyConfigSettingsNode = MyServerExtensionNode.SelectSingleNode("./configuration/settings")

                    ' Name and Guid are attributes of the assembly element, and Guid must be in a
                    ' format System.Guid accepts or a FormatException ends this extension. Version
                    ' and FriendlyName come from property children matched by their Name
                    ' attribute; a missing property makes SelectSingleNode return Nothing and the
                    ' read throws.
                    Name = MyConfigAssemblyNode.Attributes.Item("Name").Value
                    Guid = New System.Guid(MyConfigAssemblyNode.Attributes.Item("Guid").Value)
                    Version = MyConfigAssemblyNode.SelectSingleNode("./properties/property[@Name='Version']").Attributes.Item("Value").Value
                    FriendlyName = MyConfigAssemblyNode.SelectSingleNode("./properties/property[@Name='FriendlyName']").Attributes.Item("Value").Value

                    ' Construct the Extension.
                    ServerExtension = New ServerExtension(Guid, Version, ServerRef.ServerId, Name, FriendlyName, CreationDate, LastModifiedDate)

                    ' Now add the methods.
                    MyConfigMethodNodeList = MyConfigSettingsNode.SelectNodes("./public_methods/method")

                    ' MyConfigMethodNode is declared at the top and reused, so after the loop it
                    ' holds the last method element.
                    For Each MyConfigMethodNode In MyConfigMethodNodeList
                        ' A missing FriendlyName attribute becomes the marker text instead of
                        ' Nothing; an attribute present but empty stays empty.
                        If MyConfigMethodNode.Attributes("FriendlyName") Is Nothing Then

                            MethodFriendlyName = "!$%NULL%$!"
                        Else
                            MethodFriendlyName = MyConfigMethodNode.Attributes("FriendlyName").Value
                        End If

                        ' IsReadOnly is optional, but when present Boolean.Parse accepts only True
                        ' or False in any letter case, so a value like 1 throws FormatException
                        ' and drops the whole extension.
                        If MyConfigMethodNode.Attributes("IsReadOnly") Is Nothing Then
                            MethodIsReadOnly = False
                        Else
                            MethodIsReadOnly = Boolean.Parse(MyConfigMethodNode.Attributes("IsReadOnly").Value)
                        End If

                        ' The Name attribute is required for each method; AddMethod returns the
                        ' new method so the parameter loops below can attach to it.
                        Method = ServerExtension.AddMethod(MyConfigMethodNode.Attributes.Item("Name").Value, MethodFriendlyName, MethodIsReadOnly)
                        MyConfigParameterNodeList = MyConfigMethodNode.SelectNodes("./parameters/parameter")

                        ' Now add the parameters.
                        For Each MyConfigParameterNode As Xml.XmlNode In MyConfigParameterNodeList

                            ' Name, FriendlyName and Type are required for an ordinary parameter:
                            ' Attributes.Item returns Nothing for a missing one and reading Value
                            ' throws. This differs from methods, where FriendlyName is optional.
                            ParameterName = MyConfigParameterNode.Attributes.Item("Name").Value
                            ParameterFriendlyName = MyConfigParameterNode.Attributes.Item("FriendlyName").Value
                            ParameterType = MyConfigParameterNode.Attributes.Item("Type").Value

                            ' The pattern is compiled here, so an invalid regular expression
                            ' throws ArgumentException and fails the extension; absent or empty
                            ' means no regex.
                            If MyConfigParameterNode.Attributes.Item("RegularExpression") Is Nothing OrElse _
                                    MyConfigParameterNode.Attributes.Item("RegularExpression").Value = String.Empty Then
                                ParameterRegex = Nothing
                            Else
                                ParameterRegex = New Text.RegularExpressions.Regex(MyConfigParameterNode.Attributes.Item("RegularExpression").Value)
                            End If

                            ' Absent or empty gives -1. Otherwise Integer.Parse applies: "10"
                            ' gives 10, "ten" throws FormatException, and "2147483648" throws
                            ' OverflowException, each failing the extension.
                            If MyConfigParameterNode.Attributes.Item("MinimumValue") Is Nothing OrElse _
                                MyConfigParameterNode.Attributes.Item("MinimumValue").Value = String.Empty Then
                                ParameterMinimumValue = -1
                            Else
                                ParameterMinimumValue = Integer.Parse(MyConfigParameterNode.Attributes.Item("MinimumValue").Value)
                            End If

                            If MyConfigParameterNode.Attributes.Item("MaximumValue") Is Nothing OrElse _
                                    MyConfigParameterNode.Attributes.Item("MaximumValue").Value = String.Empty Then
                                ParameterMaximumValue = -1
                            Else
                                ParameterMaximumValue = Integer.Parse(MyConfigParameterNode.Attributes.Item("MaximumValue").Value)
                            End If

                            If MyConfigParameterNode.Attributes.Item("DefaultValue") Is Nothing OrElse _
                                    MyConfigParameterNode.Attributes.Item("DefaultValue").Value = String.Empty Then
                                ParameterDefaultValue = String.Empty
                            Else
                                ParameterDefaultValue = MyConfigParameterNode.Attributes.Item("DefaultValue").Value
                            End If

                            ' PossibleValues falls back to the marker text, while an absent
                            ' DefaultValue above falls back to an empty string; the two fields are
                            ' not defaulted alike.
                            If MyConfigParameterNode.Attributes.Item("PossibleValues") Is Nothing OrElse _
                                    MyConfigParameterNode.Attributes.Item("PossibleValues").Value = String.Empty Then
                                ParameterPossibleValues = "!$%NULL%$!"
                            Else
                                ParameterPossibleValues = MyConfigParameterNode.Attributes.Item("PossibleValues").Value
                            End If
                            ' CType from String to Boolean accepts True or False and numeric text,
                            ' so "1" gives True and "0" gives False. An attribute present but
                            ' empty throws InvalidCastException, unlike the optional numeric
                            ' fields, which treat empty as absent.
                            If MyConfigParameterNode.Attributes.Item("IsRequired") Is Nothing Then
                                ParameterIsRequired = False
                            Else
                                ParameterIsRequired = CType(MyConfigParameterNode.Attributes.Item("IsRequired").Value, Boolean)
                            End If
                            ' The ShowTagText attribute supplies the parameter's AllowTagText
                            ' value; absent or empty means False.
                            If MyConfigParameterNode.Attributes.Item("ShowTagText") Is Nothing OrElse _
                                MyConfigParameterNode.Attributes.Item("ShowTagText").Value = String.Empty Then
                                ParameterAllowTagText = False
                            Else
                                ParameterAllowTagText = Boolean.Parse(MyConfigParameterNode.Attributes.Item("ShowTagText").Value)
                            End If

                            ' The variable is reused across parameters, so it is reset each time;
                            ' without this, a parameter with tag text but no PermittedTags would
                            ' inherit the previous parameter's tags.
                            ParameterPermittedTags = String.Empty
                            If ParameterAllowTagText Then
                                If Not (MyConfigParameterNode.Attributes.Item("PermittedTags") Is Nothing OrElse _
                                        MyConfigParameterNode.Attributes.Item("PermittedTags").Value = String.Empty) Then
                                    ParameterPermittedTags = MyConfigParameterNode.Attributes.Item("PermittedTags").Value
                                End If
                            End If

                            ' Ordinary parameters carry Guid.Empty as their reference GUID, while
                            ' reference parameters below carry the parsed ReferenceGuid.
                            Method.AddParameter(ParameterName, ParameterFriendlyName, ParameterType, System.Guid.Empty, ParameterRegex, ParameterMinimumValue, ParameterMaximumValue, ParameterDefaultValue, ParameterPossibleValues, ParameterIsRequired, ParameterAllowTagText, ParameterPermittedTags)
                        Next

                        ' Now add reference parameters.
                        MyConfigParameterNodeList = MyConfigMethodNode.SelectNodes("./parameters/reference_parameter")
                        ' Reference parameters are added after all ordinary ones, so within a
                        ' method the ordinary parameters come first in insertion order.
                        For Each MyConfigParameterNode As Xml.XmlNode In MyConfigParameterNodeList

                            ParameterName = MyConfigParameterNode.Attributes.Item("Name").Value
                            ' ReferenceGuid is required and must parse as a GUID; a missing or
                            ' malformed value fails the extension.
                            ParameterReferenceGuid = New System.Guid(MyConfigParameterNode.Attributes.Item("ReferenceGuid").Value)
                            ParameterType = MyConfigParameterNode.Attributes.Item("Type").Value

                            If MyConfigParameterNode.Attributes.Item("IsRequired") Is Nothing Then
                                ParameterIsRequired = False
                            Else
                                ParameterIsRequired = CType(MyConfigParameterNode.Attributes.Item("IsRequired").Value, Boolean)
                            End If

                            ' Only Name, Type, ReferenceGuid and IsRequired come from the XML.
                            ' Friendly name, default value and possible values get the marker
                            ' text, the bounds get VoidInteger, there is no regex, and tag text is
                            ' off.
                            Method.AddParameter(ParameterName, "!$%NULL%$!", ParameterType, ParameterReferenceGuid, Nothing, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, "!$%NULL%$!", "!$%NULL%$!", ParameterIsRequired, False, String.Empty)

                        Next
                    Next

                    ' The extension is added only after all its methods and parameters parse, so
                    ' one that fails partway is never in the collection.
                    ServerExtensionsRef.Add(ServerExtension)

                Catch err As Exception
                    ' Only the exception message is logged; the child result below records the
                    ' failure for the caller.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensions", String.Format("The exception {0} occurred while attempting to retrieve a Server Extension.", err.Message))
                    SubResultRef = New Helm.Response.Result
                    SubResultRef.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionError", String.Format("serverextensionname={0}", Name))
                    SubResultRef.AdvancedErrors = String.Format("The Server Extension: (Name: {0}, Guid: {1}, Version: {2} has an invalid Config XML document.", Name, Guid.ToString(), Version)
                    ' The failure becomes a child of the broker result, whose own Status is not
                    ' changed here.
                    ResultRef.AppendChild(SubResultRef)

                End Try
            Next

        Else

            ' Only logged; the broker's failure result is returned unchanged and the collection is
            ' left untouched.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensions", "Failed to retrieve Server Extensions from remote Server due to an error in the Broker.")

        End If

        Return ResultRef

    End Function

    ''' <summary>
    ''' Reconciles a stored extension with the definition on its remote server. Either reference may
    ''' be Nothing: a missing virtual extension is fetched remotely, and a missing stored one is
    ''' loaded from the database or created together with its provider. When a refresh is due, it
    ''' updates the version, syncs module methods, server extension methods and their parameters,
    ''' deletes entries absent remotely, and refreshes interface files. It finishes by writing the
    ''' config file. Each stage runs only while AllStatus is still Success.
    ''' </summary>
    Friend Shared Function UpdateServerExtension( _
                            ByRef StoredServerExtensionRef As ServerExtension, _
                            ByRef VirtualServerExtensionRef As ServerExtension, _
                            ByRef ParentServerRef As Server, _
                            ByVal ForceRefresh As Boolean, _
                            ByVal IsSynchronising As Boolean, _
                            ByVal IsParentRefreshing As Boolean) As Helm.Response.Result

        Dim ResultRef As New Helm.Response.Result
        Dim SubResultRef As Helm.Response.Result = Nothing
        Dim MethodIndex As Integer
        Dim IsRefreshRequired As Boolean = True
        Dim SynchronisationVersion As String
        Dim StoredModuleMethodRef As ModuleMethod = Nothing
        Dim CachedProviderMethodParameterRef As ProviderMethodParameter
        Dim LastSynchronisedTicks As Long
        Dim StoredVsrvMethodRef As ServerExtensionMethod
        Dim StoredVsrvMethodParameterRef As ServerExtensionMethodParameter
        Dim ProcessedVirtualServerExtensionMethodsList As New List(Of String)
        Dim StoredServerExtensionMethodRef As ServerExtensionMethod = Nothing
        Dim StoredServerExtensionMethodParameterRef As ServerExtensionMethodParameter = Nothing
        Dim ProcessedVirtualServerExtensionMethodParametersList As New List(Of String)
        Dim VirtualServerExtensionMethodParameterIndex As Integer = 0
        Dim LatestServerExtensionRef As ServerExtension = Nothing
        Dim ServerInterfacePath As String = String.Empty
        Dim ServerVersionDirectories As List(Of String) = Nothing
        Dim DirectoryPath As String = String.Empty
        Dim VersionDirectories As String()
        Dim VersionDirectory As String = String.Empty
        Dim Exception As Exception = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Starting update of Server Extension (Force Refresh: {0}, Is Synchronising: {1}).", ForceRefresh.ToString(), IsSynchronising.ToString()))

        ' When the parent server is already synchronising and this call is not part of that
        ' refresh, nothing is changed and success with code 5 is returned. Calls made with
        ' IsParentRefreshing set are let through.
        If ParentServerRef.IsSynchronising AndAlso Not IsParentRefreshing Then

            ' If(Virtual, Stored) picks the virtual extension when it is not Nothing, otherwise
            ' the stored one, so the message works with either argument missing.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Unable to start refresh for Server Extension {0} as a refresh is currentl being performed on the parent Server.", If(VirtualServerExtensionRef, StoredServerExtensionRef).Key))

            ResultRef.SetResponse(Response.ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionSuccess", String.Format("serverextensionname={0}", If(VirtualServerExtensionRef, StoredServerExtensionRef).Name))

        Else
            Try

                ' OverridePermissionChecks lives on the CoreEngine singleton, so it affects
                ' everything using that instance. Only a call made outside a parent refresh sets
                ' it, and the matching Finally clears it, so an exception never leaves it on.
                ' Calls inside a parent refresh leave the flag alone.
                If Not IsParentRefreshing Then

                    ' Override permission checks.
                    CoreEngine.GetInstance().OverridePermissionChecks = True

                End If

                ' The remote fetch always passes True for its synchronising flag here, whatever
                ' IsSynchronising holds.
                If VirtualServerExtensionRef Is Nothing Then

                    ' Retrieve the Virtual Server Extension from the remote Control Server.
                    SubResultRef = ServerExtensionEngine.RetrieveServerExtension(ParentServerRef, StoredServerExtensionRef.ExtensionGuid, StoredServerExtensionRef.Version, VirtualServerExtensionRef, True)
                    ' Only a failure is kept. A remote document that parsed badly is reported as
                    ' children of a result whose own Status may still be Success, and AllStatus
                    ' below decides whether to continue.
                    If SubResultRef.Status = Response.ResponseStatus.Failure Then
                        ResultRef.AppendChild(SubResultRef)
                    End If

                ElseIf StoredServerExtensionRef Is Nothing Then
                    ' StoredServerExtensionRef is Nothing going in, and GetExtension leaves it
                    ' Nothing when no row matches, so the check below means "not stored yet".
                    SubResultRef = ServerExtensionEngine.GetExtension(VirtualServerExtensionRef.ExtensionGuid, _
                                                                        VirtualServerExtensionRef.Version, _
                                                                        VirtualServerExtensionRef.ServerId, _
                                                                        StoredServerExtensionRef)

                    If SubResultRef.Status = Response.ResponseStatus.Success AndAlso StoredServerExtensionRef Is Nothing Then

                        ' A provider is created only when none exists for this GUID, with the
                        ' literal values 200 and False. When one exists, SubResultRef still holds
                        ' the successful GetExtension result, so the check below passes.
                        If Not ProviderEngine.CheckProviderExists(VirtualServerExtensionRef.ExtensionGuid) Then

                            SubResultRef = ProviderEngine.Save(VirtualServerExtensionRef.ExtensionGuid, _
                                                200, _
                                                VirtualServerExtensionRef.OnlineServiceType.Code, _
                                                VirtualServerExtensionRef.Name, _
                                                VirtualServerExtensionRef.FriendlyName, _
                                                False, _
                                                VirtualServerExtensionRef.Version)

                        End If

                        If SubResultRef.Status = Response.ResponseStatus.Success Then

                            ' Create assigns StoredServerExtensionRef, so the stored reference is
                            ' set from here on, even if the config-file step inside Create failed.
                            SubResultRef = ServerExtensionEngine.Create(VirtualServerExtensionRef.ExtensionGuid, _
                                                                        VirtualServerExtensionRef.Version, _
                                                                        VirtualServerExtensionRef.ServerId, _
                                                                        VirtualServerExtensionRef.Name, _
                                                                        VirtualServerExtensionRef.FriendlyName, _
                                                                        StoredServerExtensionRef)

                            If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                ResultRef.AppendChild(SubResultRef)
                            End If

                        Else
                            ResultRef.AppendChild(SubResultRef)
                        End If
                    End If
                End If

                ' AllStatus is checked, not Status, so any child failure appended above stops
                ' every later stage.
                If ResultRef.AllStatus = Response.ResponseStatus.Success Then

                    ' Synchronisation is required only if the LastSynchronisedDate of the stored Server Extension is greater
                    ' than that of the virtual Server Extension.
                    If Not ForceRefresh Then

                        ' Reads the LastSynchronisedDate attribute from this extension's
                        ' config-file entry. The entry and attribute must exist: a missing one
                        ' makes the read throw, and the outer Catch turns that into a Generic
                        ' failure.
                        SynchronisationVersion = CoreEngine.GetInstance.GetServerExtensionFromConfigFile(StoredServerExtensionRef.ParentServer, StoredServerExtensionRef.ExtensionGuid, StoredServerExtensionRef.Version).Attributes.Item("LastSynchronisedDate").Value

                        ' An empty attribute becomes -1, below any real tick count, so an
                        ' extension never synchronised is always refreshed.
                        If SynchronisationVersion = String.Empty Then
                            LastSynchronisedTicks = -1
                        Else
                            LastSynchronisedTicks = Long.Parse(SynchronisationVersion)
                        End If

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("The Server Extension was last synchronised by a Control Server at {0}.", StoredServerExtensionRef.ParentServer.LastSynchronisedDateUTC.ToString("yyyy-MM-dd HH:mm:ss.ff")))

                        ' For example, with the attribute at 5000 ticks and the server's last sync
                        ' at 4000, 4000 <= 5000 skips the refresh; with the server at 6000, the
                        ' refresh runs.
                        If StoredServerExtensionRef.ParentServer.LastSynchronisedDateUTC.Ticks <= LastSynchronisedTicks Then
                            IsRefreshRequired = False
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "The Service Extension does not require synchronisation.")
                        End If
                    End If

                    If IsRefreshRequired Then

                        ' The stored extension takes the remote version when the two differ or on
                        ' a forced refresh, then is saved.
                        If Not StoredServerExtensionRef.Version = VirtualServerExtensionRef.Version OrElse ForceRefresh Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Remote Server Extension version: {0}, stored Server Extension version: {1}.", VirtualServerExtensionRef.Version, StoredServerExtensionRef.Version))

                            StoredServerExtensionRef.SetVersion(VirtualServerExtensionRef.Version)

                            SubResultRef = StoredServerExtensionRef.Save()
                            If SubResultRef.Status = Response.ResponseStatus.Success Then
                                ' The server's config settings are updated only outside a parent
                                ' refresh.
                                If Not IsParentRefreshing Then
                                    SubResultRef = StoredServerExtensionRef.ParentServer.UpdateConfigSettings()
                                End If
                            End If

                            ' SubResultRef is either the failed Save or the UpdateConfigSettings
                            ' result, whichever ran last.
                            If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                ResultRef.AppendChild(SubResultRef)
                            End If
                        End If

                        If ResultRef.AllStatus = Response.ResponseStatus.Success AndAlso ForceRefresh Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Starting deletion of all existing Server Extension Methods for forced refresh.")

                            ' This loop stops when Methods is empty, so it depends on each
                            ' Delete removing item 0 from the collection. A failed Delete is
                            ' appended to the result and ends the loop.
                            Do While StoredServerExtensionRef.Methods.Count <> 0

                                ' Item 0 is taken every time, which depends on each Delete
                                ' removing the method from Methods.
                                SubResultRef = StoredServerExtensionRef.Methods.Item(0).Delete()
                                If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Failed to delete Server Extension Method (Key {0}).", StoredServerExtensionRef.Key))
                                    ResultRef.AppendChild(SubResultRef)
                                    Exit Do
                                End If
                            Loop

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Completed deletion of Server Extension Methods for forced refresh.")

                        End If


                        If ResultRef.AllStatus = Response.ResponseStatus.Success Then

                            ' Each virtual method is recorded as ModuleGuid|Name before any work
                            ' on it, so the removal pass below keeps a stored method with the same
                            ' key even if this method's sync fails. For example, a method Start in
                            ' module G is recorded as "G|Start".
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Starting Server Extension Method synchronisation.")

                            ' Iterate though all Virtual Server Extension Methods.
                            For Each StoredVsrvMethodRef In VirtualServerExtensionRef.Methods

                                ' Add the processed Method to the list.
                                ProcessedVirtualServerExtensionMethodsList.Add(String.Format("{0}|{1}", StoredVsrvMethodRef.ModuleGuid.ToString(), StoredVsrvMethodRef.Name))

                                ' The module method is looked up by extension GUID and method name
                                ' only, not by version or server, so it is shared by every stored
                                ' extension with that GUID.
                                SubResultRef = ModuleMethodEngine.GetInstance().GetMethod(VirtualServerExtensionRef.ExtensionGuid, StoredVsrvMethodRef.Name, StoredModuleMethodRef)

                                ' If there are no errors.
                                If SubResultRef.Status = Response.ResponseStatus.Success Then
                                    If StoredModuleMethodRef Is Nothing Then
                                        ' A missing module method is created from the virtual
                                        ' method's name, friendly name and read-only flag and
                                        ' returned through StoredModuleMethodRef.
                                        SubResultRef = ModuleMethodEngine.GetInstance().Create(VirtualServerExtensionRef.ExtensionGuid, StoredVsrvMethodRef.Name, StoredVsrvMethodRef.GetFriendlyName(False), StoredVsrvMethodRef.IsReadOnly, StoredModuleMethodRef)
                                    Else
                                        ' The shared module method is rewritten only when
                                        ' CompareDottedNumber, given the latest extension using it
                                        ' and then the stored extension, returns zero or less. A
                                        ' failed lookup is recorded by the check below. A lookup
                                        ' that finds no extension leaves the module method as it
                                        ' was.
                                        LatestServerExtensionRef = Nothing
                                        SubResultRef = ServerExtensionEngine.GetLatestServerExtensionUsingMethod(StoredServerExtensionRef.ExtensionGuid, StoredVsrvMethodRef.Name, LatestServerExtensionRef)
                                        If SubResultRef.Status = Response.ResponseStatus.Success AndAlso Not LatestServerExtensionRef Is Nothing AndAlso _
                                                SOLTAVIK.Base.Utility.CompareDottedNumber(LatestServerExtensionRef.Version, StoredServerExtensionRef.Version) <= 0 Then
                                            StoredModuleMethodRef.SetFriendlyName(StoredVsrvMethodRef.GetFriendlyName(False))
                                            StoredModuleMethodRef.SetReadOnly(StoredVsrvMethodRef.IsReadOnly)
                                            SubResultRef = StoredModuleMethodRef.Save()
                                        End If
                                    End If
                                End If

                                ' If there was an error, add it to the response.
                                If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                    ' Any failure from the module-method step is attached here,
                                    ' and the server extension method step below is then skipped
                                    ' for this method.
                                    ResultRef.AppendChild(SubResultRef)
                                End If

                                If SubResultRef.Status = Response.ResponseStatus.Success Then

                                    ' Only refresh existing Methods on a forced refresh.
                                    If StoredServerExtensionRef(StoredVsrvMethodRef.Name) Is Nothing OrElse ForceRefresh Then

                                        ' Create a new Server Extension Method...
                                        SubResultRef = ServerExtensionMethodEngine.GetInstance().Create(StoredServerExtensionRef.ExtensionGuid, StoredServerExtensionRef.Version, StoredServerExtensionRef.ServerId, StoredModuleMethodRef.MethodId, StoredVsrvMethodRef.Name, StoredVsrvMethodRef.GetFriendlyName(False), StoredVsrvMethodRef.IsReadOnly, StoredServerExtensionMethodRef)

                                        If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Failed to create Server Extension Method {0}.", StoredModuleMethodRef.Name))
                                            ResultRef.AppendChild(SubResultRef)
                                        End If

                                    Else
                                        ' The existing method is reused, and SubResultRef still
                                        ' holds the earlier success, so parameter sync proceeds.
                                        StoredServerExtensionMethodRef = StoredServerExtensionRef(StoredVsrvMethodRef.Name)
                                    End If

                                    ' If there are no errors.
                                    If SubResultRef.Status = Response.ResponseStatus.Success Then

                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Starting Server Extension Method Parameters synchronisation.")

                                        ' Iterate though all Virtual Server Extension Method Parameters...
                                        For Each StoredVsrvMethodParameterRef In StoredVsrvMethodRef.Parameters

                                            ' Find looks the parameter up by name among the module
                                            ' method's provider parameters and returns it through
                                            ' CachedProviderMethodParameterRef; these are shared
                                            ' by every extension using the module method.
                                            If StoredModuleMethodRef.Parameters.Find(StoredVsrvMethodParameterRef.Name, CachedProviderMethodParameterRef) Then

                                                ' Only refresh existing Method Parameters on a forced refresh or if version of the local Device Action is equal to or greater
                                                ' than the remote Device Action version.
                                                If Not (SOLTAVIK.Base.Utility.CompareDottedNumber(VirtualServerExtensionRef.Version, StoredServerExtensionRef.Version) < 0 AndAlso Not ForceRefresh) Then

                                                    ' Синхронизация Параметров Методов Расширений Серверов
                                                    CachedProviderMethodParameterRef.SetFriendlyName(StoredVsrvMethodParameterRef.GetFriendlyName(False))
                                                    ' Each field is copied from the virtual parameter
                                                    ' onto the shared provider parameter before one Save
                                                    ' writes them all.
                                                    CachedProviderMethodParameterRef.SetReferenceGuid(StoredVsrvMethodParameterRef.ReferenceGuid)
                                                    CachedProviderMethodParameterRef.SetType(StoredVsrvMethodParameterRef.Type)
                                                    CachedProviderMethodParameterRef.SetRegularExpression(StoredVsrvMethodParameterRef.RegularExpression)
                                                    CachedProviderMethodParameterRef.SetMinimumValue(StoredVsrvMethodParameterRef.MinimumValue)
                                                    CachedProviderMethodParameterRef.SetMaximumValue(StoredVsrvMethodParameterRef.MaximumValue)
                                                    CachedProviderMethodParameterRef.SetDefaultValue(StoredVsrvMethodParameterRef.DefaultValue)
                                                    CachedProviderMethodParameterRef.SetPossibleValues(StoredVsrvMethodParameterRef.PossibleValues)
                                                    CachedProviderMethodParameterRef.SetIsRequired(StoredVsrvMethodParameterRef.IsRequired)
                                                    CachedProviderMethodParameterRef.SetEnabledTags(StoredVsrvMethodParameterRef.AllowTagText)
                                                    CachedProviderMethodParameterRef.SetPermittedTags(StoredVsrvMethodParameterRef.PermittedTags)
                                                    SubResultRef = CachedProviderMethodParameterRef.Save()

                                                    If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                                        ResultRef.AppendChild(SubResultRef)
                                                    End If
                                                End If
                                            Else

                                                ' Cоздать Параметр Провайдера
                                                SubResultRef = ProviderMethodParameterEngine.Create(StoredServerExtensionMethodRef.MethodId, _
                                                                        StoredVsrvMethodParameterRef.Name, _
                                                                        StoredVsrvMethodParameterRef.GetFriendlyName(False), _
                                                                        StoredVsrvMethodParameterRef.Type, _
                                                                        StoredVsrvMethodParameterRef.ReferenceGuid, _
                                                                        StoredVsrvMethodParameterRef.RegularExpression, _
                                                                        StoredVsrvMethodParameterRef.MinimumValue, _
                                                                        StoredVsrvMethodParameterRef.MaximumValue, _
                                                                        StoredVsrvMethodParameterRef.DefaultValue, _
                                                                        StoredVsrvMethodParameterRef.PossibleValues, _
                                                                        StoredVsrvMethodParameterRef.IsRequired, _
                                                                        StoredVsrvMethodParameterRef.AllowTagText, _
                                                                        StoredVsrvMethodParameterRef.PermittedTags, _
                                                                        CachedProviderMethodParameterRef)

                                                ' The new provider parameter is created under the
                                                ' server extension method's MethodId and returned
                                                ' through CachedProviderMethodParameterRef, which
                                                ' the link step below uses.
                                                If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                                    ResultRef.AppendChild(SubResultRef)
                                                End If

                                            End If

                                            ' The server extension method's own parameter is
                                            ' looked up by the provider parameter's name, and a
                                            ' link is created only when none exists, so repeated
                                            ' runs do not add duplicates.
                                            StoredServerExtensionMethodParameterRef = StoredServerExtensionMethodRef(CachedProviderMethodParameterRef.Name)

                                            If StoredServerExtensionMethodParameterRef Is Nothing Then

                                                ' Синхронизация Параметров Методов Методов Расширений Серверов
                                                SubResultRef = ServerExtensionMethodParameterEngine.Create(StoredServerExtensionMethodRef, CachedProviderMethodParameterRef, StoredServerExtensionMethodParameterRef)

                                                If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Failed to create Parameter {0} for Server Extension Method Id {1}.", StoredVsrvMethodParameterRef.Name, StoredVsrvMethodRef.MethodId))
                                                    ResultRef.AppendChild(SubResultRef)
                                                End If

                                            End If

                                            ' The name is recorded whether or not the steps above
                                            ' succeeded, so the removal pass below keeps that
                                            ' parameter.
                                            ProcessedVirtualServerExtensionMethodParametersList.Add(CachedProviderMethodParameterRef.Name)

                                        Next

                                        ' Remove any unused parameters, however only do so if the current version of
                                        ' Device Actions was not in issue, i.e. preserve the parameters for the
                                        ' newer version.
                                        If ResultRef.AllStatus = Response.ResponseStatus.Success Then

                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Starting deletion of old Server Extension Method Parameters.")

                                            ' The index advances only past parameters that are
                                            ' kept or whose Delete failed. A successful Delete is
                                            ' relied on to remove the item from Parameters, so the
                                            ' same index then holds the next one. For example,
                                            ' with A, B and C where only B is in the list, A is
                                            ' deleted at 0, B is kept and the index moves to 1, C
                                            ' is deleted, and the loop ends.
                                            VirtualServerExtensionMethodParameterIndex = 0
                                            Do While VirtualServerExtensionMethodParameterIndex < StoredServerExtensionMethodRef.Parameters.Count

                                                StoredServerExtensionMethodParameterRef = StoredServerExtensionMethodRef.Parameters.Item(VirtualServerExtensionMethodParameterIndex)

                                                If ProcessedVirtualServerExtensionMethodParametersList.Contains(StoredServerExtensionMethodParameterRef.Name) Then
                                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("The parameter {0} is still in use for method {1} for Server Extension {2}.", StoredServerExtensionMethodParameterRef.Name, StoredServerExtensionMethodParameterRef.Name, StoredServerExtensionRef.Key))
                                                    VirtualServerExtensionMethodParameterIndex += 1
                                                Else

                                                    SubResultRef = StoredServerExtensionMethodParameterRef.Delete()
                                                    If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                                        ResultRef.AppendChild(SubResultRef)
                                                        ' A failed Delete is skipped over so the pass
                                                        ' continues with the rest, unlike the method removal
                                                        ' pass, which stops.
                                                        VirtualServerExtensionMethodParameterIndex += 1
                                                    End If

                                                End If

                                            Loop

                                            ' The list is cleared per method so the next method's
                                            ' parameters are judged only against its own virtual
                                            ' parameters.
                                            ProcessedVirtualServerExtensionMethodParametersList.Clear()

                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Completed deletion of old Server Extension Method Parameters.")

                                        End If
                                    End If
                                End If
                            Next

                            ' Remove any unused Methods.
                            If ResultRef.AllStatus = Response.ResponseStatus.Success Then
                                ' Stored methods are matched by the same ModuleGuid|Name key
                                ' recorded above; the index rules follow the parameter pass,
                                ' except that a failed Delete ends the loop.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Starting deletion of old Server Extension Methods.")

                                MethodIndex = 0
                                Do While MethodIndex < StoredServerExtensionRef.Methods.Count

                                    StoredVsrvMethodRef = StoredServerExtensionRef.Methods.Item(MethodIndex)

                                    If ProcessedVirtualServerExtensionMethodsList.Contains(String.Format("{0}|{1}", StoredVsrvMethodRef.ModuleGuid.ToString(), StoredVsrvMethodRef.Name)) Then
                                        MethodIndex += 1
                                    Else

                                        SubResultRef = StoredVsrvMethodRef.Delete()
                                        If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                            ResultRef.AppendChild(SubResultRef)
                                            Exit Do
                                        End If

                                    End If

                                Loop

                                ' Cleared so the next call starts with an empty key list.
                                ProcessedVirtualServerExtensionMethodsList.Clear()
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Completed deletion of old Server Extension Methods.")

                            End If
                        End If

                        ' Logged after the refresh stage whether or not sync ran or succeeded.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Completed Server Extension Methods synchronisation.")

                        If ResultRef.AllStatus = Response.ResponseStatus.Success Then

                            ' Get the remote Server Extension interface files.
                            If Not IO.Directory.Exists(ServerExtensionEngine.GetServerExtensionInterfaceLocation(StoredServerExtensionRef)) OrElse ForceRefresh Then
                                Try
                                    ' The cleanup runs under the site's bin folder with the GUID
                                    ' in upper case, not under the interface location tested
                                    ' above; the site path comes from the SitePath registry value.
                                    ServerInterfacePath = IO.Path.Combine(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "SitePath"), "bin")

                                    ServerInterfacePath = IO.Path.Combine(ServerInterfacePath, StoredServerExtensionRef.ExtensionGuid.ToString.ToUpper)

                                    If IO.Directory.Exists(ServerInterfacePath) Then
                                        ServerVersionDirectories = New List(Of String)

                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Getting installed ServiceExtensions versions")
                                        ' Every subdirectory whose name differs from the stored
                                        ' version is collected for deletion, compared without
                                        ' regard to case. For example, with 1.0 and 2.0 present
                                        ' and stored version 2.0, only 1.0 is removed.
                                        VersionDirectories = IO.Directory.GetDirectories(ServerInterfacePath)
                                        For I As Integer = 0 To VersionDirectories.Length - 1
                                            DirectoryPath = VersionDirectories(I)
                                            If Not IO.Path.GetFileName(DirectoryPath).Equals(StoredServerExtensionRef.Version.ToString, System.StringComparison.InvariantCultureIgnoreCase) Then
                                                ServerVersionDirectories.Add(DirectoryPath)
                                            End If
                                        Next

                                        If Not ServerVersionDirectories.Count = 0 Then
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", "Deleting redundant versions...")
                                            For Each VersionDirectory In ServerVersionDirectories
                                                ' Deleted recursively, including all files in that
                                                ' version's folder.
                                                IO.Directory.Delete(VersionDirectory, True)
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Directory ""{0}"" deleted", VersionDirectory))
                                            Next
                                        End If
                                    End If
                                Catch Exception
                                    ' Catch without As stores the exception in the local variable
                                    ' named Exception declared above; a cleanup failure is only
                                    ' logged, and the file fetch below still runs.
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Check installed versions or delete directory error. Exception: {0}", Exception))
                                End Try

                                ' Files are fetched after any cleanup, whether or not the cleanup
                                ' succeeded.
                                SubResultRef = RetrieveServerExtensionFiles(StoredServerExtensionRef, IsSynchronising)
                                If SubResultRef.Status = Response.ResponseStatus.Failure Then
                                    ResultRef.AppendChild(SubResultRef)
                                End If
                            End If
                        End If
                    End If
                End If

                ' Add the Server Extension to the config file. Do not update Config Sync if the ParentServer is being synchronised.
                If ResultRef.AllStatus = Response.ResponseStatus.Success Then
                    ' This runs whenever no earlier stage failed, including when no refresh was
                    ' needed, and writes the parent server's CacheTicks into the entry.
                    SubResultRef = CoreEngine.AddServerExtensionToConfigFile(StoredServerExtensionRef.ParentServer, StoredServerExtensionRef.ExtensionGuid, StoredServerExtensionRef.Version, False, False, StoredServerExtensionRef.ParentServer.CacheTicks)

                    ' Only commit Config file changes if the Server is NOT being synchronised.
                    If SubResultRef.Status = Response.ResponseStatus.Success AndAlso Not IsParentRefreshing Then
                        ' The config file is committed only outside a parent refresh; within one,
                        ' the entry is added but not committed here.
                        SubResultRef = CoreEngine.GetInstance.CommitConfigFileChanges()
                        If SubResultRef.Status = Response.ResponseStatus.Failure Then
                            ResultRef.AppendChild(SubResultRef)
                        End If
                    End If

                    ' The final status follows SubResultRef: the commit result, or the add result
                    ' when the commit was skipped or the add failed. The response is named after
                    ' the virtual extension.
                    If SubResultRef.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Successfully updated Server Extension {0}", StoredServerExtensionRef.Key))
                        ResultRef.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionSuccess", String.Format("serverextensionname={0}", VirtualServerExtensionRef.Name))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("Failed to update Server Extension {0}", VirtualServerExtensionRef.Key))
                        ResultRef.SetResponse(Response.ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionError", String.Format("serverextensionname={0}", VirtualServerExtensionRef.Name))
                    End If

                End If

            Catch ex As Exception

                ' Only the exception message is logged; the stack trace goes into AdvancedErrors
                ' below.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServerExtension", String.Format("The exception {0} occurred while attempting to update a Server Extension.", ex.Message))

                ' Automatically, an error response xml is appended with the correct parameters.
                ResultRef.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' Unlike Create, the same ResultRef is reused, so children appended before the
                ' exception stay attached to the Generic failure.
                ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to update a Server Extension: {0}.", ex.StackTrace)

            Finally
                ' The same test as where the override was set, so only the call that turned it on
                ' turns it off.
                If Not IsParentRefreshing Then

                    ' Revoke permission checks override.
                    CoreEngine.GetInstance().OverridePermissionChecks = False

                End If

            End Try
        End If

        Return ResultRef

    End Function

    ''' <summary>
    ''' Fetches one extension by GUID and version through a GetServerExtension broker task and
    ''' parses the returned configuration document into ServerExtensionRef. Parsing follows the same
    ''' attribute rules as RetrieveServerExtensions, but the creation and last-modified dates come
    ''' from the XML. A parse error appends a ServerExtensionError child to the broker result. If it
    ''' happens after construction, ServerExtensionRef already holds a partly filled object, so
    ''' callers must check the result's children before trusting it.
    ''' </summary>
    Friend Shared Function RetrieveServerExtension( _
                                ByRef ServerRef As Server, _
                                ByVal ServerExtensionGuid As System.Guid, _
                                ByVal ServerExtensionVersion As String, _
                                ByRef ServerExtensionRef As ServerExtension, _
                                ByVal IsSynchronising As Boolean) As Helm.Response.Result

        Dim ResultRef As Helm.Response.Result = Nothing
        Dim SubResultRef As Helm.Response.Result = Nothing
        Dim Tasks As New TaskCollection
        Dim Parameters As New SOLTAVIK.Base.ParameterPropertyCollection
        Dim MyConfigXml As Xml.XmlDocument = Nothing
        Dim MyConfigAssemblyNode As Xml.XmlNode = Nothing
        Dim MyConfigSettingsNode As Xml.XmlNode = Nothing
        Dim MyConfigMethodNode As Xml.XmlNode = Nothing
        Dim Name As String = String.Empty
        Dim Guid As System.Guid = Nothing
        Dim Version As String = String.Empty
        Dim FriendlyName As String = String.Empty
        Dim CreationDateUtc As Date
        Dim LastModifiedDateUtc As Date
        Dim Method As ServerExtensionMethod = Nothing
        Dim MyConfigMethodNodeList As Xml.XmlNodeList = Nothing
        Dim MyConfigParameterNodeList As Xml.XmlNodeList = Nothing
        Dim ParameterName As String = String.Empty
        Dim ParameterFriendlyName As String = String.Empty
        Dim ParameterType As String = String.Empty
        Dim ParameterReferenceGuid As System.Guid
        Dim ParameterRegex As Text.RegularExpressions.Regex = Nothing
        Dim ParameterMinimumValue As Integer
        Dim ParameterMaximumValue As Integer
        Dim ParameterDefaultValue As String = String.Empty
        Dim ParameterPossibleValues As String = String.Empty
        Dim ParameterIsRequired As Boolean = False
        Dim ParameterAllowTagText As Boolean = False
        Dim ParameterPermittedTags As String = String.Empty
        Dim MethodIsReadOnly As Boolean = False
        Dim MethodFriendlyName As String = String.Empty

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtension", String.Format("Retrieving Server Extension (Guid: {0}, Version: {1}).", ServerExtensionGuid.ToString(), ServerExtensionVersion))

        ' Set the parameters.
        Parameters.Add("ServerExtensionGuid", ServerExtensionGuid.ToString().ToUpper())
        ' The GUID is sent in upper case, and the version is sent as given.
        Parameters.Add("ServerExtensionVersion", ServerExtensionVersion)

        ' Add task to get an extension from the remote Control Server.
        Tasks.Add("GetServerExtension", ServerRef, Parameters, IsSynchronising)

        ' Execute the tasks.
        ResultRef = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

        ' If it is transferred correctly, add it to the collection.
        If ResultRef.Status = Response.ResponseStatus.Success Then
            Try
                MyConfigXml = ResultRef.GetXml()
                ' Here the document root is configuration, not the server_extensions wrapper used
                ' by RetrieveServerExtensions, since the response holds a single extension.
                MyConfigAssemblyNode = MyConfigXml.SelectSingleNode("configuration/assembly")
                MyConfigSettingsNode = MyConfigXml.SelectSingleNode("configuration/settings")
                Guid = New System.Guid(MyConfigAssemblyNode.Attributes.Item("Guid").Value)
                Name = MyConfigAssemblyNode.Attributes.Item("Name").Value
                FriendlyName = MyConfigAssemblyNode.SelectSingleNode("./properties/property[@Name='FriendlyName']").Attributes.Item("Value").Value
                Version = MyConfigAssemblyNode.SelectSingleNode("./properties/property[@Name='Version']").Attributes.Item("Value").Value
                ' Both dates are tick counts read as UTC; "0" gives 1 January 0001 00:00 UTC, and
                ' non-numeric text throws in Long.Parse and fails the parse.
                CreationDateUtc = New Date(Long.Parse(MyConfigAssemblyNode.SelectSingleNode("./properties/property[@Name='CreationDate']").Attributes.Item("Value").Value), DateTimeKind.Utc)
                LastModifiedDateUtc = New Date(Long.Parse(MyConfigAssemblyNode.SelectSingleNode("./properties/property[@Name='LastModifiedDate']").Attributes.Item("Value").Value), DateTimeKind.Utc)

                ' Construct the extension.
                ServerExtensionRef = New ServerExtension(Guid, Version, ServerRef.ServerId, Name, FriendlyName, CreationDateUtc, LastModifiedDateUtc)

                ' Now add the methods.
                MyConfigMethodNodeList = MyConfigSettingsNode.SelectNodes("./public_methods/method")

                For Each MyConfigMethodNode In MyConfigMethodNodeList
                    If MyConfigMethodNode.Attributes("FriendlyName") Is Nothing Then

                        MethodFriendlyName = "!$%NULL%$!"
                    Else
                        MethodFriendlyName = MyConfigMethodNode.Attributes("FriendlyName").Value
                    End If

                    If MyConfigMethodNode.Attributes("IsReadOnly") Is Nothing Then
                        MethodIsReadOnly = False
                    Else
                        MethodIsReadOnly = Boolean.Parse(MyConfigMethodNode.Attributes("IsReadOnly").Value)
                    End If

                    ' The method's Name attribute is required; AddMethod returns the new method so
                    ' its parameters can be attached.
                    Method = ServerExtensionRef.AddMethod(MyConfigMethodNode.Attributes.Item("Name").Value, MethodFriendlyName, MethodIsReadOnly)
                    MyConfigParameterNodeList = MyConfigMethodNode.SelectNodes("./parameters/parameter")

                    For Each MyConfigParameterNode As Xml.XmlNode In MyConfigParameterNodeList

                        ParameterName = MyConfigParameterNode.Attributes.Item("Name").Value
                        ParameterFriendlyName = MyConfigParameterNode.Attributes.Item("FriendlyName").Value
                        ParameterType = MyConfigParameterNode.Attributes.Item("Type").Value

                        If MyConfigParameterNode.Attributes.Item("RegularExpression") Is Nothing OrElse _
                                MyConfigParameterNode.Attributes.Item("RegularExpression").Value = String.Empty Then
                            ParameterRegex = Nothing
                        Else
                            ' An invalid pattern throws here and, as with any parse error, leaves
                            ' ServerExtensionRef partly built.
                            ParameterRegex = New Text.RegularExpressions.Regex(MyConfigParameterNode.Attributes.Item("RegularExpression").Value)
                        End If

                        If MyConfigParameterNode.Attributes.Item("MinimumValue") Is Nothing OrElse _
                            MyConfigParameterNode.Attributes.Item("MinimumValue").Value = String.Empty Then
                            ParameterMinimumValue = -1
                        Else
                            ParameterMinimumValue = Integer.Parse(MyConfigParameterNode.Attributes.Item("MinimumValue").Value)
                        End If

                        If MyConfigParameterNode.Attributes.Item("MaximumValue") Is Nothing OrElse _
                                MyConfigParameterNode.Attributes.Item("MaximumValue").Value = String.Empty Then
                            ParameterMaximumValue = -1
                        Else
                            ParameterMaximumValue = Integer.Parse(MyConfigParameterNode.Attributes.Item("MaximumValue").Value)
                        End If

                        If MyConfigParameterNode.Attributes.Item("DefaultValue") Is Nothing OrElse _
                                MyConfigParameterNode.Attributes.Item("DefaultValue").Value = String.Empty Then
                            ParameterDefaultValue = String.Empty
                        Else
                            ParameterDefaultValue = MyConfigParameterNode.Attributes.Item("DefaultValue").Value
                        End If

                        If MyConfigParameterNode.Attributes.Item("PossibleValues") Is Nothing OrElse _
                                MyConfigParameterNode.Attributes.Item("PossibleValues").Value = String.Empty Then
                            ParameterPossibleValues = "!$%NULL%$!"
                        Else
                            ParameterPossibleValues = MyConfigParameterNode.Attributes.Item("PossibleValues").Value
                        End If
                        If MyConfigParameterNode.Attributes.Item("IsRequired") Is Nothing Then
                            ParameterIsRequired = False
                        Else
                            ' As in RetrieveServerExtensions, numeric text is accepted ("1" gives
                            ' True), and an empty value throws InvalidCastException.
                            ParameterIsRequired = CType(MyConfigParameterNode.Attributes.Item("IsRequired").Value, Boolean)
                        End If
                        If MyConfigParameterNode.Attributes.Item("ShowTagText") Is Nothing OrElse _
                            MyConfigParameterNode.Attributes.Item("ShowTagText").Value = String.Empty Then
                            ParameterAllowTagText = False
                        Else
                            ParameterAllowTagText = Boolean.Parse(MyConfigParameterNode.Attributes.Item("ShowTagText").Value)
                        End If

                        ' Reset for each parameter so tags from the previous parameter are not
                        ' carried over.
                        ParameterPermittedTags = String.Empty
                        If ParameterAllowTagText Then
                            If Not (MyConfigParameterNode.Attributes.Item("PermittedTags") Is Nothing OrElse _
                                    MyConfigParameterNode.Attributes.Item("PermittedTags").Value = String.Empty) Then
                                ParameterPermittedTags = MyConfigParameterNode.Attributes.Item("PermittedTags").Value
                            End If
                        End If

                        Method.AddParameter(ParameterName, ParameterFriendlyName, ParameterType, System.Guid.Empty, ParameterRegex, ParameterMinimumValue, ParameterMaximumValue, ParameterDefaultValue, ParameterPossibleValues, ParameterIsRequired, ParameterAllowTagText, ParameterPermittedTags)
                    Next

                    ' Now add reference parameters.
                    MyConfigParameterNodeList = MyConfigMethodNode.SelectNodes("./parameters/reference_parameter")
                    For Each MyConfigParameterNode As Xml.XmlNode In MyConfigParameterNodeList
                        ParameterName = MyConfigParameterNode.Attributes.Item("Name").Value
                        ParameterReferenceGuid = New System.Guid(MyConfigParameterNode.Attributes.Item("ReferenceGuid").Value)
                        ParameterType = MyConfigParameterNode.Attributes.Item("Type").Value

                        If MyConfigParameterNode.Attributes.Item("IsRequired") Is Nothing Then
                            ParameterIsRequired = False
                        Else
                            ParameterIsRequired = CType(MyConfigParameterNode.Attributes.Item("IsRequired").Value, Boolean)
                        End If

                        ' Reference parameters get only Name, Type, ReferenceGuid and IsRequired
                        ' from the XML; the other fields take the marker text or VoidInteger.
                        Method.AddParameter(ParameterName, "!$%NULL%$!", ParameterType, ParameterReferenceGuid, Nothing, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, "!$%NULL%$!", "!$%NULL%$!", ParameterIsRequired, False, String.Empty)
                    Next
                Next
            Catch err As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtension", String.Format("The exception {0} occurred while attempting to retrieve a Server Extension.", err.Message))
                SubResultRef = New Helm.Response.Result
                SubResultRef.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionError", String.Format("serverextensionname={0}", Name))
                ' The message uses the requested GUID and version rather than parsed values, so it
                ' names what was asked for even when parsing failed before Guid was read.
                SubResultRef.AdvancedErrors = String.Format("The Server Extension: (Name: {0}, Guid: {1}, Version: {2} has an invalid Config XML document.", Name, ServerExtensionGuid.ToString(), ServerExtensionVersion)
                ResultRef.AppendChild(SubResultRef)
            End Try
        End If

        Return ResultRef

    End Function

    ''' <summary>
    ''' Builds the folder path as site path, then ServerExtensions, then the upper-case GUID, then
    ''' the version, for example &lt;SitePath&gt;\ServerExtensions\&lt;GUID&gt;\1.2. The separator
    ''' is appended directly, so a site path ending in a backslash gives a doubled one. Any
    ''' exception returns an empty string. The ByRef argument is only read.
    ''' </summary>
    Friend Shared Function GetServerExtensionInterfaceLocation(ByRef ServerExtensionRef As ServerExtension) As String

        Dim ResultBuilder As New Text.StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServerExtensionInterfaceLocation", String.Format("Attempting to retrieve the interface location for Server Extension (Guid: {0}, Version: {1}).", ServerExtensionRef.ExtensionGuid.ToString(), ServerExtensionRef.Version))

        Try
            ResultBuilder.Append(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "SitePath"))
            ResultBuilder.Append("\ServerExtensions\")
            ResultBuilder.Append(ServerExtensionRef.ExtensionGuid.ToString().ToUpper())
            ResultBuilder.Append("\")
            ResultBuilder.Append(ServerExtensionRef.Version)

        Catch err As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServerExtensionInterfaceLocation", String.Format("The exception {0} occurred while attempting to determine the Server Extension interface.", err.Message))

            ' The partial path is cleared so callers get an empty string rather than a truncated
            ' path.
            ResultBuilder.Remove(0, ResultBuilder.Length)
        End Try

        Return ResultBuilder.ToString()

    End Function

    ''' <summary>
    ''' Fetches an extension's interface files in two broker steps: GetServerExtensionFiles on the
    ''' extension's parent server, then DistributeFiles on the control server carrying the returned
    ''' archive. A successful first step with error code -2 means there are no files, and that
    ''' result is returned without the second step. Otherwise the result of the last broker call is
    ''' returned, and any exception becomes a fresh Generic failure.
    ''' </summary>
    Friend Shared Function RetrieveServerExtensionFiles( _
                                ByRef ServerExtensionRef As ServerExtension, _
                                ByVal IsSynchronising As Boolean) As Helm.Response.Result

        Dim ResultRef As Helm.Response.Result = Nothing
        Dim Parameters As New SOLTAVIK.Base.ParameterPropertyCollection
        Dim Tasks As New TaskCollection
        Dim MyXmlDocument As Xml.XmlDocument = Nothing
        Dim MyFileNode As Xml.XmlNode = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensionFiles", String.Format("Attempting to retrieve the interface files for Server Extension (Guid: {0}, Version: {1}).", ServerExtensionRef.ExtensionGuid.ToString(), ServerExtensionRef.Version))

        Try
            Parameters.Add(New SOLTAVIK.Base.ParameterProperty("ServerExtensionGuid", ServerExtensionRef.ExtensionGuid.ToString().ToUpper()))
            Parameters.Add(New SOLTAVIK.Base.ParameterProperty("ServerExtensionVersion", ServerExtensionRef.Version))

            Tasks.Add("GetServerExtensionFiles", ServerExtensionRef.ParentServer, Parameters, IsSynchronising)

            ' GUID (upper case) and version identify the files on the parent server;
            ' IsSynchronising is passed through to both tasks.
            ResultRef = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

            ' Both collections are cleared so the second task list holds only DistributeFiles and
            ' only its parameters. Parameters is cleared through its CollectionBase cast.
            Tasks.Clear()
            DirectCast(Parameters, CollectionBase).Clear()

            ' Success 0.
            If ResultRef.Status = Response.ResponseStatus.Success Then

                ' Error code -2 on a successful response means the extension has no interface
                ' files; any other code moves on to distribution.
                If Not ResultRef.ErrorCode = -2 Then

                    MyXmlDocument = ResultRef.GetXml
                    ' The response must have an interface_files root with Guid and Version
                    ' attributes and an archive child; a missing one throws and the Catch returns
                    ' a Generic failure.
                    MyFileNode = MyXmlDocument.SelectSingleNode("interface_files")

                    Parameters.Add(New SOLTAVIK.Base.ParameterProperty("Guid", MyFileNode.Attributes.Item("Guid").Value))
                    Parameters.Add(New SOLTAVIK.Base.ParameterProperty("Version", MyFileNode.Attributes.Item("Version").Value))
                    Parameters.Add(New SOLTAVIK.Base.ParameterProperty("InterfaceType", "ServerExtensions"))
                    ' Guid and Version are taken from the response, not from the extension object,
                    ' and the archive text is passed on as given.
                    Parameters.Add(New SOLTAVIK.Base.ParameterProperty("InterfaceArchive", MyFileNode.SelectSingleNode("./archive").InnerText))

                    ' The distribution task goes to SystemSetting.ControlServer, not to the
                    ' extension's parent server.
                    Tasks.Add("DistributeFiles", SystemSetting.ControlServer, Parameters, IsSynchronising)

                    ' Execute the tasks.
                    ResultRef = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensionFiles", String.Format("The Server Extension (Guid: {0}, Version: {1}) on Server {2} does not have any interface files.", ServerExtensionRef.ExtensionGuid, ServerExtensionRef.Version, ServerExtensionRef.ParentServer.Name))

                End If

            End If

        Catch err As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveServerExtensionFiles", String.Format("The exception {0} occurred while attempting to retrieve a Server Extension files.", err.Message))

            ' Automatically, an error response xml is appended with the correct parameters.
            ResultRef = New Helm.Response.Result
            ' A fresh result replaces any broker result, so a failure after the first task does
            ' not return that task's response.
            ResultRef.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve a Server Extension files: {0}.", err.StackTrace)

        End Try

        Return ResultRef

    End Function

#End Region

End Class
