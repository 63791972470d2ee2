' Wraps online-service stored procedures in shared Helm4DB methods. Each method builds a
' SqlCommand on the caller's connection, binds typed parameters, executes the command and returns
' the procedure's integer RETURN value. Row-returning methods pass a reader produced by
' BufferReader back through the ByRef dr argument. Row-changing methods report ExecuteNonQuery's
' count through RecordsAffected and copy any InputOutput parameter back to its ByRef argument.
' OnlineServicesGet is the only method that reads the shared OnlineSvcCache, keyed by account and
' service type. OnlineServiceUpdate is the only method that invalidates it, so the two must be
' kept in step when either changes.
Imports System.Data
Imports System.Collections.Generic
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports Microsoft.Practices.EnterpriseLibrary.Caching.Expirations

Partial Public NotInheritable Class Helm4DB


    ''' <summary>
    ''' Returns the rows for one online service and service pair through dr. The procedure's RETURN
    ''' value is the function result, so callers must check both the reader and the returned code.
    ''' </summary>
    Public Shared Function OnlineServiceServiceGet(ByRef Connection As SqlClient.SqlConnection, OnlineServiceId_param As Integer, ServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        ' The command borrows the caller's connection and never opens or closes it. SqlCommand
        ' throws InvalidOperationException at execution if the connection is not already open.
        Command.Connection = Connection
        ' Every command in this class uses the same COMMAND_TIMEOUT, which SqlCommand counts in
        ' seconds. A procedure that runs longer raises a SqlException rather than returning a
        ' code.
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServiceGet"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Command.Parameters("@ServiceId").Direction = ParameterDirection.Input


        ' A ReturnValue parameter receives the integer from the procedure's RETURN statement.
        ' Because CommandType is StoredProcedure, SqlClient binds parameters by name, so their
        ' order in the collection does not matter.
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The reader is handed to the caller still open, and disposing the command below does not
        ' close it. The caller owns dr and must close it.
        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        ' Value is an Object and is converted implicitly to Integer here. If the parameter came
        ' back as DBNull, the conversion would throw instead of returning a code.
        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Looks up online-service rows by an IP address string rather than by id. It follows the same
    ''' build, execute, read-return and dispose sequence as OnlineServiceServiceGet.
    ''' </summary>
    Public Shared Function OnlineServiceServiceGetByIpAddress(ByRef Connection As SqlClient.SqlConnection, IpAddress_param As String, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServiceGetByIpAddress"
        Command.CommandType = CommandType.StoredProcedure


        ' VarChar is the non-Unicode string type. With no Size set, SqlClient sizes the parameter
        ' from the length of the string passed in.
        Command.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        Command.Parameters("@IpAddress").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Inserts one setting scoped by online service, service and service extension. The new row's
    ''' id comes back through SettingId_param, and the row count comes back through RecordsAffected.
    ''' </summary>
    Public Shared Function OnlineServiceServiceSettingAdd(ByRef Connection As SqlClient.SqlConnection, OnlineServiceId_param As Integer, ServiceId_param As Integer, ServiceExtensionId_param As Integer, SettingName_param As String, SettingValue_param As String, CreationDate_param As Long, ByRef SettingId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServiceSettingAdd"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Command.Parameters("@ServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        Command.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@SettingName", SqlDbType.NVarChar).Value = SettingName_param
        Command.Parameters("@SettingName").Direction = ParameterDirection.Input

        Command.Parameters.Add("@SettingValue", SqlDbType.NVarChar).Value = SettingValue_param
        Command.Parameters("@SettingValue").Direction = ParameterDirection.Input

        Command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        Command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' InputOutput both sends the caller's current SettingId_param value and receives whatever
        ' the procedure assigns to @SettingId. The caller's variable is overwritten after
        ' execution.
        Command.Parameters.Add("@SettingId", SqlDbType.Int).Value = SettingId_param
        Command.Parameters("@SettingId").Direction = ParameterDirection.InputOutput


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the number of rows affected by insert, update or delete
        ' statements. It returns -1 when the procedure reports no such count, for example under
        ' SET NOCOUNT ON.
        RecordsAffected = Command.ExecuteNonQuery()
        ' Output values are read only after ExecuteNonQuery has completed, because that is when
        ' SqlClient fills them in. A DBNull @SettingId would fail the implicit Integer conversion.
        SettingId_param = Command.Parameters("@SettingId").Value
        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Deletes a setting by its id alone; no online-service or service scope is passed to the
    ''' procedure.
    ''' </summary>
    Public Shared Function OnlineServiceServiceSettingDelete(ByRef Connection As SqlClient.SqlConnection, SettingId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServiceSettingDelete"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@SettingId", SqlDbType.Int).Value = SettingId_param
        Command.Parameters("@SettingId").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = Command.ExecuteNonQuery()
        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Fetches one named setting. The lookup key is four values: online service, service, service
    ''' extension and setting name.
    ''' </summary>
    Public Shared Function OnlineServiceServiceSettingGet(ByRef Connection As SqlClient.SqlConnection, OnlineServiceId_param As Integer, ServiceId_param As Integer, ServiceExtensionId_param As Integer, SettingName_param As String, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServiceSettingGet"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Command.Parameters("@ServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        Command.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        ' NVarChar carries the name as Unicode, unlike the VarChar used for IP addresses. As with
        ' the other strings, SqlClient infers the size from the value.
        Command.Parameters.Add("@SettingName", SqlDbType.NVarChar).Value = SettingName_param
        Command.Parameters("@SettingName").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Same scope as OnlineServiceServiceSettingGet, but without a setting name, so dr yields every
    ''' setting under that online service, service and extension triple.
    ''' </summary>
    Public Shared Function OnlineServiceServiceSettingsGet(ByRef Connection As SqlClient.SqlConnection, OnlineServiceId_param As Integer, ServiceId_param As Integer, ServiceExtensionId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServiceSettingsGet"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Command.Parameters("@ServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        Command.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Identifies the row by SettingId_param and sends the scope, name, value and LastModifiedDate
    ''' as the new contents. RecordsAffected reports how many rows the procedure changed.
    ''' </summary>
    Public Shared Function OnlineServiceServiceSettingUpdate(ByRef Connection As SqlClient.SqlConnection, SettingId_param As Integer, OnlineServiceId_param As Integer, ServiceId_param As Integer, ServiceExtensionId_param As Integer, SettingName_param As String, SettingValue_param As String, LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServiceSettingUpdate"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@SettingId", SqlDbType.Int).Value = SettingId_param
        Command.Parameters("@SettingId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Command.Parameters("@ServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        Command.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@SettingName", SqlDbType.NVarChar).Value = SettingName_param
        Command.Parameters("@SettingName").Direction = ParameterDirection.Input

        Command.Parameters.Add("@SettingValue", SqlDbType.NVarChar).Value = SettingValue_param
        Command.Parameters("@SettingValue").Direction = ParameterDirection.Input

        ' Dates in this class travel as Long values mapped to BigInt, not as DateTime. Callers
        ' must pass the same numeric form the procedures store.
        Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = Command.ExecuteNonQuery()
        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Lists the services attached to one online service through dr. The result is the procedure's
    ''' RETURN code.
    ''' </summary>
    Public Shared Function OnlineServiceServicesGet(ByRef Connection As SqlClient.SqlConnection, OnlineServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServicesGet"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Writes the IP address and LastModifiedDate for one online service and service pair. Unlike
    ''' OnlineServiceUpdate, this does not touch the OnlineServicesGet cache.
    ''' </summary>
    Public Shared Function OnlineServiceServiceUpdate(ByRef Connection As SqlClient.SqlConnection, OnlineServiceId_param As Integer, ServiceId_param As Integer, IpAddress_param As String, LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceServiceUpdate"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Command.Parameters("@ServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        Command.Parameters("@IpAddress").Direction = ParameterDirection.Input

        Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = Command.ExecuteNonQuery()
        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' On a cache hit, answers from OnlineSvcCache without touching the database. On a miss, it
    ''' runs the procedure, buffers the result, stores it with its RETURN code, and hands the caller
    ''' a reader over the buffered rows. Cached entries disappear after their expiration or when
    ''' OnlineServiceUpdate invalidates the cache.
    ''' </summary>
    Public Shared Function OnlineServicesGet(ByRef Connection As SqlClient.SqlConnection, AccountId_param As Integer, OnlineServiceTypeCode_param As Integer, ByRef dr As IDataReader) As Integer
        'rewrote with cache policy appllied. OnlineServicesGet called frequently at runtime. 
        'Using extenal code ref SingletonProvider and TCacheManager to implement cache policy. 
        'Trigger event: invalidate() invoked when the account's services list gets changed(insert,delete,update).

        Dim sc As OnlineSvcCache = Nothing
        ' sc, key and crdr stay Nothing when caching is disabled. The later branches test only sc
        ' to decide whether to wrap and store the result, so these three must be set together.
        Dim cc As CacheContainer = Nothing
        Dim key As String = Nothing
        Dim crdr As CacheDataReaderInt = Nothing

        ' The setting is read once per call. A change to the configuration during the call
        ' therefore cannot make the lookup and the store disagree.
        Dim enableCache As Boolean = CacheConfig.IsCacheEnabled
        If enableCache Then
            sc = SingletonProvider(Of OnlineSvcCache).Instance
            ' The key joins the two inputs with an underscore. For example, account 42 with type
            ' code 3 gives "42_3", so each account and type combination has its own entry.
            key = String.Format("{0}_{1}", AccountId_param, OnlineServiceTypeCode_param)
            ' A read lock lets concurrent callers look up entries at the same time. Writers wait
            ' until the Using block disposes the lock.
            Using scl As ReadLock = New ReadLock(sc.LockObj)
                cc = sc.Dict.GetData(key)
                If cc IsNot Nothing Then
                    ' A hit returns a new CacheDataReader over the stored data together with the
                    ' stored RETURN code. It exits before any command is built, so Connection is
                    ' not used on this path.
                    dr = New CacheDataReader(cc.CacheDataReader)
                    Return cc.RetVal
                End If
            End Using
        End If

        ' This point is reached on a cache miss or when caching is disabled. The read lock has
        ' already been released, so other threads may run the same query concurrently.
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServicesGet"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Command.Parameters("@AccountId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        Command.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        If sc IsNot Nothing Then
            ' The buffered result is kept in crdr so it can be stored in the cache below. The
            ' caller receives a separate CacheDataReader built over the same crdr, the same
            ' wrapping a cache hit uses.
            crdr = New CacheDataReaderInt(BufferReader(Command.ExecuteReader(CommandBehavior.Default)))
            dr = New CacheDataReader(crdr)
        Else
            ' With caching off, the caller gets the plain BufferReader result, as in the other
            ' read methods.
            dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
        End If

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        ' If ExecuteReader or the return-value conversion throws, execution never gets here, so a
        ' failed query is never cached.
        If sc IsNot Nothing Then
            Using scl As WriteLock = New WriteLock(sc.LockObj)
                ' The key is checked again under the write lock because another thread may have
                ' stored it after this call's read lock was released. The first writer's entry
                ' stays in place. This call's result is still returned to its own caller but is
                ' not stored.
                If sc.Dict.Contains(key) = False Then
                    ' Each entry carries the RETURN code with the rows and expires ten minutes
                    ' after insertion, whether or not it is read in between. No refresh action is
                    ' supplied, so an expired entry is simply refilled on the next miss.
                    sc.Dict.Add(key, New CacheContainer(crdr, RetVal), CacheItemPriority.Normal, Nothing, New AbsoluteTime(TimeSpan.FromMinutes(10)))
                End If
            End Using
        End If
        Return RetVal
    End Function


    ''' <summary>
    ''' Returns the online services linked to one package through dr, using the same command
    ''' sequence and return-code convention as the other readers.
    ''' </summary>
    Public Shared Function OnlineServicesGetByPackageId(ByRef Connection As SqlClient.SqlConnection, PackageId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServicesGetByPackageId"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        Command.Parameters("@PackageId").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Returns the online services linked to one plan template through dr.
    ''' </summary>
    Public Shared Function OnlineServicesGetByPlanTemplateId(ByRef Connection As SqlClient.SqlConnection, PlanTemplateId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServicesGetByPlanTemplateId"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Selects online services by ServiceId. IsExtension_param is passed as a bit that the
    ''' procedure uses alongside that id.
    ''' </summary>
    Public Shared Function OnlineServicesGetByServiceId(ByRef Connection As SqlClient.SqlConnection, ServiceId_param As Integer, IsExtension_param As Boolean, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServicesGetByServiceId"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Command.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' A Boolean maps to SQL bit, so True is sent as 1 and False as 0.
        Command.Parameters.Add("@IsExtension", SqlDbType.Bit).Value = IsExtension_param
        Command.Parameters("@IsExtension").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    Public Shared Function OnlineServicesSearchByIpAddress(ByRef Connection As SqlClient.SqlConnection, IpAddress_param As String, ByRef Count_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServicesSearchByIpAddress"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        Command.Parameters("@IpAddress").Direction = ParameterDirection.Input

        Command.Parameters.Add("@Count", SqlDbType.Int).Value = Count_param
        Command.Parameters("@Count").Direction = ParameterDirection.InputOutput


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = Command.ExecuteNonQuery()
        ' Count_param is overwritten with the procedure's value. Whatever the caller passed in is
        ' only its initial input.
        Count_param = Command.Parameters("@Count").Value
        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Returns bandwidth totals for one online service between StartDate_param and EndDate_param.
    ''' Both dates are sent as BigInt in the same numeric form as the other dates here.
    ''' </summary>
    Public Shared Function OnlineServiceTotalBandwidthGet(ByRef Connection As SqlClient.SqlConnection, StartDate_param As Long, EndDate_param As Long, OnlineServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceTotalBandwidthGet"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        Command.Parameters("@StartDate").Direction = ParameterDirection.Input

        Command.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        Command.Parameters("@EndDate").Direction = ParameterDirection.Input

        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Returns the disk space total for one online service through dr. Unlike the bandwidth query,
    ''' this one takes no date range.
    ''' </summary>
    Public Shared Function OnlineServiceTotalDiskspaceGet(ByRef Connection As SqlClient.SqlConnection, OnlineServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceTotalDiskspaceGet"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Looks up one online service type by its code and returns the row through dr.
    ''' </summary>
    Public Shared Function OnlineServiceTypeGet(ByRef Connection As SqlClient.SqlConnection, OnlineServiceTypeCode_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceTypeGet"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        Command.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return RetVal


    End Function

    ''' <summary>
    ''' Rewrites the core fields of one online service: type code, name, account, package, plan
    ''' template and modified date. It then invalidates the OnlineServicesGet cache, because these
    ''' fields feed that cache's account and type lookup.
    ''' </summary>
    Public Shared Function OnlineServiceUpdate(ByRef Connection As SqlClient.SqlConnection, OnlineServiceId_param As Integer, OnlineServiceTypeCode_param As Integer, Name_param As String, AccountId_param As Integer, PackageId_param As Integer, PlanTemplateId_param As Integer, LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim RetVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "OnlineServiceUpdate"
        Command.CommandType = CommandType.StoredProcedure


        Command.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        Command.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        Command.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        Command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        Command.Parameters("@Name").Direction = ParameterDirection.Input

        Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Command.Parameters("@AccountId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        Command.Parameters("@PackageId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input


        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' If ExecuteNonQuery throws, the invalidation below is skipped and the cache keeps its
        ' current entries.
        RecordsAffected = Command.ExecuteNonQuery()
        RetVal = Command.Parameters("@return").Value
        If Not (Command Is Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
        ' Invalidate takes no key, so it is not limited to this account's entry. It runs whatever
        ' RetVal or RecordsAffected show, and whether or not CacheConfig.IsCacheEnabled is set.
        Dim sc As OnlineSvcCache = SingletonProvider(Of OnlineSvcCache).Instance
        sc.Invalidate()

        Return RetVal
    End Function
End Class
