' Reads and writes name server rows through stored procedures and reports each outcome as a Result
' instead of throwing. One shared instance is reached through GetInstance. Each data method opens
' its own SqlConnection from HelmData's connection string, calls a Helm4DB wrapper, and acts only
' when the wrapper returns 0. SQL errors are logged one by one and folded into a failure Result.
' Save uses the object's IsNew and IsDirty flags to choose between insert, update or no database
' work, then clears them on success. Dates travel to and from the database as DateTime tick
' counts, so reads and writes must keep that format.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Text

Imports SOLTAVIK.Helm.Core.Data

''' <summary>
''' The constructor is private, so callers obtain the object only through GetInstance.
''' </summary>
Friend NotInheritable Class NameServerEngine

    '*************************************************************************
    '*	Class Scope Variables
    '*************************************************************************

    Private Shared _engine As NameServerEngine
    Const ClassName As String = "NameServerEngine"

    '*************************************************************************
    '*	Constructors/Finalizers
    '*************************************************************************

#Region "Constructors/Finalizers"

    Private Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region


    '*************************************************************************
    '*	Class Scope Methods
    '*************************************************************************

    Friend Shared Function GetInstance() As NameServerEngine

        ' Lazily creates the shared instance on first use and returns that same object on every
        ' later call.
        If _engine Is Nothing Then

            _engine = New NameServerEngine()

        End If

        Return _engine

    End Function

    Friend Function Create(ByVal Name As String, ByVal ServiceId As Integer, ByVal IpAddress As String, ByVal IsDefault As Boolean, ByRef NameServerRef As NameServer) As Result

        Dim NowUtc As DateTime = DateTime.UtcNow()

        Dim Response As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Name Server.")

        Try

            ' Creation and last-modified times get the same NowUtc value, so a new record starts
            ' with both dates equal.
            NameServerRef = New NameServer(Name, ServiceId, IpAddress, IsDefault, NowUtc, NowUtc)
            ' IsNew is the flag that Save in this class checks to pick NameServerAdd rather than
            ' NameServerUpdate.
            NameServerRef.IsNew = True

            Response = NameServerRef.Save()
            If Response.Status <> ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Name Server {0} for Service Id {1}.", Name, ServiceId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                  String.Format("Successfully created Name Server {0} for Service Id {1}.", _
                  NameServerRef.Name, NameServerRef.ServiceId))
            End If

        Catch ex As Exception

            ' Unlike the read methods, this catch takes any exception type and builds a fresh
            ' failure Result, because Response is still Nothing if the failure happened before
            ' Save returned.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Name Server.", ex.Message()))

            Response = New Result()
            Response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Response.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Name Server: {0}.", ex.StackTrace())

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Appends every row for the service to the caller's collection. It does not create or clear
    ''' that collection, so existing members stay and the caller must pass a non-null instance.
    ''' </summary>
    Friend Function GetNameServers(ByVal ServiceId As Integer, ByRef NameServersRef As NameServerCollection) As Result

        Dim Response As New Result()

        Dim Conn As New SqlConnection()

        Dim DataReader As IDataReader = Nothing

        Dim NameServerRef As NameServer = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", "Attempting to retrieve Name Servers from the database.")

        ' The connection string is set outside the Try, so a failure to obtain it reaches the
        ' caller as an exception instead of a failure Result.
        Conn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try

            Conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", _
              String.Format("Executing stored procedure NameServersGet with parameters (@ServiceId: {0}).", _
              ServiceId))

            ' Only return code 0 is handled. Any other code leaves Response as constructed, with
            ' no status set by this method.
            Select Case Helm4DB.NameServersGet(Conn, ServiceId, DataReader)

                Case 0

                    ' Zero rows is still a success and simply adds nothing.
                    Do Until DataReader.Read() = False

                        ' These assignments convert the column values through late binding. A
                        ' DBNull in any of these columns raises an exception that the SqlException
                        ' catch does not handle, so it reaches the caller.
                        Dim Name As String = DataReader.Item("Name")
                        Dim nServiceId As Integer = DataReader.Item("ServiceId")
                        Dim IpAddress As String = DataReader.Item("IpAddress")
                        Dim IsDefault As Boolean = DataReader.Item("IsDefault")
                        ' The column holds a tick count, not a date. For example, 864000000000
                        ' ticks becomes one day after DateTime.MinValue, marked as UTC.
                        Dim CreationDateUTC As DateTime = New DateTime(DataReader.Item("CreationDate"), DateTimeKind.Utc)
                        Dim LastModifiedDateUTC As DateTime = New DateTime(DataReader.Item("LastModifiedDate"), DateTimeKind.Utc)

                        NameServerRef = New NameServer(Name, nServiceId, IpAddress, IsDefault, CreationDateUTC, LastModifiedDateUTC)

                        NameServersRef.Add(NameServerRef)

                    Loop

                    DataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", "The stored procedure NameServersGet executed successfully.")

                    Response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServersGet")

            End Select

        Catch ex As SqlException

            Dim SqlError As SqlError

            ' Logs a header line first, then one line per SqlError, so multi-error batches show
            ' each procedure, number and message.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", "The stored procedure NameServersGet failed with the following exceptions...")

            Response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServersGet")

            For Each SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            ' AdvancedErrors carries the stack trace, while the logged lines carry the SQL
            ' details.
            Response.AdvancedErrors = _
              String.Format("An exception occurred while attempting to retrieve Name Servers (Service Id: {0}): {1}", _
              ServiceId, ex.StackTrace())

        Finally

            ' The reader is disposed on every path, including after an exception part-way through
            ' the loop.
            If DataReader IsNot Nothing Then
                DataReader.Dispose()
            End If

            ' Close and Dispose run only when the connection reached the Open state. If Open
            ' itself failed, nothing is released here.
            If Conn.State = ConnectionState.Open Then
                Conn.Close()
                Conn.Dispose()
            End If

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Loads at most one row for the name and service id pair. If no row exists, NameServerRef is
    ''' not touched and the Result is still a success.
    ''' </summary>
    Friend Function GetNameServer(ByVal Name As String, ByVal ServiceId As Integer, ByRef NameServerRef As NameServer) As Result

        Dim Response As New Result()

        Dim Conn As New SqlConnection()

        Dim DataReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServer", "Attempting to retrieve a Name Server from the database.")

        Conn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try

            Conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServer", _
              String.Format("Executing stored procedure NameServerGet with parameters (@Name: {0}, @ServiceId: {1}).", _
              Name, ServiceId))

            Select Case Helm4DB.NameServerGet(Conn, Name, ServiceId, DataReader)

                Case 0

                    ' Only the first row is read, so any further rows for the same key would be
                    ' ignored.
                    If DataReader.Read() = True Then

                        Dim cName As String = DataReader.Item("Name")
                        Dim cServiceId As Integer = DataReader.Item("ServiceId")
                        Dim IpAddress As String = DataReader.Item("IpAddress")
                        Dim IsDefault As Boolean = DataReader.Item("IsDefault")
                        ' The conversion is the same tick-count-to-UTC conversion used in
                        ' GetNameServers, and it must stay matched with the Ticks values that Save
                        ' writes.
                        Dim CreationDateUTC As DateTime = New DateTime(DataReader.Item("CreationDate"), DateTimeKind.Utc)
                        Dim LastModifiedDateUTC As DateTime = New DateTime(DataReader.Item("LastModifiedDate"), DateTimeKind.Utc)

                        NameServerRef = New NameServer(cName, cServiceId, IpAddress, IsDefault, CreationDateUTC, LastModifiedDateUTC)

                        DataReader.Close()

                    End If

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServer", "The stored procedure NameServerGet executed successfully.")

                    ' Success is set whether or not a row was found. Callers tell the two cases
                    ' apart by checking NameServerRef for Nothing.
                    Response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServerGet")

            End Select

        Catch ex As SqlException

            Dim SqlError As SqlError

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServer", "The stored procedure NameServerGet failed with the following exceptions...")

            ' The error handling follows the same pattern as GetNameServers: set a failure status,
            ' then log each SqlError in the exception.
            Response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServerGet")

            For Each SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServer", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            Response.AdvancedErrors = _
              String.Format("An exception occurred while attempting to retrieve a Name Server: {0}", _
              ex.StackTrace())

        Finally

            ' The reader is disposed here as well, because it is closed above only when a row was
            ' read.
            If DataReader IsNot Nothing Then
                DataReader.Dispose()
            End If

            If Conn.State = ConnectionState.Open Then
                Conn.Close()
                Conn.Dispose()
            End If

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Has three outcomes. A new object is inserted, a dirty existing object is updated, and a
    ''' clean existing object causes no database call, returning the Result exactly as constructed.
    ''' </summary>
    Friend Function Save(ByRef NameServerRef As NameServer) As Result

        Dim Response As New Result()

        Dim Conn As New SqlConnection()

        Dim StoredProcedureParameters As StringBuilder = New StringBuilder()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Name Server data to the database.")

        ' Was the record added to the database?
        If NameServerRef.IsNew = True Then

            ' The connection string is fetched only inside the branches that actually touch the
            ' database.
            Conn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try

                ' This builder only formats the parameter list for the debug log. The values
                ' themselves are passed to Helm4DB separately below.
                StoredProcedureParameters.AppendFormat("(@Name: {0}, @ServiceId: {1}, ", NameServerRef.Name, NameServerRef.ServiceId)
                StoredProcedureParameters.AppendFormat("@IpAddress: {0}, @IsDefault: {1}, ", NameServerRef.IpAddress, NameServerRef.IsDefault)
                ' The creation date is written as its tick count, which is the format that
                ' GetNameServer and GetNameServers convert back with New DateTime(ticks, Utc).
                StoredProcedureParameters.AppendFormat("@CreationDate: {0})", NameServerRef.CreationDateUTC.Ticks())

                Conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                  String.Format("Executing stored procedure NameServerAdd with parameters {0}.", _
                  StoredProcedureParameters.ToString()))

                Dim rows As Integer

                Select Case Helm4DB.NameServerAdd(Conn, NameServerRef.Name, NameServerRef.ServiceId, _
                  NameServerRef.IpAddress, NameServerRef.IsDefault, NameServerRef.CreationDateUTC.Ticks, rows)

                    Case 0
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          "The stored procedure NameServerAdd executed successfully.")

                        Response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServerAdd")
                        ' The object's Key is returned in the Result so that the caller can
                        ' identify the saved record.
                        Response.SetString(NameServerRef.Key())
                        ' Clearing both flags on success means a repeated Save with no changes
                        ' skips the database. On failure the flags stay set, so a later Save
                        ' retries the same operation.
                        NameServerRef.IsNew = False
                        NameServerRef.IsDirty = False
                End Select

            Catch ex As SqlException

                Dim SqlError As SqlError

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure NameServerAdd failed with the following exceptions...")

                Response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServerAdd")

                For Each SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
                Next

                Response.AdvancedErrors = _
                  String.Format("An exception occurred while attempting to add a Name Server: {0}", _
                  ex.StackTrace())

            Finally

                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                    Conn.Dispose()
                End If

            End Try

        Else

            ' An object that is neither new nor dirty falls through without opening a connection.
            If NameServerRef.IsDirty = True Then

                Conn.ConnectionString = HelmData.GetInstance().GetConnStr()

                Try

                    StoredProcedureParameters.AppendFormat("(@Name: {0}, @ServiceId: {1}, ", NameServerRef.Name, NameServerRef.ServiceId)
                    StoredProcedureParameters.AppendFormat("@IpAddress: {0}, @IsDefault: {1}, ", NameServerRef.IpAddress, NameServerRef.IsDefault)
                    ' The update sends LastModifiedDateUTC rather than the creation date. The code
                    ' does not change it here, so whatever value the object holds is what gets
                    ' stored.
                    StoredProcedureParameters.AppendFormat("@LastModifiedDate: {0})", NameServerRef.LastModifiedDateUTC.Ticks())

                    Conn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                      String.Format("Executing stored procedure NameServerUpdate with parameters {0}.", _
                      StoredProcedureParameters.ToString()))

                    Dim rows As Integer

                    ' Name and ServiceId are passed as the row's identity, along with the fields
                    ' to overwrite.
                    Select Case Helm4DB.NameServerUpdate(Conn, NameServerRef.Name, NameServerRef.ServiceId, _
                      NameServerRef.IpAddress, NameServerRef.IsDefault, NameServerRef.LastModifiedDateUTC.Ticks, rows)

                        Case 0
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              "The stored procedure NameServerUpdate executed successfully.")

                            Response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServerUpdate")
                            Response.SetString(NameServerRef.Key())
                            NameServerRef.IsNew = False
                            NameServerRef.IsDirty = False
                    End Select

                Catch ex As SqlException

                    Dim SqlError As SqlError

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure NameServerUpdate failed with the following exceptions...")

                    Response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServerUpdate")

                    For Each SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
                    Next

                    Response.AdvancedErrors = _
                      String.Format("An exception occurred while attempting to update a Name Server: {0}", _
                      ex.StackTrace())


                Finally

                    ' The cleanup is the same as in the insert branch: the connection is released
                    ' only if it was opened.
                    If Conn.State = ConnectionState.Open Then
                        Conn.Close()
                        Conn.Dispose()
                    End If

                End Try

            End If

        End If

        Return Response

    End Function

    ''' <summary>
    ''' Removes the row identified by the object's Name and ServiceId. It leaves the object's IsNew
    ''' and IsDirty flags and any collection holding it untouched, so callers must remove the object
    ''' from a cached collection themselves.
    ''' </summary>
    Friend Function Delete(ByRef NameServerRef As NameServer) As Result

        Dim Response As New Result()

        Dim Conn As New SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Name Server from the database.")

        Conn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try

            Conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
              String.Format("Executing stored procedure NameServerDelete with parameters (@Name: {0}, @ServiceId: {1}).", _
              NameServerRef.Name, NameServerRef.ServiceId))

            Dim rows As Integer

            ' A return code other than 0 leaves the Result with no status set, the same as in the
            ' other methods.
            Select Case Helm4DB.NameServerDelete(Conn, NameServerRef.Name, NameServerRef.ServiceId, rows)

                Case 0
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                      "The stored procedure NameServerDelete executed successfully.")
                    Response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServerDelete")
                    ' On success the deleted object's Key is returned in the Result.
                    Response.SetString(NameServerRef.Key)
            End Select

        Catch ex As SqlException

            Dim SqlError As SqlError

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure NameServerDelete failed with the following exceptions...")
            Response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=NameServerDelete")
            For Each SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            Response.AdvancedErrors = _
              String.Format("An exception occurred while attempting to delete a Name Server: {0}", _
              ex.StackTrace)

        Finally

            If Conn.State = ConnectionState.Open Then
                Conn.Close()
                Conn.Dispose()
            End If

        End Try

        Return Response

    End Function

End Class
