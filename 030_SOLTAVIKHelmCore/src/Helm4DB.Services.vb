' Wraps server and service stored procedures, one shared method per procedure, each named after
' the procedure it runs: server lookups and updates, and service records with their DNS templates,
' extensions, limits and bandwidth data. Each method builds a fresh SqlCommand on the caller's
' connection and binds its arguments as typed input parameters. Where the procedure hands back a
' flag or a new id, it adds an InputOutput parameter, and it always adds a ReturnValue parameter.
' Non-query methods report the affected row count through RecordsAffected. Query methods pass the
' live reader through BufferReader, which copies every result set into memory and closes it, so
' output and return values can be read afterwards. The connection must already be open, since
' SqlCommand refuses to run on a closed one, and none of these methods opens or closes it.
Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

    '*****************************************************************************
    Public Shared Function ServerSearchByIpAddress(ByRef Connection As SqlConnection, _
                                                       ByVal IpAddress_param As String, _
                                                       ByRef IsFound_param As Boolean, _
                                                       ByRef RecordsAffected As Integer) As Integer

        ' Checks whether a server exists for an IP address without returning any rows. The answer
        ' comes back only through the @IsFound flag, and the procedure's int return code is passed
        ' to the caller unchanged. Because @IsFound is InputOutput, the caller's incoming
        ' IsFound_param value is also sent to the procedure before being overwritten.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        ' The same COMMAND_TIMEOUT, in seconds, applies to every procedure here. A call that runs
        ' longer is cancelled by SqlClient and surfaces as a SqlException from the Execute call.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerSearchByIpAddress"
        ' StoredProcedure makes CommandText a procedure name rather than SQL text, so the string
        ' must match the procedure's name exactly, and parameters are sent by name rather than by
        ' position.
        cmd.CommandType = CommandType.StoredProcedure


        ' @IpAddress varchar
        cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        ' Input is already the default direction of a new SqlParameter. Setting it explicitly
        ' keeps every parameter in this class declared the same way. No size is set, so SqlClient
        ' takes it from the string's length.
        cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input

        ' @IsFound bit
        cmd.Parameters.Add("@IsFound", SqlDbType.Bit).Value = IsFound_param
        ' InputOutput sends the caller's value and reads back the procedure's. If the procedure
        ' never assigns @IsFound, the original value returns unchanged. If it assigns NULL, the
        ' CBool below throws InvalidCastException and the return code is never read.
        cmd.Parameters("@IsFound").Direction = ParameterDirection.InputOutput

        cmd.Parameters.Add("@return", SqlDbType.Int)
        ' ReturnValue captures the integer from the procedure's RETURN statement, and SQL Server
        ' reports 0 when the procedure ends without an explicit value. The name @return is local
        ' to this command and need not match anything in the procedure.
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery counts rows touched by INSERT, UPDATE and DELETE. It gives -1 when the
        ' procedure runs SET NOCOUNT ON or only reads, so a lookup like this can report -1 rather
        ' than a count.
        RecordsAffected = cmd.ExecuteNonQuery()

        ' @IsFound bit
        IsFound_param = CBool(cmd.Parameters("@IsFound").Value)

        ' Output and return values exist only once execution has finished, so they are read after
        ' ExecuteNonQuery and before the parameters are cleared. Read any earlier, Value would be
        ' Nothing, and CInt(Nothing) yields 0, hiding the real code.
        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            ' Clearing detaches each SqlParameter from this command. From here on, the values
            ' already copied into locals and ByRef arguments are all that remain of the call's
            ' results.
            cmd.Parameters.Clear()
            ' A SqlException or a failed cast above leaves the method before this block and
            ' propagates to the caller as it was thrown.
            cmd.Dispose()
        End If

        ' Non-zero codes are not interpreted here; their meaning is settled between the procedure
        ' and the caller.
        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServerSearchByName(ByRef Connection As SqlConnection, _
                                                       ByVal NetBiosName_param As String, _
                                                       ByRef IsFound_param As Boolean, _
                                                       ByRef RecordsAffected As Integer) As Integer

        ' Same shape as the IP lookup but keyed on the NetBIOS name. Only @IsFound and the return
        ' code carry the answer, and RecordsAffected reflects whatever row-count reporting the
        ' procedure leaves on.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerSearchByName"
        cmd.CommandType = CommandType.StoredProcedure


        ' @NetBiosName varchar
        cmd.Parameters.Add("@NetBiosName", SqlDbType.VarChar).Value = NetBiosName_param
        ' VarChar sends the name as non-Unicode text in the database's code page, so any character
        ' that code page cannot hold is converted before the procedure compares it.
        cmd.Parameters("@NetBiosName").Direction = ParameterDirection.Input

        ' @IsFound bit
        cmd.Parameters.Add("@IsFound", SqlDbType.Bit).Value = IsFound_param
        ' As with the IP lookup, a NULL written back into @IsFound makes the CBool below throw,
        ' and that replaces a normal return.
        cmd.Parameters("@IsFound").Direction = ParameterDirection.InputOutput

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ' @IsFound bit
        IsFound_param = CBool(cmd.Parameters("@IsFound").Value)

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServersGet(ByRef Connection As SqlConnection, _
                            ByRef dr As IDataReader) As Integer

        ' Takes no filter parameters and hands back whatever rows the procedure selects. The
        ' caller reads them from dr, which is a detached copy, not the SqlClient reader.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServersGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@return", SqlDbType.Int)
        ' A query procedure still reports a RETURN code. SqlClient fills it in only after the
        ' reader is closed, which is why it is read after BufferReader has finished.
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The rows are read in full and handed back through an in-memory reader, so the return
        ' code is available and the connection is free for other commands. CommandBehavior.Default
        ' means closing the SqlClient reader leaves the connection open.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' With a still-open SqlDataReader this Value would be Nothing, and CInt would turn that
        ' into 0. A failure code would then read as success, so this line has to stay after the
        ' buffering call.
        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            ' The buffered dr does not depend on this command, so disposing the command here
            ' leaves the caller's rows intact.
            cmd.Dispose()
        End If

        Return returnValue
    End Function

    '*****************************************************************************
    Public Shared Function ServerUpdate(ByRef Connection As SqlConnection, _
                            ByVal ServerId_param As Integer, _
                            ByVal FriendlyName_param As String, _
                            ByVal NetBiosName_param As String, _
                            ByVal IpAddress_param As String, _
                            ByVal Port_param As String, _
                            ByVal Password_param As String, _
                            ByVal LastSynchronisedDate_param As Long, _
                            ByVal HelmVersionInstalled_param As String, _
                            ByVal LastModifiedDate_param As Long, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Sends all nine server fields in one call, keyed by @ServerId. The method has no way to
        ' leave a parameter out, so the caller must pass current values even for fields it does
        ' not mean to change.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerUpdate"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServerId int
        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        ' @FriendlyName nvarchar
        cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
        ' FriendlyName is the only NVarChar field in this update, so it keeps any Unicode
        ' characters. The other text fields go as VarChar and are subject to code-page conversion.
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input

        ' @NetBiosName varchar
        cmd.Parameters.Add("@NetBiosName", SqlDbType.VarChar).Value = NetBiosName_param
        cmd.Parameters("@NetBiosName").Direction = ParameterDirection.Input

        ' @IpAddress varchar
        cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input

        ' @Port varchar
        cmd.Parameters.Add("@Port", SqlDbType.VarChar).Value = Port_param
        ' Port travels as text rather than a number, so the caller's formatting passes through
        ' unchanged and no numeric range check happens on this side.
        cmd.Parameters("@Port").Direction = ParameterDirection.Input

        ' @Password varchar
        cmd.Parameters.Add("@Password", SqlDbType.VarChar).Value = Password_param
        cmd.Parameters("@Password").Direction = ParameterDirection.Input

        ' @LastSynchronisedDate bigint
        cmd.Parameters.Add("@LastSynchronisedDate", SqlDbType.BigInt).Value = LastSynchronisedDate_param
        ' Dates are carried as Long into bigint, both 64-bit signed, so any Long fits without
        ' overflow. This code never interprets the number; it is passed as given.
        cmd.Parameters("@LastSynchronisedDate").Direction = ParameterDirection.Input

        ' @HelmVersionInstalled varchar
        cmd.Parameters.Add("@HelmVersionInstalled", SqlDbType.VarChar).Value = HelmVersionInstalled_param
        cmd.Parameters("@HelmVersionInstalled").Direction = ParameterDirection.Input

        ' @LastModifiedDate bigint
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The row count and the return code are separate channels, and both reach the caller: one
        ' through RecordsAffected, the other as the function result.
        RecordsAffected = cmd.ExecuteNonQuery()

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceAdd(ByRef Connection As SqlConnection, _
                            ByVal ServerId_param As Integer, _
                            ByVal FriendlyName_param As String, _
                            ByVal ProviderGuid_param As Guid, _
                            ByVal ProviderVersion_param As String, _
                            ByVal IsInstalled_param As Boolean, _
                            ByVal CreationDate_param As Long, _
                            ByRef ServiceId_param As Integer, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Creates a service under a server and returns the new service's id in the caller's own
        ' variable. For example, a caller that passes ServiceId_param = 0 ends up holding whatever
        ' value the procedure writes to @ServiceId, say 17.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceAdd"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServerId int
        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        ' @FriendlyName nvarchar
        cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input

        ' @ProviderGuid uniqueidentifier
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        ' The Guid maps directly to uniqueidentifier, so the provider id is neither formatted nor
        ' parsed as a string here.
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input

        ' @ProviderVersion varchar
        cmd.Parameters.Add("@ProviderVersion", SqlDbType.VarChar).Value = ProviderVersion_param
        cmd.Parameters("@ProviderVersion").Direction = ParameterDirection.Input

        ' @IsInstalled bit
        cmd.Parameters.Add("@IsInstalled", SqlDbType.Bit).Value = IsInstalled_param
        ' Boolean to Bit: True is sent as 1 and False as 0.
        cmd.Parameters("@IsInstalled").Direction = ParameterDirection.Input

        ' @CreationDate bigint
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        ' InputOutput rather than Output, so the caller's current ServiceId_param is sent too. If
        ' @ServiceId comes back NULL, the CInt below throws InvalidCastException and the return
        ' code is never read.
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.InputOutput

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ' @ServiceId int
        ServiceId_param = CInt(cmd.Parameters("@ServiceId").Value)

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceBandwidthGet(ByRef Connection As SqlConnection, _
                ByVal StartDate_param As Long, _
                ByVal EndDate_param As Long, _
                ByVal OnlineServiceId_param As Integer, _
                ByVal ServiceId_param As Integer, _
                ByRef dr As IDataReader) As Integer

        ' Fetches bandwidth rows for a date range, an online service id and a service id. The
        ' bounds are passed exactly as given, and nothing here checks their order or range before
        ' the procedure sees them.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceBandwidthGet"
        cmd.CommandType = CommandType.StoredProcedure


        ' @StartDate bigint
        cmd.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        cmd.Parameters("@StartDate").Direction = ParameterDirection.Input

        ' @EndDate bigint
        cmd.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        cmd.Parameters("@EndDate").Direction = ParameterDirection.Input

        ' @OnlineServiceId int
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' As in ServersGet, dr is an in-memory copy of the rows, so the connection can be reused
        ' at once.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' Read only after BufferReader has closed the live reader, for the same reason as in
        ' ServersGet.
        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceDelete(ByRef Connection As SqlConnection, _
                            ByVal ServiceId_param As Integer, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Deletes by service id alone. Whether dependent templates, extensions or limits are
        ' removed with the service is up to the procedure, not this method.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceDelete"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceDnsTemplateAdd(ByRef Connection As SqlConnection, _
                            ByVal ServiceId_param As Integer, _
                            ByVal IsDynamic_param As Boolean, _
                            ByVal DnsRecordName_param As String, _
                            ByVal DnsRecordData_param As String, _
                            ByVal DnsRecordPreference_param As Integer, _
                            ByVal DnsTemplateType_param As Byte, _
                            ByVal CreationDate_param As Long, _
                            ByRef DnsTemplateId_param As Integer, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Adds one DNS template to a service and hands back the new template id through
        ' DnsTemplateId_param. It follows the same InputOutput pattern as ServiceAdd, and that id
        ' is what ServiceDnsTemplateGet, Update and Delete later take.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceDnsTemplateAdd"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @IsDynamic bit
        cmd.Parameters.Add("@IsDynamic", SqlDbType.Bit).Value = IsDynamic_param
        cmd.Parameters("@IsDynamic").Direction = ParameterDirection.Input

        ' @DnsRecordName varchar
        cmd.Parameters.Add("@DnsRecordName", SqlDbType.VarChar).Value = DnsRecordName_param
        cmd.Parameters("@DnsRecordName").Direction = ParameterDirection.Input

        ' @DnsRecordData varchar
        cmd.Parameters.Add("@DnsRecordData", SqlDbType.VarChar).Value = DnsRecordData_param
        cmd.Parameters("@DnsRecordData").Direction = ParameterDirection.Input

        ' @DnsRecordPreference int
        cmd.Parameters.Add("@DnsRecordPreference", SqlDbType.Int).Value = DnsRecordPreference_param
        cmd.Parameters("@DnsRecordPreference").Direction = ParameterDirection.Input

        ' @DnsTemplateType tinyint
        cmd.Parameters.Add("@DnsTemplateType", SqlDbType.TinyInt).Value = DnsTemplateType_param
        ' Byte and tinyint share the 0 to 255 range, so every Byte the caller can pass fits this
        ' parameter without conversion errors.
        cmd.Parameters("@DnsTemplateType").Direction = ParameterDirection.Input

        ' @CreationDate bigint
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' @DnsTemplateId int
        cmd.Parameters.Add("@DnsTemplateId", SqlDbType.Int).Value = DnsTemplateId_param
        ' A NULL returned in @DnsTemplateId makes the CInt below throw, and the caller then gets
        ' an exception instead of the return code.
        cmd.Parameters("@DnsTemplateId").Direction = ParameterDirection.InputOutput

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ' @DnsTemplateId int
        DnsTemplateId_param = CInt(cmd.Parameters("@DnsTemplateId").Value)

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceDnsTemplateDelete(ByRef Connection As SqlConnection, _
                            ByVal DnsTemplateId_param As Integer, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Removes a template keyed only by its template id, the value ServiceDnsTemplateAdd
        ' returned.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceDnsTemplateDelete"
        cmd.CommandType = CommandType.StoredProcedure


        ' @DnsTemplateId int
        cmd.Parameters.Add("@DnsTemplateId", SqlDbType.Int).Value = DnsTemplateId_param
        cmd.Parameters("@DnsTemplateId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceDnsTemplateGet(ByRef Connection As SqlConnection, _
                            ByVal DnsTemplateId_param As Integer, _
                            ByRef dr As IDataReader) As Integer

        ' Reads one template by id into a buffered dr. If the procedure selects no rows, the first
        ' dr.Read returns False, and the return code is the only other signal.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceDnsTemplateGet"
        cmd.CommandType = CommandType.StoredProcedure


        ' @DnsTemplateId int
        cmd.Parameters.Add("@DnsTemplateId", SqlDbType.Int).Value = DnsTemplateId_param
        cmd.Parameters("@DnsTemplateId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' If the procedure raises an error partway through its rows, the exception comes out of
        ' this line before dr is assigned, so the caller's dr keeps its previous value.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceDnsTemplatesGet(ByRef Connection As SqlConnection, _
                            ByVal ServiceId_param As Integer, _
                            ByRef dr As IDataReader) As Integer

        ' Lists every template of one service, the plural counterpart of ServiceDnsTemplateGet.
        ' The caller can loop over dr with Read after this returns, even if Connection has since
        ' been closed or reused.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceDnsTemplatesGet"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Memory use here grows with the number of template rows, since all of them are copied
        ' before the method returns.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceDnsTemplateUpdate(ByRef Connection As SqlConnection, _
                            ByVal DnsTemplateId_param As Integer, _
                            ByVal ServiceId_param As Integer, _
                            ByVal IsDynamic_param As Boolean, _
                            ByVal DnsRecordName_param As String, _
                            ByVal DnsRecordData_param As String, _
                            ByVal DnsRecordPreference_param As Integer, _
                            ByVal DnsTemplateType_param As Byte, _
                            ByVal LastModifiedDate_param As Long, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Rewrites a template keyed by @DnsTemplateId and sends ServiceId_param alongside it.
        ' Every field goes each time, so unchanged fields must be passed with their current
        ' values.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceDnsTemplateUpdate"
        cmd.CommandType = CommandType.StoredProcedure


        ' @DnsTemplateId int
        cmd.Parameters.Add("@DnsTemplateId", SqlDbType.Int).Value = DnsTemplateId_param
        cmd.Parameters("@DnsTemplateId").Direction = ParameterDirection.Input

        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @IsDynamic bit
        cmd.Parameters.Add("@IsDynamic", SqlDbType.Bit).Value = IsDynamic_param
        cmd.Parameters("@IsDynamic").Direction = ParameterDirection.Input

        ' @DnsRecordName varchar
        cmd.Parameters.Add("@DnsRecordName", SqlDbType.VarChar).Value = DnsRecordName_param
        cmd.Parameters("@DnsRecordName").Direction = ParameterDirection.Input

        ' @DnsRecordData varchar
        cmd.Parameters.Add("@DnsRecordData", SqlDbType.VarChar).Value = DnsRecordData_param
        cmd.Parameters("@DnsRecordData").Direction = ParameterDirection.Input

        ' @DnsRecordPreference int
        cmd.Parameters.Add("@DnsRecordPreference", SqlDbType.Int).Value = DnsRecordPreference_param
        cmd.Parameters("@DnsRecordPreference").Direction = ParameterDirection.Input

        ' @DnsTemplateType tinyint
        cmd.Parameters.Add("@DnsTemplateType", SqlDbType.TinyInt).Value = DnsTemplateType_param
        cmd.Parameters("@DnsTemplateType").Direction = ParameterDirection.Input

        ' @LastModifiedDate bigint
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        ' Update takes LastModifiedDate where Add takes CreationDate. Either way the timestamp is
        ' whatever the caller passes, because nothing here reads a clock.
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceExtensionAdd(ByRef Connection As SqlConnection, _
                            ByVal ServiceId_param As Integer, _
                            ByVal ServiceExtensionId_param As Integer, _
                            ByVal CreationDate_param As Long, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Links an extension id to a service. Unlike ServiceAdd and ServiceDnsTemplateAdd it has
        ' no InputOutput id, because the caller already holds both ids, and only RecordsAffected
        ' and the return code report the outcome.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceExtensionAdd"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @ServiceExtensionId int
        cmd.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        cmd.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        ' @CreationDate bigint
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceExtensionDelete(ByRef Connection As SqlConnection, _
                            ByVal ServiceId_param As Integer, _
                            ByVal ServiceExtensionId_param As Integer, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Removes the link using the same pair of ids that ServiceExtensionAdd was given.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceExtensionDelete"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @ServiceExtensionId int
        cmd.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        cmd.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceExtensionGet(ByRef Connection As SqlConnection, _
                            ByVal ServiceExtensionId_param As Integer, _
                            ByRef dr As IDataReader) As Integer

        ' Looks up by extension id alone, without a service id, whereas ServiceExtensionDelete
        ' needs both ids.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceExtensionGet"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServiceExtensionId int
        cmd.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        cmd.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceExtensionsGet(ByRef Connection As SqlConnection, _
                            ByVal ServiceId_param As Integer, _
                            ByRef dr As IDataReader) As Integer

        ' Lists the extensions attached to one service. The rows are buffered, so dr stays
        ' readable after the command is disposed below.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceExtensionsGet"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceGet(ByRef Connection As SqlConnection, _
                            ByVal ServiceId_param As Integer, _
                            ByVal IncludeExtensions_param As Boolean, _
                            ByRef dr As IDataReader) As Integer

        ' Loads one service into dr, with @IncludeExtensions sent as a bit. If the procedure
        ' returns more than one result set, each becomes its own table in dr, and the caller moves
        ' from one to the next with NextResult.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceGet"
        cmd.CommandType = CommandType.StoredProcedure


        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @IncludeExtensions bit
        cmd.Parameters.Add("@IncludeExtensions", SqlDbType.Bit).Value = IncludeExtensions_param
        cmd.Parameters("@IncludeExtensions").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' All result sets are copied into memory at this point, so memory use grows with the total
        ' rows across them.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceLimitAdd(ByRef Connection As SqlConnection, _
                            ByVal LimitName_param As String, _
                            ByVal ServiceId_param As Integer, _
                            ByVal MethodName_param As String, _
                            ByVal Action_param As Integer, _
                            ByVal CreationDate_param As Long, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Records a named limit for one method of a service, with an integer action and a
        ' caller-supplied creation date. Nothing is handed back beyond the row count and the
        ' return code.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceLimitAdd"
        cmd.CommandType = CommandType.StoredProcedure


        ' @LimitName varchar
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input

        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @MethodName varchar
        cmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
        cmd.Parameters("@MethodName").Direction = ParameterDirection.Input

        ' @Action int
        cmd.Parameters.Add("@Action", SqlDbType.Int).Value = Action_param
        ' Action is a raw Integer whose meaning lies with the procedure and its callers; no range
        ' or value check happens here.
        cmd.Parameters("@Action").Direction = ParameterDirection.Input

        ' @CreationDate bigint
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Public Shared Function ServiceLimitDelete(ByRef Connection As SqlConnection, _
                            ByVal LimitName_param As String, _
                            ByVal ServiceId_param As Integer, _
                            ByVal MethodName_param As String, _
                            ByRef RecordsAffected As Integer) As Integer

        ' Removes a limit using the same three keys ServiceLimitAdd takes, leaving out Action and
        ' CreationDate: limit name, service id and method name.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceLimitDelete"
        cmd.CommandType = CommandType.StoredProcedure


        ' @LimitName varchar
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input

        ' @ServiceId int
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @MethodName varchar
        cmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
        cmd.Parameters("@MethodName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If (Not (cmd) Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    '*****************************************************************************
    Friend Shared Function BufferReader(ByVal reader As IDataReader) As IDataReader

        ' Copies every result set into memory and closes the reader, so that output and return
        ' parameters are populated. The reader is closed here even when reading fails, since the
        ' caller never gets it to close.
        Dim ds As New DataSet
        ' With constraints off, rows are kept exactly as returned. Load does not throw
        ' ConstraintException when rows would break a key or uniqueness rule the table picks up
        ' while loading.
        ds.EnforceConstraints = False
        Using reader
            ' Each Load consumes the current result set and advances the reader to the next one,
            ' closing it after the last, so IsClosed is what ends the loop. For example, a
            ' procedure with two SELECT statements yields two tables in two passes.
            Do While Not reader.IsClosed
                Dim dt As New DataTable
                ' A new table per pass keeps result sets apart, in the same order the procedure
                ' produced them.
                ds.Tables.Add(dt)
                dt.Load(reader)
            Loop
        End Using
        ' CreateDataReader walks the tables in the order they were added, so NextResult on the
        ' returned reader steps through the result sets in the order the procedure produced them.
        ' It holds no connection, so the caller can read it whenever it likes.
        Return ds.CreateDataReader()

    End Function

End Class
