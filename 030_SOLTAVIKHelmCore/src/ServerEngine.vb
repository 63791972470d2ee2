' Creates, reads, saves and deletes server records, and contacts a remote server through broker
' tasks. Each database method opens its own SqlConnection from the shared connection string and
' calls one Helm4DB stored procedure wrapper. A return code of 0 counts as success, and any other
' code leaves the Result as it was built. Create encrypts the password, builds a new Server, calls
' Save on it, and adds a config file entry only if that save succeeded. ContactServer and
' GetServerLicenceKey each queue one broker task, and ContactServer copies the reply fields back
' onto the passed Server. Most failures are reported through the returned Result, but the two
' existence checks log a SqlException and rethrow it.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Base

''' <summary>
''' All members are Shared, so callers reach the class through its name, and NotInheritable stops it
''' from being subclassed.
''' </summary>
Friend NotInheritable Class ServerEngine
    ''' <summary>
    ''' Used as the class argument of every log call in this class; the shared constructor sets it
    ''' before any shared method can run.
    ''' </summary>
    Private Shared ClassName As String
    ''' <summary>
    ''' The runtime calls this once, before the first shared member is used, so ClassName is never
    ''' empty when a method logs.
    ''' </summary>
    Shared Sub New()
        ClassName = "ServerEngine"
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Builds a Server with -1 for its id and last synchronised value and empty strings for the
    ''' NetBIOS name and installed version, then saves it and registers it in the config file. Once
    ''' encryption succeeds, ServerRef holds the new object even if a later step fails. The same
    ''' response identifier string is passed to every SetResponse call in this class.
    ''' </summary>
    Friend Shared Function Create(ByVal FriendlyName As String, ByVal IpAddress As String, ByVal Port As String, ByVal Password As String, ByRef ServerRef As Server) As Result

        'initialise declarations
        Dim EncryptedPassword As String
        Dim theResult As New Result
        Dim resultAddServer As Result = Nothing
        ' One UtcNow reading is passed as both the creation and last-modified date, so the two
        ' start out exactly equal on the new Server.
        Dim CreationDate As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Server.")
        Try

            'Encrypt password to store in DB
            EncryptedPassword = CoreEngine.SymmetricEncryptionLib.Encrypt(Password)

            'create new server
            ServerRef = New Server(-1, FriendlyName, String.Empty, IpAddress, Port, EncryptedPassword, -1, String.Empty,
                                         CreationDate, CreationDate)

            ' The config-file step below overwrites resultAddServer, so the final check sees
            ' whichever step ran last, and a failed save skips the config entry entirely.
            resultAddServer = ServerRef.Save

            'Add an entry into the Config File
            If resultAddServer.Status = ResponseStatus.Success Then resultAddServer = CoreEngine.AddServerToConfigFile(ServerRef.CommunicationIp, ServerRef.Name, True, True, False, -1)

            ' On success only the outer response is set; on failure the inner Result is attached
            ' as a child, so the caller can see which step failed and why.
            If resultAddServer.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Sucessfully created the Server (Ip Address: {0}, Port: {1}).", IpAddress, Port))
                theResult.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create the Server (Ip Address: {0}, Port: {1}).", IpAddress, Port))
                theResult.SetResponse(ResponseStatus.Error, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
                theResult.AppendChild(resultAddServer)
            End If

        Catch ex As Exception
            ' Any exception, including one from encryption, the Server constructor or Save,
            ' becomes a generic error Result instead of reaching the caller. The message goes only
            ' to the log and the stack trace goes into AdvancedErrors.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Server.", ex.Message))
            theResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            theResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Server: {0}.",
                                                     ex.StackTrace)
        End Try

        'Return Outcome
        Return theResult

    End Function

    ''' <summary>
    ''' Queues a single broker task named GetServerLicenceKey for this server and returns the
    ''' broker's Result unchanged; nothing from that Result is read or stored on ServerRef here.
    ''' </summary>
    Friend Shared Function GetServerLicenceKey(ByRef ServerRef As Server) As Result

        'Initialise Declarations
        Dim theResult As Result = Nothing
        Dim Tasks As New TaskCollection

        ' ServerRef is read before the Try, so a ServerRef of Nothing throws to the caller instead
        ' of becoming an error Result.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServerLicenceKey", String.Format("Attempting to retrieve the Licence Key for Server Id {0}.", ServerRef.ServerId))

        Try

            'fire broker task
            Tasks.Add("GetServerLicenceKey", ServerRef, Nothing, True)
            ' theResult stays Nothing until the broker returns; if the call throws, the Catch
            ' replaces it with a new generic error Result.
            theResult = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServerLicenceKey", String.Format("The exception {0} occurred while attempting to retrieve the Server Licence Key.", ex.Message))
            theResult = New Result
            theResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            theResult.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Server Licence Key: {0}.",
                                                     ex.StackTrace)
        End Try

        'Return Outcome
        Return theResult

    End Function

    ''' <summary>
    ''' Asks the broker to connect to the server and, on success, splits the reply on commas. The
    ''' first field becomes the NetBIOS name, the second is a last-synchronised value applied only
    ''' to a server not yet saved, and an optional third is the installed version. For example, the
    ''' reply "HOSTA,0,4.1" sets the name to HOSTA, the last-synchronised value to 0 when IsNew is
    ''' true, and the version to 4.1.
    ''' </summary>
    Friend Shared Function ContactServer(ByRef ServerRef As Server, ByVal IsSynchronising As Boolean) As Result

        'Initialise Declarations
        Dim theResult As Result = Nothing
        Dim ReceivedData As String()
        Dim Tasks As New TaskCollection

        ' As in GetServerLicenceKey, ServerRef is read outside the Try, so Nothing here throws to
        ' the caller rather than being turned into a Result.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ContactServer", String.Format("Attempting to contact Server (Ip Address {0}, Port {1}).",
                                                                                 ServerRef.CommunicationIp, ServerRef.Port))
        Try
            'fire broker task
            Tasks.Add("EstablishConnection", ServerRef, Nothing, True)
            theResult = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

            ' When the broker reports failure, ServerRef is left unchanged and the broker's own
            ' Result, including its AdvancedErrors, is returned as it stands.
            If theResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ContactServer", String.Format("Established connection to Server (Ip Address {0}, Port {1}).",
                                                                                         ServerRef.CommunicationIp, ServerRef.Port))

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ContactServer", String.Format("Received the data {0} from Server.",
                                                                                         theResult.GetString))

                'sets the server objects net bios name and last synchronised date
                ReceivedData = theResult.GetString.Split(",".ToCharArray)
                ' Split always returns at least one element for a non-null string, so index 0
                ' exists even when the reply is empty; the name would then be set to an empty
                ' string.
                ServerRef.SetNetBiosName(ReceivedData(0))

                ' A saved server ignores the second field. For a new one, a reply with a single
                ' field makes the index throw and a non-numeric field makes Convert.ToInt64 throw,
                ' and both land in the Catch as a generic error.
                If ServerRef.IsNew Then ServerRef.SetLastSynchronisedDateUTC(Convert.ToInt64(ReceivedData(1)))
                ' With exactly two fields the version is cleared. Otherwise index 2 is read, so a
                ' one-field reply throws here even for a saved server, and any fields after the
                ' third are ignored.
                If ReceivedData.Length = 2 Then ServerRef.SetHelmVersion(String.Empty) Else ServerRef.SetHelmVersion(ReceivedData(2))

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ContactServer", String.Format("The Broker failed to establish a connection to the Server on Ip Address {0} and Port {1}.",
                                                                                         ServerRef.CommunicationIp, ServerRef.Port))
                ' The same failure is logged at both debug and error level, and only the error
                ' entry includes the broker's AdvancedErrors text.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ContactServer", String.Format("The Broker failed to establish a connection to the Server on Ip Address {0} and Port {1}; Exception: {2}",
                                                                                         ServerRef.CommunicationIp, ServerRef.Port, theResult.AdvancedErrors))
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ContactServer", String.Format("The exception {0} occurred while attempting to contact the Server.", ex.Message))

            theResult = New Result
            theResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ' Unlike the other methods here, this puts both the exception message and its stack
            ' trace into AdvancedErrors.
            theResult.AdvancedErrors = String.Format("The following exception occurred while attempting to contact the Server: {0} :- {1}.",
                                                     ex.Message, ex.StackTrace)
        End Try

        'Return Outcome
        Return theResult

    End Function

    ''' <summary>
    ''' Searches for a server by IP address. A SqlException is logged and then rethrown to the
    ''' caller. Other exception types are not caught and reach the caller.
    ''' </summary>
    Friend Shared Function CheckServerIpAddressExists(ByVal IpAddress As String) As Boolean

        'Initialise a new database connection
        Dim Conn As New SqlConnection

        'Initialise evaluation variables
        Dim IpAddressExists As Boolean = False
        ' RowCount and IpAddressExists are passed into the stored procedure wrapper, and the row
        ' count it reports decides the answer below.
        Dim RowCount As Integer
        Dim Err As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerIpAddressExists", String.Format("Attempting to search the database for the IP Address {0}.", IpAddress))

        ' The connection string is assigned before the Try, so a failure while obtaining it
        ' reaches the caller without the SqlException logging below.
        Conn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            'Open a connection to the Helm DB
            Conn.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerIpAddressExists", String.Format("Executing stored procedure ServerSearchByIpAddress with parameters (@IpAddress: {0}).", IpAddress))
            ' A row count of exactly 1 sets the flag to True. Any other count, or a non-zero
            ' return code, leaves the flag as it stands after the call; it starts False.
            Select Case Helm4DB.ServerSearchByIpAddress(Conn, IpAddress, IpAddressExists, RowCount)
                Case 0
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerIpAddressExists", "The stored procedure ServerSearchByIpAddress executed successfully.")

                    If RowCount = 1 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerIpAddressExists", "An IP address match was found.")
                        IpAddressExists = True
                    End If
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerIpAddressExists", "The stored procedure ServerSearchByIpAddress failed with the following exceptions...")
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerIpAddressExists", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.",
                                                                                                      Err.Procedure, Err.Number, Err.Message))
            Next
            ' A bare Throw rethrows the same SqlException with its original stack trace, after
            ' each SqlError has been logged; the Finally block still runs as it leaves.
            Throw
        Finally
            'Close the connection
            If Conn.State = ConnectionState.Open Then
                ' The connection is closed and disposed only when Open had succeeded and the state
                ' is still Open.
                Conn.Close()
                Conn.Dispose()
            End If
        End Try

        'Return Outcome
        Return IpAddressExists

    End Function

    ''' <summary>
    ''' Searches for a server by NetBIOS name, with the same error handling as the IP address
    ''' search: a SqlException is logged and rethrown, and other exceptions propagate.
    ''' </summary>
    Friend Shared Function CheckServerNameExists(ByVal NetBiosName As String) As Boolean

        'Initialise a new database connection
        Dim Conn As New SqlConnection

        'Initialise evaluation variables
        Dim ServerExists As Boolean = False
        Dim RowCount As Integer
        Dim Err As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerNameExists", String.Format("Attempting to search the database for the NetBios Name {0}.", NetBiosName))

        Conn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            'Open a connection to the Helm DB
            Conn.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerNameExists", String.Format("Executing stored procedure ServerSearchByName with parameters (@NetBiosName: {0}).", NetBiosName))
            ' The rules match the IP address search: a return code of 0 with a row count of
            ' exactly 1 gives True.
            Select Case Helm4DB.ServerSearchByName(Conn, NetBiosName, ServerExists, RowCount)
                Case 0
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerNameExists", "The stored procedure ServerSearchByName executed successfully.")

                    ' Counts of 0 or more than 1 leave ServerExists as it is after the call; it
                    ' starts False.
                    If RowCount = 1 Then ServerExists = True
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerNameExists", "The stored procedure ServerSearchByName failed with the following exceptions...")
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckServerNameExists", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.",
                                                                                                 Err.Procedure, Err.Number, Err.Message))
            Next
            Throw
        Finally
            'Close the connection
            If Conn.State = ConnectionState.Open Then
                ' Closing happens in Finally, so the connection is released both on a normal
                ' return and when the SqlException is rethrown.
                Conn.Close()
                Conn.Dispose()
            End If
        End Try

        'Return Outcome
        Return ServerExists

    End Function

    ''' <summary>
    ''' Loads one server by id into ServerRef. Success is reported whenever ServerGet returns 0,
    ''' whether or not a row came back. With no row, ServerRef keeps whatever the caller passed in,
    ''' so the status alone does not show whether a server was found.
    ''' </summary>
    Friend Shared Function GetServer(ByVal ServerId As Integer, ByRef ServerRef As Server) As Result

        'initialise declarations
        Dim theResult As New Result
        Dim Conn As New SqlConnection
        ' Starts as Nothing so the Finally block can tell whether the wrapper ever produced a
        ' reader before disposing it.
        Dim Data As IDataReader = Nothing
        Dim Err As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", "Attempting to retrieve a Server from the database.")

        'Assign the connection string
        Conn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            'Open a connection to the Helm DB
            Conn.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", String.Format("Executing stored procedure ServerGet with parameters (@ServerId: {0}).", ServerId))
            ' Columns are read by name and converted with CInt, CStr and CLng, so a NULL in any
            ' column throws an InvalidCastException. That is not a SqlException, so it passes the
            ' Catch and reaches the caller after Finally runs.
            Select Case Helm4DB.ServerGet(Conn, ServerId, Data)
                Case 0
                    ' Only the first row is used. CreationDate and LastModifiedDate are stored as
                    ' tick counts and rebuilt as UTC DateTimes, while LastSynchronisedDate is
                    ' passed to the constructor as the raw Long.
                    If Data.Read Then

                        'Create a new Server object
                        ServerRef = New Server(CInt(Data.Item("ServerId")), CStr(Data.Item("FriendlyName")),
                                               CStr(Data.Item("NetBiosName")), CStr(Data.Item("IpAddress")),
                                               CStr(Data.Item("Port")), CStr(Data.Item("Password")),
                                               CLng(Data.Item("LastSynchronisedDate")), CStr(Data.Item("HelmVersionInstalled")),
                                               New DateTime(CLng(Data.Item("CreationDate")), DateTimeKind.Utc),
                                               New DateTime(CLng(Data.Item("LastModifiedDate")), DateTimeKind.Utc))

                        'Close the recordset
                        Data.Close()
                    End If

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", "The stored procedure ServerGet executed successfully.")
                    ' The extra argument carries the procedure name into the response, and the
                    ' error branch below uses the same form.
                    theResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerGet")
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", "The stored procedure ServerGet failed with the following exceptions...")
            ' A SqlException is turned into an error Result rather than rethrown, unlike the
            ' existence checks, and ServerRef is left unchanged.
            theResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerGet")
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.",
                                                                                     Err.Procedure, Err.Number, Err.Message))
            Next
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Server: {0}", ex.StackTrace)
        Finally

            'Close the recordset
            If Not Data Is Nothing Then Data.Dispose()

            'Close the connection
            If Conn.State = ConnectionState.Open Then
                ' Dispose runs on the reader before the connection is closed, so the reader never
                ' outlives its connection.
                Conn.Close()
                Conn.Dispose()
            End If
        End Try

        'Return outcome
        Return theResult

    End Function

    ''' <summary>
    ''' Works like the id lookup but passes both the NetBIOS name and the IP address to
    ''' ServerGetByName. The same rules hold: success with no row leaves ServerRef unchanged, and a
    ''' NULL column throws past the Catch.
    ''' </summary>
    Friend Shared Function GetServer(ByVal NetBiosName As String, ByVal IpAddress As String, ByRef ServerRef As Server) As Result

        'initialise declarations
        Dim theResult As New Result
        Dim Conn As New SqlConnection
        Dim Data As IDataReader = Nothing
        Dim Err As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", "Attempting to retrieve a Server from the database.")

        'Assign the connection string
        Conn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            'Open a connection to the Helm DB
            Conn.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", String.Format("Executing stored procedure ServerGetByName with parameters (@NetBiosName: {0}, @IpAddress: {1}).",
                                                                                 NetBiosName, IpAddress))
            Select Case Helm4DB.ServerGetByName(Conn, NetBiosName, IpAddress, Data)
                Case 0
                    ' Only the first returned row is read, and any further matches are ignored.
                    If Data.Read Then

                        'Create a new Server object
                        ServerRef = New Server(CInt(Data.Item("ServerId")), CStr(Data.Item("FriendlyName")),
                                               CStr(Data.Item("NetBiosName")), CStr(Data.Item("IpAddress")),
                                               CStr(Data.Item("Port")), CStr(Data.Item("Password")),
                                               CLng(Data.Item("LastSynchronisedDate")), CStr(Data.Item("HelmVersionInstalled")),
                                               New DateTime(CLng(Data.Item("CreationDate")), DateTimeKind.Utc),
                                               New DateTime(CLng(Data.Item("LastModifiedDate")), DateTimeKind.Utc))

                        'Close the recordset
                        Data.Close()
                    End If

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", "The stored procedure ServerGetByName executed successfully.")
                    ' The same success code as the id lookup is used, with a different procedure
                    ' name in the extra argument.
                    theResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerGetByName")
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", "The stored procedure ServerGetByName failed with the following exceptions...")
            theResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerGetByName")
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServer", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.",
                                                                                     Err.Procedure, Err.Number, Err.Message))
            Next
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Server: {0}", ex.StackTrace)
        Finally

            'Close the recordset
            If Not Data Is Nothing Then Data.Dispose()

            'Close the connection
            If Conn.State = ConnectionState.Open Then
                Conn.Close()
                Conn.Dispose()
            End If
        End Try

        'Return outcome
        Return theResult

    End Function

    ''' <summary>
    ''' Adds every row from ServersGet to the caller's collection without clearing it first, so
    ''' earlier entries stay. ServersRef must already exist. If reading stops partway because of an
    ''' exception, the rows added before it stay in the collection.
    ''' </summary>
    Friend Shared Function GetServers(ByRef ServersRef As ServerCollection) As Result

        'initialise declarations
        Dim theResult As New Result
        Dim Data As IDataReader = Nothing
        Dim Conn As New SqlConnection
        Dim Err As SqlError
        ' Reused for each row, but each pass of the loop assigns a new Server, so every collection
        ' entry is a separate object.
        Dim ServerRef As Server = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServers", "Attempting to retrieve Servers from the database.")

        Conn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            'Open a connection to the Helm DB
            Conn.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServers", "Executing stored procedure ServersGet with no parameters.")

            Select Case Helm4DB.ServersGet(Conn, Data)
                Case 0
                    ' Read returns False at the end of the rows, so an empty result adds nothing
                    ' and still reports success below.
                    While Data.Read

                        'Create a new object
                        ServerRef = New Server(CInt(Data.Item("ServerId")), CStr(Data.Item("FriendlyName")),
                                               CStr(Data.Item("NetBiosName")), CStr(Data.Item("IpAddress")),
                                               CStr(Data.Item("Port")), CStr(Data.Item("Password")),
                                               CLng(Data.Item("LastSynchronisedDate")), CStr(Data.Item("HelmVersionInstalled")),
                                               New DateTime(CLng(Data.Item("CreationDate")), DateTimeKind.Utc),
                                               New DateTime(CLng(Data.Item("LastModifiedDate")), DateTimeKind.Utc))

                        ' A NULL column in any row throws before its Add, which leaves the
                        ' collection holding only the earlier rows.
                        ServersRef.Add(ServerRef)
                    End While

                    'Close the datareader
                    Data.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServers", "The stored procedure ServersGet executed successfully.")
                    ' The status does not depend on how many servers were read, so zero rows still
                    ' gives success.
                    theResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServersGet")
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServers", "The stored procedure ServersGet failed with the following exceptions...")
            theResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServersGet")
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServers", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.",
                                                                                      Err.Procedure, Err.Number, Err.Message))
            Next
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Servers: {0}", ex.StackTrace)
        Finally
            'close the recordset
            If Not Data Is Nothing Then Data.Dispose()

            'Close the connection
            If Conn.State = ConnectionState.Open Then
                Conn.Close()
                Conn.Dispose()
            End If
        End Try

        'Return the outcome
        Return theResult

    End Function

    ''' <summary>
    ''' Inserts a new server through ServerAdd or updates a dirty one through ServerUpdate. A server
    ''' that is neither new nor dirty makes no database call, and the Result comes back as
    ''' constructed. On a 0 return both flags are cleared, and the Result carries an integer: the id
    ''' from ServerAdd after an insert, or the existing ServerId after an update.
    ''' </summary>
    Friend Shared Function Save(ByRef ServerRef As Server) As Result

        'initialise declarations
        Dim theResult As New Result
        Dim Conn As New SqlConnection
        Dim RowCount As Integer
        Dim ReturnedId As Integer
        ' Used only to build the log text of parameters; the password is always shown there as
        ' asterisks, while the real Password value goes to the stored procedure.
        Dim Data As New StringBuilder
        Dim Err As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Server data to the database.")

        'Save a new Server
        If ServerRef.IsNew Then

            'Assign the connection string
            Conn.ConnectionString = HelmData.GetInstance.GetConnStr

            Try
                'build up the parameter string
                Data.AppendFormat("(@FriendlyName: {0}, @Name: {1}, ", ServerRef.FriendlyName, ServerRef.Name)
                Data.AppendFormat("@IpAddress: {0}, @Port: {1}, ", ServerRef.CommunicationIp, ServerRef.Port)
                ' Dates are sent as tick counts, the same Long form that the read methods take
                ' back from the columns.
                Data.AppendFormat("@Password: {0}, @LastSynchronisedDate: {1}, ", "********", ServerRef.LastSynchronisedDateUTC.Ticks)
                Data.AppendFormat("@HelmVersionInstalled: {0}, @CreationDate: {1})", ServerRef.VersionInstalled, ServerRef.CreationDateUTC.Ticks)

                'Open a connection to the Helm DB
                Conn.Open()

                'Execute the stored procedure
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServerAdd with parameters {0}.",
                                                                                 Data.ToString))
                ' The insert sends no id and no last-modified value; ReturnedId receives the new
                ' id from the wrapper.
                Select Case Helm4DB.ServerAdd(Conn, ServerRef.FriendlyName, ServerRef.Name, ServerRef.CommunicationIp, ServerRef.Port, ServerRef.Password, ServerRef.LastSynchronisedDateUTC.Ticks, ServerRef.VersionInstalled, ServerRef.CreationDateUTC.Ticks, ReturnedId, RowCount)
                    Case 0
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerAdd executed successfully.")
                        theResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerAdd")
                        ' ReturnedId goes only into the Result; this method does not write it back
                        ' onto ServerRef.
                        theResult.SetInteger(ReturnedId)

                        ' The flags are cleared only on a 0 return, so after a failed insert IsNew
                        ' stays True and the next Save tries the insert again rather than an
                        ' update.
                        ServerRef.IsNew = False
                        ServerRef.IsDirty = False
                End Select

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerAdd failed with the following exceptions...")
                theResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerAdd")
                For Each Err In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.",
                                                                                    Err.Procedure, Err.Number, Err.Message))
                Next
                theResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a Server: {0}", ex.StackTrace)
            Finally

                'Close the connection
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                    Conn.Dispose()
                End If
            End Try

            'Update Server
        ElseIf ServerRef.IsDirty Then

            'Assign the connection string
            Conn.ConnectionString = HelmData.GetInstance.GetConnStr

            Try
                'build up the paramater string
                Data.AppendFormat("(@ServerId: {0}, @FriendlyName: {1}, ", ServerRef.ServerId, ServerRef.FriendlyName)
                ' The log text for the update lists its parameters in the same order as the
                ' ServerUpdate call below.
                Data.AppendFormat("@NetBiosName: {0} @IpAddress: {1}, ", ServerRef.Name, ServerRef.CommunicationIp)
                Data.AppendFormat("@Port: {0} @Password: {1}, ", ServerRef.Port, "********")
                Data.AppendFormat("@LastSynchronisedDate: {0}, @HelmVersionInstalled: {1}, ", ServerRef.LastSynchronisedDateUTC.Ticks, ServerRef.VersionInstalled)
                Data.AppendFormat("@LastModfiedDate: {0})", ServerRef.LastModifiedDateUTC.Ticks)

                'Open a connection to the Helm DB
                Conn.Open()

                'Execute the stored procedure
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServerUpdate with parameters {0}.",
                                                                                Data.ToString))
                ' LastModifiedDateUTC is sent as it stands on the object; this method does not
                ' refresh it before the update.
                Select Case Helm4DB.ServerUpdate(Conn, ServerRef.ServerId, ServerRef.FriendlyName, ServerRef.Name, ServerRef.CommunicationIp, ServerRef.Port, ServerRef.Password, ServerRef.LastSynchronisedDateUTC.Ticks, ServerRef.VersionInstalled, ServerRef.LastModifiedDateUTC.Ticks, RowCount)
                    Case 0
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerUpdate executed successfully.")
                        theResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerUpdate")
                        ' Returning the existing id keeps the Result the same shape as after an
                        ' insert, so callers can read the id either way.
                        theResult.SetInteger(ServerRef.ServerId)

                        ServerRef.IsNew = False
                        ' Once cleared, a further Save of the same unchanged object falls through
                        ' both branches and does nothing.
                        ServerRef.IsDirty = False
                End Select

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerUpdate failed with the following exceptions...")
                theResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerUpdate")
                For Each Err In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.",
                                                                                    Err.Procedure, Err.Number, Err.Message))
                Next
                theResult.AdvancedErrors = String.Format("An exception occurred while attempting to update a Server: {0}", ex.StackTrace)
            Finally

                ' As in the insert branch, the connection is closed and disposed only if Open had
                ' succeeded.
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                    Conn.Dispose()
                End If
            End Try
        End If

        'Return the outcome
        Return theResult

    End Function

    ''' <summary>
    ''' Deletes by ServerRef.ServerId alone, and the Server object itself is not changed. The status
    ''' depends only on the return code, not on how many rows were removed.
    ''' </summary>
    Friend Shared Function Delete(ByRef ServerRef As Server) As Result

        'initialise declarations
        Dim theResult As New Result
        Dim Conn As New SqlConnection
        Dim RowCount As Integer
        Dim Err As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Server from the database.")

        'Assign the connection string
        Conn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            'Open a connection to the Helm DB
            Conn.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ServerDelete with parameters (@ServerId: {0}).",
                                                                              ServerRef.ServerId))
            ' RowCount is filled by the wrapper, but only the return code selects the outcome; a
            ' non-zero code leaves the Result as constructed.
            Select Case Helm4DB.ServerDelete(Conn, ServerRef.ServerId, RowCount)
                Case 0
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServerDelete executed successfully.")
                    theResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerDelete")
                    ' The id of the deleted server is returned in the Result so that callers can
                    ' act on it, for example to remove it from their own lists.
                    theResult.SetInteger(ServerRef.ServerId)
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServerDelete failed with the following exceptions...")
            ' A SqlException becomes an error Result with the stack trace in AdvancedErrors, so
            ' the caller sees no exception from a failed delete.
            theResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerDelete")
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.",
                                                                                  Err.Procedure, Err.Number, Err.Message))
            Next
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Server: {0}", ex.StackTrace)
        Finally

            'Close the connection
            If Conn.State = ConnectionState.Open Then
                ' The connection is released in Finally whether the delete succeeded or failed.
                Conn.Close()
                Conn.Dispose()
            End If
        End Try

        'Return the outcome
        Return theResult

    End Function

End Class
