' Runs stored procedures for IP addresses, server and service extensions, bandwidth and disk-space
' retrieval dates, limits, logins and login properties, as shared functions on a connection the
' caller has already opened. Each call builds its own SqlCommand, adds typed inputs and a
' "@return" ReturnValue parameter, runs it, copies results out and disposes the command.
' Query-style functions pass the reader through BufferReader and hand it back in a ByRef
' IDataReader. Non-query functions report rows affected and copy any InputOutput values back into
' ByRef arguments. Apart from the connection, no state is kept between calls.
Imports System
Imports System.Data
Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

    ''' <summary>
    ''' Runs IpAddressesGet and hands its open result set back in dr. The connection must
    ''' already be open, and this method never opens or closes it. The caller owns dr and must
    ''' close it. Because CommandBehavior.Default is used, closing dr leaves the connection
    ''' open.
    ''' </summary>
    Public Shared Function IpAddressesGet(ByRef Connection As SqlConnection, ByRef dr as IDataReader) As Integer
        ' The command is created on each call and is never shared, so concurrent calls on
        ' different connections do not interfere; only the Connection argument links this call to
        ' the caller's other work.
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        ' No Transaction is assigned to the command, so if the connection has a pending local
        ' SqlTransaction, SqlClient rejects the execute with an InvalidOperationException.
        cmd.Connection = Connection
        ' CommandTimeout is in seconds and applies to this command only; when it elapses, the
        ' execute raises a SqlException rather than returning a partial result.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "IpAddressesGet"
        cmd.CommandType = CommandType.StoredProcedure
        ' The ReturnValue parameter receives the integer from the procedure's RETURN statement;
        ' SQL Server reports 0 when a procedure ends without an explicit RETURN value.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' If ExecuteReader throws, dr is never assigned and keeps whatever it held on entry. On
        ' success, dr is overwritten without closing any reader the caller had stored in it.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ' SqlClient fills ReturnValue and Output parameters only once the SqlDataReader that
        ' produced them has been closed, so the number read here depends on what BufferReader did
        ' with that reader. An unfilled Value of Nothing converts to 0 under VB's implicit
        ' conversion.
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            ' Clearing detaches the SqlParameter objects from this command before disposal. The
            ' integer result has already been copied into results, so nothing the caller needs is
            ' lost.
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        ' The status code is handed back as-is; this method raises no error for non-zero values,
        ' so callers must decide what each code means.
        Return results
    End Function


    ''' <summary>
    ''' Runs IpAddressGet with one address string as input, under the same reader contract as
    ''' IpAddressesGet, so the caller must close dr.
    ''' </summary>
    Public Shared Function IpAddressGet(ByRef Connection As SqlConnection, ByVal IpAddress_param As String, ByRef dr as IDataReader) As Integer
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "IpAddressGet"
        cmd.CommandType = CommandType.StoredProcedure
        ' VarChar without an explicit size lets SqlClient size the parameter from the string's
        ' length. A Nothing string leaves the value unset, so the procedure's default is used, or
        ' SQL Server reports a missing parameter. Characters outside the database code page can be
        ' altered, because VarChar is not sent as Unicode.
        cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ' As in IpAddressesGet, this value is only as current as the state of the underlying
        ' reader allows; a Nothing value becomes 0.
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return results
    End Function


    ''' <summary>
    ''' Every address setting is sent on each call and none can be left out, so a caller changing
    ''' one field still has to supply the others.
    ''' </summary>
    Public Shared Function IpAddressUpdate(ByRef Connection As SqlConnection, ByVal IpAddress_param As String, ByVal ServerId_param As Integer, ByVal SubnetMask_param As String, ByVal NatAddress_param As String, ByVal DnsAddress1_param As String, ByVal DnsAddress2_param As String, ByVal GatewayAddress_param As String, ByVal StaticIpAddress_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "IpAddressUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        ' All address fields use the same VarChar binding as in IpAddressGet, with the same
        ' Nothing and code-page behaviour for each string argument.
        cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@SubnetMask", SqlDbType.VarChar).Value = SubnetMask_param
        cmd.Parameters("@SubnetMask").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@NatAddress", SqlDbType.VarChar).Value = NatAddress_param
        cmd.Parameters("@NatAddress").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsAddress1", SqlDbType.VarChar).Value = DnsAddress1_param
        cmd.Parameters("@DnsAddress1").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsAddress2", SqlDbType.VarChar).Value = DnsAddress2_param
        cmd.Parameters("@DnsAddress2").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@GatewayAddress", SqlDbType.VarChar).Value = GatewayAddress_param
        cmd.Parameters("@GatewayAddress").Direction = ParameterDirection.Input
        ' A Boolean bound as Bit is sent as 1 for True and 0 for False.
        cmd.Parameters.Add("@StaticIpAddress", SqlDbType.Bit).Value = StaticIpAddress_param
        cmd.Parameters("@StaticIpAddress").Direction = ParameterDirection.Input
        ' The Long goes through unchanged as a 64-bit BigInt; no unit conversion of the date value
        ' happens here.
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the rows touched by INSERT, UPDATE and DELETE statements in the
        ' procedure, including rows changed by triggers. It returns -1 when the procedure runs
        ' with SET NOCOUNT ON or runs no such statement, so 0 and -1 do not mean the same thing.
        RecordsAffected = cmd.ExecuteNonQuery
        ' No reader is left open after ExecuteNonQuery, so the ReturnValue parameter is already
        ' filled when it is read here.
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        ' Assigning to the function name sets the value returned at End Function, which is the
        ' same as Return results in the reader methods.
        IpAddressUpdate = results

    End Function


    ''' <summary>
    ''' Gets the latest Server Extension.
    ''' </summary>
    ''' <param name="ExtensionGuid_param" type="System.Guid">
    '''    <para>
    '''       The GUID of the Server Extension.
    '''    </para>
    ''' </param>
    ''' <param name="MethodName_param" type="System.String">
    '''    <para>
    '''       The method to use.
    '''    </para>
    ''' </param>
    ''' <param name="dr" type="ByRef System.Data.IDataReader">
    '''    <para>
    '''       The result set of the stored procedure.
    '''    </para>
    ''' </param>
    ''' <returns>
    '''   Integer
    ''' </returns>
    Public Shared Function LatestServerExtensionGet(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal MethodName_param As String, ByRef dr as IDataReader) As Integer
        ' Which row counts as latest is decided entirely by the procedure; this method only
        ' forwards the GUID and the method name and hands back whatever result set comes out.
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LatestServerExtensionGet"
        cmd.CommandType = CommandType.StoredProcedure
        ' UniqueIdentifier takes the Guid structure directly, so the GUID is never formatted as a
        ' string on the way to the server.
        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
        cmd.Parameters("@MethodName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' Because the reader is handed over through ByRef, a caller that reuses one IDataReader
        ' variable across calls must close the earlier reader first, or it is dropped unclosed.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        LatestServerExtensionGet = results
    End Function


    ''' <summary>
    ''' This method returns its date through an InputOutput parameter rather than a result set, so
    ''' it uses ExecuteNonQuery and leaves no reader for the caller to close.
    ''' </summary>
    Public Shared Function LatestServiceBandwidthRetrievalDateGet(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Int32, ByVal ServiceId_param As Int32, ByRef LatestRetrievalDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LatestServiceBandwidthRetrievalDateGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
        ' The caller's current LatestRetrievalDate_param is sent in as the starting value. If the
        ' procedure never assigns the output, that same value comes back. For example, passing 0
        ' gets 0 back unless the procedure sets it.
        cmd.Parameters.Add("@LatestRetrievalDate", SqlDbType.BigInt).Value = LatestRetrievalDate_param
        cmd.Parameters("@LatestRetrievalDate").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        ' The output is readable here because ExecuteNonQuery has completed. If the procedure sets
        ' it to NULL, Value holds DBNull and the implicit conversion to Long throws
        ' InvalidCastException. At that point RecordsAffected has already been set, but
        ' LatestRetrievalDate_param is left unchanged.
        LatestRetrievalDate_param = cmd.Parameters("@LatestRetrievalDate").Value
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        LatestServiceBandwidthRetrievalDateGet = results

    End Function


    ''' <summary>
    ''' This method matches LatestServiceBandwidthRetrievalDateGet in every parameter and step, and
    ''' differs only in the procedure named in CommandText.
    ''' </summary>
    Public Shared Function LatestServiceDiskspaceRetrievalDateGet(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Int32, ByVal ServiceId_param As Int32, ByRef LatestRetrievalDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LatestServiceDiskspaceRetrievalDateGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
        ' The InputOutput value follows the same rule as in the bandwidth method: whatever the
        ' caller passes in is returned unless the procedure overwrites it.
        cmd.Parameters.Add("@LatestRetrievalDate", SqlDbType.BigInt).Value = LatestRetrievalDate_param
        cmd.Parameters("@LatestRetrievalDate").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        ' A NULL output raises InvalidCastException here too, after RecordsAffected has already
        ' been assigned.
        LatestRetrievalDate_param = cmd.Parameters("@LatestRetrievalDate").Value
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        ' The status code is returned separately from the date, so a caller can receive a valid
        ' date alongside a non-zero status, or the reverse.
        LatestServiceDiskspaceRetrievalDateGet = results

    End Function


    ''' <summary>
    ''' Gets the latest Service Extension.
    ''' </summary>
    ''' <param name="ExtensionGuid_param" type="System.Guid">
    '''    <para>
    '''       The GUID of the Service Extension.
    '''    </para>
    ''' </param>
    ''' <param name="MethodName_param" type="System.String">
    '''    <para>
    '''       The method to use.
    '''    </para>
    ''' </param>
    ''' <param name="dr" type="ByRef System.Data.IDataReader">
    '''    <para>
    '''       The result set of the stored procedure.
    '''    </para>
    ''' </param>
    ''' <returns>
    '''   Integer
    ''' </returns>
    Public Shared Function LatestServiceExtensionGet(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal MethodName_param As String, ByRef dr as IDataReader) As Integer
        ' The shape is identical to LatestServerExtensionGet; only the procedure name differs, so
        ' a change to one reader method's parameters usually has a twin here.
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LatestServiceExtensionGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
        cmd.Parameters("@MethodName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' This method follows the same reader contract as IpAddressesGet, and dr must be closed.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ' The return value follows the same rule as in IpAddressesGet: it is filled only as far as
        ' the underlying reader's state allows, and a Nothing value becomes 0.
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        LatestServiceExtensionGet = results
    End Function


    Public Shared Function LatestServiceGet(ByRef Connection As SqlConnection, ByVal ProviderGuid_param As System.Guid, ByVal MethodName_param As String, ByRef dr as IDataReader) As Integer
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LatestServiceGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        ' MethodName is bound as VarChar like in the extension lookups; a Nothing string leaves
        ' the parameter unset, and the procedure's default, if any, applies.
        cmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
        cmd.Parameters("@MethodName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        LatestServiceGet = results
    End Function


    ''' <summary>
    ''' This method takes the same four key values that LimitAdd, LimitUpdate and LimitDelete send
    ''' (limit name, provider GUID, provider type code and online service type code), bound with the
    ''' same SQL types, so values read here can be passed straight to those methods.
    ''' </summary>
    Public Shared Function LatestServiceUsingLimitGet(ByRef Connection As SqlConnection, ByVal LimitName_param As String, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByRef dr as IDataReader) As Integer
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LatestServiceUsingLimitGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' The result set comes back in dr under the usual contract: the caller owns and closes it,
        ' and any reader previously held in dr is overwritten.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        LatestServiceUsingLimitGet = results
    End Function


    ''' <summary>
    ''' Sends the four key values plus DataType, FriendlyName and CreationDate. Unlike LoginAdd,
    ''' there is no output parameter, so no generated identifier is returned; the caller only gets
    ''' rows affected and the status code.
    ''' </summary>
    Public Shared Function LimitAdd(ByRef Connection As SqlConnection, ByVal LimitName_param As String, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByVal DataType_param As Integer, ByVal FriendlyName_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LimitAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DataType", SqlDbType.Int).Value = DataType_param
        cmd.Parameters("@DataType").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
        ' CreationDate is forwarded as a raw 64-bit value; its meaning and units are set by the
        ' caller and the procedure, not by this method.
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected follows the ExecuteNonQuery rules described for IpAddressUpdate, so -1
        ' can appear even when the insert succeeded.
        RecordsAffected = cmd.ExecuteNonQuery
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        LimitAdd = results

    End Function


    ''' <summary>
    ''' Only the four key values are sent. A tuple that matches nothing still returns normally, so
    ''' callers should read RecordsAffected or the status code rather than expect an exception.
    ''' </summary>
    Public Shared Function LimitDelete(ByRef Connection As SqlConnection, ByVal LimitName_param As String, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LimitDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' If the procedure raises an error, ExecuteNonQuery throws a SqlException, and neither
        ' RecordsAffected nor the return value is updated.
        RecordsAffected = cmd.ExecuteNonQuery
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        LimitDelete = results

    End Function


    ''' <summary>
    ''' Takes the same arguments as LimitAdd except that LastModifiedDate replaces CreationDate, so
    ''' both calls can be fed from one set of limit values.
    ''' </summary>
    Public Shared Function LimitUpdate(ByRef Connection As SqlConnection, ByVal LimitName_param As String, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByVal DataType_param As Integer, ByVal FriendlyName_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LimitUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DataType", SqlDbType.Int).Value = DataType_param
        cmd.Parameters("@DataType").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller sees the outcome through RecordsAffected and the status code only; nothing
        ' else is copied back.
        RecordsAffected = cmd.ExecuteNonQuery
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        LimitUpdate = results

    End Function


    Public Shared Function LoginAdd(ByRef Connection As SqlConnection, ByVal LoginName_param As String, ByVal AccountId_param As Integer, ByVal LoginPassword_param As String, ByVal FirstName_param As String, ByVal LastName_param As String, ByVal EmailAddress_param As String, ByVal LoginStatus_param As Integer, ByVal LoginCulture_param As String, ByVal LoginRoleId_param As Integer, ByVal IsAdministrator_param As Boolean, ByVal IsDemo_param As Boolean, ByVal CreationDate_param As Long, ByRef LoginId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LoginAdd"
        cmd.CommandType = CommandType.StoredProcedure

        ' The login name, password, names and e-mail address are sent as NVarChar, so Unicode text
        ' is kept. LoginCulture alone is VarChar and is limited to the database code page.
        cmd.Parameters.Add("@LoginName", SqlDbType.NVarChar).Value = LoginName_param
        cmd.Parameters("@LoginName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LoginPassword", SqlDbType.NVarChar).Value = LoginPassword_param
        cmd.Parameters("@LoginPassword").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName_param
        cmd.Parameters("@FirstName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName_param
        cmd.Parameters("@LastName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@EmailAddress", SqlDbType.NVarChar).Value = EmailAddress_param
        cmd.Parameters("@EmailAddress").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LoginStatus", SqlDbType.Int).Value = LoginStatus_param
        cmd.Parameters("@LoginStatus").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LoginCulture", SqlDbType.VarChar).Value = LoginCulture_param
        cmd.Parameters("@LoginCulture").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        cmd.Parameters("@LoginRoleId").Direction = ParameterDirection.Input
        ' The two flags are bound as Bit, so True and False are sent as 1 and 0.
        cmd.Parameters.Add("@IsAdministrator", SqlDbType.Bit).Value = IsAdministrator_param
        cmd.Parameters("@IsAdministrator").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@IsDemo", SqlDbType.Bit).Value = IsDemo_param
        cmd.Parameters("@IsDemo").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' The caller's LoginId_param is sent as the initial value of @LoginId, and whatever the
        ' procedure assigns replaces it. For example, passing 0 and having the procedure set 57
        ' leaves LoginId_param equal to 57 after the call.
        cmd.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        cmd.Parameters("@LoginId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        ' A NULL @LoginId makes the implicit conversion to Integer throw InvalidCastException,
        ' after RecordsAffected has been set but before the status code is read.
        LoginId_param = cmd.Parameters("@LoginId").Value
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        LoginAdd = results

    End Function


    Public Shared Function LoginDelete(ByRef Connection As SqlConnection, ByVal LoginId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LoginDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        cmd.Parameters("@LoginId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected can be 0 or -1 for a missing id without any error being raised; see the
        ' ExecuteNonQuery rules at IpAddressUpdate.
        RecordsAffected = cmd.ExecuteNonQuery
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        LoginDelete = results

    End Function


    ''' <summary>
    ''' This lookup goes by numeric id, while LoginGetByName goes by name within an account. Both
    ''' return a reader that the caller must close.
    ''' </summary>
    Public Shared Function LoginGet(ByRef Connection As SqlConnection, ByVal LoginId_param As Integer, ByRef dr as IDataReader) As Integer
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LoginGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        cmd.Parameters("@LoginId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        LoginGet = results
    End Function


    ''' <summary>
    ''' The name is bound as NVarChar, the type LoginAdd uses for the same field, so the value is
    ''' not narrowed to a code page on the way in. The name is always paired with AccountId.
    ''' </summary>
    Public Shared Function LoginGetByName(ByRef Connection As SqlConnection, ByVal LoginName_param As String, ByVal AccountId_param As Integer, ByRef dr as IDataReader) As Integer
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LoginGetByName"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@LoginName", SqlDbType.NVarChar).Value = LoginName_param
        cmd.Parameters("@LoginName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' The reader handed back follows the same ownership rule as the other lookups; reading
        ' @return right after it is subject to the same reader-closed rule.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        LoginGetByName = results
    End Function


    ''' <summary>
    ''' This method clears property rows by login id alone. It is separate from LoginDelete and is
    ''' not called by it.
    ''' </summary>
    Public Shared Function LoginPropertiesDelete(ByRef Connection As SqlConnection, ByVal LoginId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LoginPropertiesDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        cmd.Parameters("@LoginId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected reports how many property rows the procedure's statements touched, or -1
        ' under SET NOCOUNT ON.
        RecordsAffected = cmd.ExecuteNonQuery
        Dim results As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        LoginPropertiesDelete = results

    End Function


    ''' <summary>
    ''' Returns the property rows for one login id in dr, which the caller owns and must close.
    ''' </summary>
    Public Shared Function LoginPropertiesGet(ByRef Connection As SqlConnection, ByVal LoginId_param As Integer, ByRef dr as IDataReader) As Integer
        Dim cmd As SqlCommand
        cmd = New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "LoginPropertiesGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        cmd.Parameters("@LoginId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' As in every reader method here, the command is disposed right after this, while dr
        ' remains the caller's to read and close.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim results As Integer = cmd.Parameters("@return").Value
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        LoginPropertiesGet = results
    End Function


End Class
