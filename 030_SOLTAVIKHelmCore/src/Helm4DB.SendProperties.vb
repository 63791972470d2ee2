' Wraps a set of SQL Server stored procedures as shared functions of the Helm4DB partial class,
' covering resources, the result cache, role accounts, send properties, servers and server
' extensions. Every function follows the same path: it builds a new SqlCommand on the caller's
' connection, binds typed, named input parameters, adds a ReturnValue parameter, executes, and
' returns the procedure's RETURN code as an Integer. Write calls report the row count through a
' ByRef RecordsAffected. Read calls pass the reader through BufferReader and hand the result back
' through a ByRef dr. The only shared pieces are the caller's connection, the COMMAND_TIMEOUT
' value and BufferReader, so calls need no set order, but the connection must already be open.
Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

#Region "Generated Code"
#Region "ResourceServicesGet"

    ''' <summary>
    ''' Runs ResourceServicesGet for one resource id, so a single call yields two things: the RETURN
    ''' code as the result and the row set through dr. Connection must be open, since ExecuteReader
    ''' throws InvalidOperationException on a closed connection.
    ''' </summary>
    Public Shared Function ResourceServicesGet(ByRef Connection As SqlConnection, ByVal ResourceId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        ' A new command is built on each call, so no parameters or settings carry over from one
        ' procedure call to the next; only the connection is shared.
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        ' Every function here uses this one timeout, so changing COMMAND_TIMEOUT affects all of
        ' them. A procedure that runs past it raises a SqlException from the execute call.
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ResourceServicesGet"
        ' With StoredProcedure, SqlClient binds parameters by name. The names added below must
        ' match the procedure's declared parameters exactly, while the order of the Add calls does
        ' not matter.
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ResourceId int 
        Cmd.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        Cmd.Parameters("@ResourceId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        ' The ReturnValue parameter captures the integer from the procedure's RETURN statement.
        ' SQL Server supplies 0 when a procedure ends without an explicit RETURN.
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The reader goes to the caller open, and this method never closes it. With
        ' CommandBehavior.Default, closing dr leaves Connection open.
        dr = BufferReader(Cmd.ExecuteReader(CommandBehavior.Default))

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        ' This cleanup runs only when the execute call returns normally. If that call throws, the
        ' exception goes straight to the caller and these lines are skipped.
        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        ' The result comes from CType on the parameter's Value. A DBNull there raises
        ' InvalidCastException, while Nothing converts to 0. The code is passed on without
        ' interpretation, so callers decide which values mean success.
        Return result
    End Function

#End Region

#Region "ResourcesGet"

    ''' <summary>
    ''' Same shape as ResourceServicesGet, but it runs ResourcesGet for a service id. Rows come back
    ''' through dr and the RETURN code is the result.
    ''' </summary>
    Public Shared Function ResourcesGet(ByRef Connection As SqlConnection, ByVal ServiceId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ResourcesGet"
        ' The procedure name is the only text sent here. It is resolved on the server against the
        ' connection's current database and default schema.
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ServiceId int 
        Cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Same reader ownership as ResourceServicesGet: dr stays open until the caller closes it.
        dr = BufferReader(Cmd.ExecuteReader(CommandBehavior.Default))

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "ResourceUpdate"

    ''' <summary>
    ''' Sends one resource's fields to ResourceUpdate. The caller gets two separate signals:
    ''' RecordsAffected from ExecuteNonQuery, and the RETURN code as the function result.
    ''' </summary>
    Public Shared Function ResourceUpdate(ByRef Connection As SqlConnection, ByVal ResourceId_param As Integer, ByVal ResourceName_param As String, ByVal ProviderGuid_param As System.Guid, ByVal DistributionType_param As Byte, ByVal IsDistributedToPrimaryResource_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ResourceUpdate"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ResourceId int 
        Cmd.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        Cmd.Parameters("@ResourceId").Direction = ParameterDirection.Input

        ' @ResourceName nvarchar 
        Cmd.Parameters.Add("@ResourceName", SqlDbType.NVarChar).Value = ResourceName_param
        ' No Size is set on this string parameter, so SqlClient infers it from the string's length
        ' on each call. A Nothing string leaves the value null, which SqlClient does not send, so
        ' the procedure's default applies or the call fails for a missing parameter.
        Cmd.Parameters("@ResourceName").Direction = ParameterDirection.Input

        ' @ProviderGuid uniqueidentifier 
        Cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        Cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input

        ' @DistributionType tinyint 
        Cmd.Parameters.Add("@DistributionType", SqlDbType.TinyInt).Value = DistributionType_param
        ' DistributionType travels as a VB Byte into tinyint, so only 0 to 255 can be passed. The
        ' Byte type already enforces that range before the call.
        Cmd.Parameters("@DistributionType").Direction = ParameterDirection.Input

        ' @IsDistributedToPrimaryResource bit 
        Cmd.Parameters.Add("@IsDistributedToPrimaryResource", SqlDbType.Bit).Value = IsDistributedToPrimaryResource_param
        ' A Boolean maps to bit, sent as 1 for True and 0 for False.
        Cmd.Parameters("@IsDistributedToPrimaryResource").Direction = ParameterDirection.Input

        ' @LastModifiedDate bigint 
        Cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        ' LastModifiedDate goes through as a 64-bit number with no date conversion here. Callers
        ' must use the same numeric encoding that the stored values already use.
        Cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the number of rows changed by INSERT, UPDATE and DELETE
        ' statements in the procedure. It returns -1 if the procedure suppresses counts with SET
        ' NOCOUNT ON, so a -1 here does not by itself mean failure.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "ResultCacheDelete"

    ''' <summary>
    ''' Runs ResultCacheDelete over five scope values: service, service extension, extension GUID,
    ''' version and server. Unlike ResultCacheGet and ResultCacheUpdate, it takes no method name or
    ''' parameter list, so its match is on these five values alone.
    ''' </summary>
    Public Shared Function ResultCacheDelete(ByRef Connection As SqlConnection, ByVal ServiceId_param As Integer, ByVal ServiceExtensionId_param As Integer, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ResultCacheDelete"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ServiceId int 
        Cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @ServiceExtensionId int 
        Cmd.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        Cmd.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        ' @ExtensionGuid uniqueidentifier 
        Cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        Cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        ' @Version varchar 
        Cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        ' @Version is varchar, not nvarchar, so characters outside the database collation's code
        ' page are converted on the way in. The same holds for every VarChar parameter in these
        ' functions.
        Cmd.Parameters("@Version").Direction = ParameterDirection.Input

        ' @ServerId int 
        Cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        Cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected reports how many cache rows the procedure's statements touched. A caller
        ' can see 0 when nothing matched, unless the procedure turns counts off, in which case it
        ' sees -1.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "ResultCacheGet"

    ''' <summary>
    ''' Looks up a cached result using the same five scope values as ResultCacheDelete, plus
    ''' MethodName and ParameterList. CachePeriod is forwarded as a bigint, and this method does no
    ''' age check of its own. Rows come back through dr, and the RETURN code is the result.
    ''' </summary>
    Public Shared Function ResultCacheGet(ByRef Connection As SqlConnection, ByVal ServiceId_param As Integer, ByVal ServiceExtensionId_param As Integer, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal MethodName_param As String, ByVal ParameterList_param As String, ByVal CachePeriod_param As Long, ByRef dr As System.Data.IDataReader) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ResultCacheGet"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ServiceId int 
        Cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @ServiceExtensionId int 
        Cmd.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        Cmd.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        ' @ExtensionGuid uniqueidentifier 
        Cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        Cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        ' @Version varchar 
        Cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        Cmd.Parameters("@Version").Direction = ParameterDirection.Input

        ' @ServerId int 
        Cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        Cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        ' @MethodName varchar 
        Cmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
        Cmd.Parameters("@MethodName").Direction = ParameterDirection.Input

        ' @ParameterList nvarchar 
        Cmd.Parameters.Add("@ParameterList", SqlDbType.NVarChar).Value = ParameterList_param
        ' ParameterList is nvarchar while MethodName is varchar. A parameter list can carry any
        ' Unicode text, but a method name is limited to the collation's code page.
        ' ResultCacheUpdate binds both with the same types, so text written there arrives here in
        ' the same form.
        Cmd.Parameters("@ParameterList").Direction = ParameterDirection.Input

        ' @CachePeriod bigint 
        Cmd.Parameters.Add("@CachePeriod", SqlDbType.BigInt).Value = CachePeriod_param
        ' CachePeriod is passed through as given, as a 64-bit number. Its unit is whatever the
        ' procedure compares it against, and nothing here converts it.
        Cmd.Parameters("@CachePeriod").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Same reader ownership as ResourceServicesGet: dr stays open until the caller closes it.
        dr = BufferReader(Cmd.ExecuteReader(CommandBehavior.Default))

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "ResultCacheUpdate"

    ''' <summary>
    ''' Stores Data under the same seven key values that ResultCacheGet takes. CreationDate and
    ''' LastModifiedDate both come from the caller, and this method does not stamp either one
    ''' itself.
    ''' </summary>
    Public Shared Function ResultCacheUpdate(ByRef Connection As SqlConnection, ByVal ServiceId_param As Integer, ByVal ServiceExtensionId_param As Integer, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal MethodName_param As String, ByVal ParameterList_param As String, ByVal Data_param As String, ByVal CreationDate_param As Long, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ResultCacheUpdate"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ServiceId int 
        Cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' @ServiceExtensionId int 
        Cmd.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        Cmd.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        ' @ExtensionGuid uniqueidentifier 
        Cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        Cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        ' @Version varchar 
        Cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        Cmd.Parameters("@Version").Direction = ParameterDirection.Input

        ' @ServerId int 
        Cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        Cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        ' @MethodName varchar 
        Cmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
        Cmd.Parameters("@MethodName").Direction = ParameterDirection.Input

        ' @ParameterList nvarchar 
        Cmd.Parameters.Add("@ParameterList", SqlDbType.NVarChar).Value = ParameterList_param
        Cmd.Parameters("@ParameterList").Direction = ParameterDirection.Input

        ' @Data nvarchar 
        Cmd.Parameters.Add("@Data", SqlDbType.NVarChar).Value = Data_param
        ' Data has no fixed Size, so its length follows the string on each call. SqlClient sends
        ' strings longer than 4000 characters as nvarchar(max), so large cached payloads need no
        ' change here.
        Cmd.Parameters("@Data").Direction = ParameterDirection.Input

        ' @CreationDate bigint 
        Cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        Cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' @LastModifiedDate bigint 
        Cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The row count and the RETURN code are separate outputs. A caller checking for a
        ' successful write should look at whichever one the procedure actually sets.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "RoleAccountsGet"

    ''' <summary>
    ''' Runs RoleAccountsGet for one AccountRoleId in the same pattern as ResourceServicesGet. The
    ''' reader goes out through dr and the RETURN code is the result.
    ''' </summary>
    Public Shared Function RoleAccountsGet(ByRef Connection As SqlConnection, ByVal AccountRoleId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "RoleAccountsGet"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @AccountRoleId int 
        Cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        ' AccountRoleId is the only filter sent. Any further narrowing of the rows happens inside
        ' the procedure, not in this function.
        Cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Same reader ownership as ResourceServicesGet: dr stays open until the caller closes it.
        dr = BufferReader(Cmd.ExecuteReader(CommandBehavior.Default))

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "SendPropertiesDelete"

    ''' <summary>
    ''' Deletes by PluginGuid and AccountId only. SendPropertyDelete adds PropertyName to the same
    ''' pair, so this is the wider of the two deletes by its inputs.
    ''' </summary>
    Public Shared Function SendPropertiesDelete(ByRef Connection As SqlConnection, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "SendPropertiesDelete"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @PluginGuid uniqueidentifier 
        Cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input

        ' @AccountId int 
        Cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected can exceed 1 here, because the delete is keyed on a pair that several
        ' property names can share.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "SendPropertiesGet"

    ''' <summary>
    ''' Reads by the same PluginGuid and AccountId pair as SendPropertiesDelete, with no property
    ''' name. SendPropertyGet is the single-name form.
    ''' </summary>
    Public Shared Function SendPropertiesGet(ByRef Connection As SqlConnection, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "SendPropertiesGet"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @PluginGuid uniqueidentifier 
        Cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input

        ' @AccountId int 
        Cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Same reader ownership as ResourceServicesGet: dr stays open until the caller closes it.
        dr = BufferReader(Cmd.ExecuteReader(CommandBehavior.Default))

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "SendPropertyAdd"

    ''' <summary>
    ''' Adds one named value for a plugin and account pair. Only CreationDate is sent;
    ''' SendPropertyUpdate sends LastModifiedDate instead. Nothing here checks whether the name
    ''' already exists for the pair, so a caller wanting that must call SendPropertyGet first.
    ''' </summary>
    Public Shared Function SendPropertyAdd(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByVal Value_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "SendPropertyAdd"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @PropertyName varchar 
        Cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        ' PropertyName is varchar while Value is nvarchar. Names are limited to the collation's
        ' code page, but values can hold any Unicode text. The other send-property functions bind
        ' PropertyName the same way.
        Cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        ' @PluginGuid uniqueidentifier 
        Cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input

        ' @AccountId int 
        Cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' @Value nvarchar 
        Cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
        Cmd.Parameters("@Value").Direction = ParameterDirection.Input

        ' @CreationDate bigint 
        Cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        Cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected is taken before the RETURN code is read. Both come from this one
        ' execution and are available once ExecuteNonQuery returns.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "SendPropertyDelete"

    ''' <summary>
    ''' Deletes one property, identified by the three values PropertyName, PluginGuid and AccountId.
    ''' These are the same three values that SendPropertyGet and SendPropertyUpdate take.
    ''' </summary>
    Public Shared Function SendPropertyDelete(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "SendPropertyDelete"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @PropertyName varchar 
        Cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        Cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        ' @PluginGuid uniqueidentifier 
        Cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input

        ' @AccountId int 
        Cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' If no property matches, ExecuteNonQuery gives 0 rather than throwing, unless the
        ' procedure raises an error itself.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "SendPropertyGet"

    ''' <summary>
    ''' Reads one property by name for a plugin and account pair. Rows arrive through dr and the
    ''' RETURN code is the result, as in the other reader functions.
    ''' </summary>
    Public Shared Function SendPropertyGet(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "SendPropertyGet"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @PropertyName varchar 
        Cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        Cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        ' @PluginGuid uniqueidentifier 
        Cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input

        ' @AccountId int 
        Cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Same reader ownership as ResourceServicesGet: dr stays open until the caller closes it.
        dr = BufferReader(Cmd.ExecuteReader(CommandBehavior.Default))

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "SendPropertyUpdate"

    ''' <summary>
    ''' Changes the Value of one property identified by name, plugin and account, and sends
    ''' LastModifiedDate for it. Its inputs match SendPropertyAdd apart from the date, so callers
    ''' choose between the two themselves.
    ''' </summary>
    Public Shared Function SendPropertyUpdate(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByVal Value_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "SendPropertyUpdate"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @PropertyName varchar 
        Cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        Cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        ' @PluginGuid uniqueidentifier 
        Cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input

        ' @AccountId int 
        Cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' @Value nvarchar 
        Cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
        Cmd.Parameters("@Value").Direction = ParameterDirection.Input

        ' @LastModifiedDate bigint 
        Cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A RecordsAffected of 0 after this call lets a caller notice that no row matched the
        ' three key values.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "ServerAdd"

    ''' <summary>
    ''' Registers a server and hands back its id through the ByRef ServerId_param. The row count
    ''' comes back through RecordsAffected, and the RETURN code is the result. It is the only
    ''' function in this set with an output parameter.
    ''' </summary>
    Public Shared Function ServerAdd(ByRef Connection As SqlConnection, ByVal FriendlyName_param As String, ByVal NetBiosName_param As String, ByVal IpAddress_param As String, ByVal Port_param As String, ByVal Password_param As String, ByVal LastSynchronisedDate_param As Long, ByVal HelmVersionInstalled_param As String, ByVal CreationDate_param As Long, ByRef ServerId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ServerAdd"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @FriendlyName nvarchar 
        Cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
        Cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input

        ' @NetBiosName varchar 
        Cmd.Parameters.Add("@NetBiosName", SqlDbType.VarChar).Value = NetBiosName_param
        Cmd.Parameters("@NetBiosName").Direction = ParameterDirection.Input

        ' @IpAddress varchar 
        Cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        Cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input

        ' @Port varchar 
        Cmd.Parameters.Add("@Port", SqlDbType.VarChar).Value = Port_param
        ' Port is sent as varchar text, not a number, so whatever string the caller supplies is
        ' stored as given.
        Cmd.Parameters("@Port").Direction = ParameterDirection.Input

        ' @Password varchar 
        Cmd.Parameters.Add("@Password", SqlDbType.VarChar).Value = Password_param
        ' The password string is forwarded unchanged as varchar. This method does no
        ' transformation of it.
        Cmd.Parameters("@Password").Direction = ParameterDirection.Input

        ' @LastSynchronisedDate bigint 
        Cmd.Parameters.Add("@LastSynchronisedDate", SqlDbType.BigInt).Value = LastSynchronisedDate_param
        Cmd.Parameters("@LastSynchronisedDate").Direction = ParameterDirection.Input

        ' @HelmVersionInstalled varchar 
        Cmd.Parameters.Add("@HelmVersionInstalled", SqlDbType.VarChar).Value = HelmVersionInstalled_param
        Cmd.Parameters("@HelmVersionInstalled").Direction = ParameterDirection.Input

        ' @CreationDate bigint 
        Cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        Cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' @ServerId int
        Cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        ' InputOutput sends the caller's current value in and lets the procedure overwrite it. For
        ' example, a caller that passes 0 gets back 17 if the procedure sets @ServerId to 17. If
        ' the procedure never assigns it, the value sent in comes back.
        Cmd.Parameters("@ServerId").Direction = ParameterDirection.InputOutput

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = Cmd.ExecuteNonQuery()

        ' The output value is read only after ExecuteNonQuery returns, which is when SqlClient
        ' fills it. If the procedure leaves @ServerId NULL, the Value is DBNull and CType throws
        ' InvalidCastException before the cleanup lines run.
        ServerId_param = CType(Cmd.Parameters("@ServerId").Value, Integer)

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "ServerDelete"

    ''' <summary>
    ''' Deletes a server by its id, the same kind of value that ServerAdd returns through
    ''' ServerId_param.
    ''' </summary>
    Public Shared Function ServerDelete(ByRef Connection As SqlConnection, ByVal ServerId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ServerDelete"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ServerId int 
        Cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        Cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The count covers rows changed by every statement the procedure runs, not only the server
        ' row itself.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "ServerExtensionAdd"

    ''' <summary>
    ''' Links an extension GUID and version to a server id, stamped with a caller-supplied
    ''' CreationDate. The same three values key ServerExtensionDelete and form part of the result
    ''' cache scope.
    ''' </summary>
    Public Shared Function ServerExtensionAdd(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ServerExtensionAdd"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ExtensionGuid uniqueidentifier 
        Cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        Cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        ' @Version varchar 
        Cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        Cmd.Parameters("@Version").Direction = ParameterDirection.Input

        ' @ServerId int 
        Cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        Cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        ' @CreationDate bigint 
        Cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        Cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The RETURN code and RecordsAffected are the only feedback. No identity value is sent
        ' back from this add.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#Region "ServerExtensionDelete"

    ''' <summary>
    ''' Removes the link made by ServerExtensionAdd, using the same GUID, version and server id.
    ''' Version text must be passed exactly as it was added, since it is bound as varchar and sent
    ''' as given.
    ''' </summary>
    Public Shared Function ServerExtensionDelete(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Cmd As New SqlCommand

        Cmd.Connection = Connection
        Cmd.CommandTimeout = COMMAND_TIMEOUT

        Cmd.CommandText = "ServerExtensionDelete"
        Cmd.CommandType = CommandType.StoredProcedure

        'Input/Output Parameters
        ' @ExtensionGuid uniqueidentifier 
        Cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        Cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        ' @Version varchar 
        Cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        Cmd.Parameters("@Version").Direction = ParameterDirection.Input

        ' @ServerId int 
        Cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        Cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        Cmd.Parameters.Add("@return", SqlDbType.Int)
        Cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Cached results under ResultCacheDelete's scope are not touched by this call. A caller
        ' clearing both must call ResultCacheDelete separately.
        RecordsAffected = Cmd.ExecuteNonQuery()

        'extract return values
        Dim result As Integer = CType(Cmd.Parameters("@return").Value, Integer)

        If (Not (Cmd) Is Nothing) Then
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End If

        Return result
    End Function

#End Region

#End Region


End Class
