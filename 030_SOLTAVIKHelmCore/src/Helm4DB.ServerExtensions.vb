Imports System.Data.SqlClient
Imports SOLTAVIK.Common
Imports SOLTAVIK.Base
Imports SOLTAVIK.Framework.Resources
Imports SOLTAVIK.Patterns.Singleton
Imports SOLTAVIK.Errors
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm

Partial Public NotInheritable Class Helm4DB

    ''' <summary>
    ''' Reads one server extension. The extension GUID, version string and server id together
    ''' form its key, and every per-extension method below sends that same trio. The caller owns
    ''' dr and must close it.
    ''' </summary>
    Public Shared Function ServerExtensionGet(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByRef dr As IDataReader) As Integer
        ' A fresh command is built on every call and disposed at the end, so no state is kept
        ' between calls; only the connection passed in is shared.
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        ' COMMAND_TIMEOUT is a Helm4DB setting in seconds used by every function here, so changing
        ' it changes the limit for all of them at once.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionGet"
        ' With CommandType.StoredProcedure the CommandText is sent as a procedure name and
        ' parameters are bound by name, so each name below must match the procedure's declared
        ' parameter exactly, including the @.
        cmd.CommandType = CommandType.StoredProcedure

        ' Guid is a value type, so this parameter always carries a value and cannot reach the
        ' procedure as NULL.
        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        ' VarChar with no size lets SqlClient size the parameter from the string's length and
        ' sends it non-Unicode; a Nothing string is not sent as SQL NULL, which would need
        ' DBNull.Value, so the procedure then sees the parameter as not supplied.
        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        ' The return-value parameter receives the integer from the procedure's RETURN statement;
        ' its name is only a local label and just has to differ from the input names.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' CommandBehavior.Default means closing the reader leaves the connection open, so the
        ' caller can keep issuing commands on it afterwards.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' ADO.NET fills return-value parameters only after the SqlDataReader is closed, so this
        ' read relies on BufferReader having consumed and closed it; otherwise Value is still
        ' Nothing here and CInt(Nothing) yields 0.
        ServerExtensionGet = CInt(cmd.Parameters("@return").Value)
        ' The return code has already been copied out, so clearing detaches each SqlParameter from
        ' this command before disposal without losing anything the function returns.
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Inserts a method of a server extension, keyed by the extension trio plus ProviderMethodId.
    ''' CreationDate_param is a 64-bit number passed through unchanged as bigint; no DateTime
    ''' conversion happens here, so callers must supply it in whatever form the stored column uses.
    ''' </summary>
    Public Shared Function ServerExtensionMethodAdd(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal ProviderMethodId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionMethodAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the rows changed by the procedure's insert, update and delete
        ' statements, or -1 if it runs with SET NOCOUNT ON; this count is separate from the return
        ' code read next.
        RecordsAffected = cmd.ExecuteNonQuery()

        ' Unlike the reader functions, ExecuteNonQuery has already completed at this point, so the
        ' return-value parameter is populated when it is read.
        ServerExtensionMethodAdd = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Removes one method of a server extension by the same four-part key used by
    ''' ServerExtensionMethodGet. Nothing here touches that method's parameter rows; any effect on
    ''' them comes from the procedure.
    ''' </summary>
    Public Shared Function ServerExtensionMethodDelete(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal ProviderMethodId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionMethodDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ServerExtensionMethodDelete = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Reads one method of a server extension by the four-part key. The caller owns dr and must
    ''' close it.
    ''' </summary>
    Public Shared Function ServerExtensionMethodGet(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal ProviderMethodId_param As Integer, ByRef dr As IDataReader) As Integer
        ' A fresh command is built per call, exactly as in ServerExtensionGet, with
        ' ProviderMethodId added as the fourth key part.
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionMethodGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        ' ProviderMethodId narrows the extension trio to one method; the same four values, plus
        ' ParameterId where needed, address that method's parameters in the functions that follow.
        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerExtensionMethodGet = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Inserts one parameter of an extension method, keyed by the extension trio, ProviderMethodId
    ''' and ParameterId, with a bigint creation value handled as in ServerExtensionMethodAdd. The
    ''' method row it refers to is identified only by these ids; this code does not check that it
    ''' exists.
    ''' </summary>
    Public Shared Function ServerExtensionMethodParameterAdd(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal ProviderMethodId_param As Integer, ByVal ParameterId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionMethodParameterAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input

        ' ParameterId is the fifth key part; with the other four it identifies a single parameter
        ' row for Add, Delete and Get alike.
        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ServerExtensionMethodParameterAdd = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Deletes one parameter of an extension method by the full five-part key; RecordsAffected
    ''' reports rows changed and the function result carries the procedure's return code.
    ''' </summary>
    Public Shared Function ServerExtensionMethodParameterDelete(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal ProviderMethodId_param As Integer, ByVal ParameterId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionMethodParameterDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ServerExtensionMethodParameterDelete = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Reads one parameter of an extension method by the five-part key and returns it through dr,
    ''' which the caller must close; the function result is the procedure's return code.
    ''' </summary>
    Public Shared Function ServerExtensionMethodParameterGet(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal ProviderMethodId_param As Integer, ByVal ParameterId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionMethodParameterGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerExtensionMethodParameterGet = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists the parameters of one extension method by sending the four-part method key without
    ''' ParameterId, so dr holds whatever rows the procedure returns for that method, possibly none.
    ''' </summary>
    Public Shared Function ServerExtensionMethodParametersGet(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal ProviderMethodId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionMethodParametersGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerExtensionMethodParametersGet = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists the methods of one server extension from the extension trio alone; pairing that trio
    ''' with a ProviderMethodId then reaches ServerExtensionMethodParametersGet.
    ''' </summary>
    Public Shared Function ServerExtensionMethodsGet(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionMethodsGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerExtensionMethodsGet = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists the extensions of one server, sending only the server id; it sits above
    ''' ServerExtensionGet, which needs the GUID and version as well.
    ''' </summary>
    Public Shared Function ServerExtensionsGet(ByRef Connection As SqlConnection, ByVal ServerId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionsGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerExtensionsGet = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists extensions with no filter, so the result set can cover every server and is handed over
    ''' through BufferReader like the others.
    ''' </summary>
    Public Shared Function ServerExtensionsGetAll(ByRef Connection As SqlConnection, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionsGetAll"
        cmd.CommandType = CommandType.StoredProcedure

        ' Even with no inputs, the return-value parameter is still added so the procedure's return
        ' code can be read after execution.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerExtensionsGetAll = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Updates the extension addressed by the trio, sending only a new bigint LastModifiedDate; no
    ''' other values are sent from the caller's side.
    ''' </summary>
    Public Shared Function ServerExtensionUpdate(ByRef Connection As SqlConnection, ByVal ExtensionGuid_param As System.Guid, ByVal Version_param As String, ByVal ServerId_param As Integer, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerExtensionUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ExtensionGuid", SqlDbType.UniqueIdentifier).Value = ExtensionGuid_param
        cmd.Parameters("@ExtensionGuid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Version", SqlDbType.VarChar).Value = Version_param
        cmd.Parameters("@Version").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ServerExtensionUpdate = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Reads one server by its integer id; this is the same ServerId that scopes extensions and
    ''' properties in the other functions.
    ''' </summary>
    Public Shared Function ServerGet(ByRef Connection As SqlConnection, ByVal ServerId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' As in every reader function here, dr must be closed by the caller, and the return code
        ' read next depends on the underlying reader having been closed first.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerGet = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Looks up a server by NetBIOS name and IP address, both sent as non-Unicode VarChar sized
    ''' from the strings; how the two are combined in the match is up to the procedure. This is the
    ''' route to a ServerId when only network names are known.
    ''' </summary>
    Public Shared Function ServerGetByName(ByRef Connection As SqlConnection, ByVal NetBiosName_param As String, ByVal IpAddress_param As String, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerGetByName"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@NetBiosName", SqlDbType.VarChar).Value = NetBiosName_param
        cmd.Parameters("@NetBiosName").Direction = ParameterDirection.Input

        ' The IP address is passed as text, so its format must match what the procedure compares
        ' against; nothing here parses or normalizes it.
        cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerGetByName = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists the named properties of one server, keyed only by ServerId.
    ''' </summary>
    Public Shared Function ServerPropertiesGet(ByRef Connection As SqlConnection, ByVal ServerId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerPropertiesGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerPropertiesGet = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Adds a named property to a server. Name and value are NVarChar, so Unicode text survives,
    ''' while PropertyType is an integer passed through without interpretation. The key is
    ''' PropertyName with ServerId, the pair used again by Delete, Get and Update.
    ''' </summary>
    Public Shared Function ServerPropertyAdd(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal ServerId_param As Integer, ByVal PropertyType_param As Integer, ByVal PropertyValue_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerPropertyAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyType", SqlDbType.Int).Value = PropertyType_param
        cmd.Parameters("@PropertyType").Direction = ParameterDirection.Input

        ' The value is always sent as text whatever PropertyType holds; converting it to and from
        ' its real type is left to callers.
        cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ServerPropertyAdd = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Deletes one server property addressed by name and server id; no type, value or date is
    ''' needed.
    ''' </summary>
    Public Shared Function ServerPropertyDelete(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal ServerId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerPropertyDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()

        ServerPropertyDelete = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Reads one server property by name and server id, returning the row through dr for the caller
    ''' to close; the return code comes from the procedure as in every reader function here.
    ''' </summary>
    Public Shared Function ServerPropertyGet(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal ServerId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerPropertyGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ServerPropertyGet = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Replaces the type and value of a property addressed by name and server id, stamping it with
    ''' the bigint LastModifiedDate instead of a creation value; otherwise it binds the same
    ''' parameters as ServerPropertyAdd in the same order.
    ''' </summary>
    Public Shared Function ServerPropertyUpdate(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal ServerId_param As Integer, ByVal PropertyType_param As Integer, ByVal PropertyValue_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServerPropertyUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyType", SqlDbType.Int).Value = PropertyType_param
        cmd.Parameters("@PropertyType").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected lets a caller tell an update that matched a row from one that matched
        ' none, unless the procedure runs with SET NOCOUNT ON, in which case it is -1.
        RecordsAffected = cmd.ExecuteNonQuery()

        ServerPropertyUpdate = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

End Class
