' Exposes a set of stored procedures as shared functions of Helm4DB. Each call builds its own
' SqlCommand on the connection the caller passes in, binds typed parameters by name, runs the
' procedure, and returns the procedure's integer RETURN value as the function result. Write calls
' report the driver's affected-row count through RecordsAffected, and the Add calls also copy a
' key set by the procedure back into a ByRef argument. Read calls give the caller an IDataReader
' built by BufferReader from the command's reader. The calls share no state beyond the caller's
' connection and the COMMAND_TIMEOUT setting, so they can run in any order; opening, closing and
' transactions stay with the caller.
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm.RegistrarBase
Imports SOLTAVIK.Helm.ReportEngine
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Broker


Partial Public NotInheritable Class Helm4DB

#Region "Sql Commands"

    ''' <summary>
    ''' Runs DefaultReceivePropertyUpdate for one property, identified by its name together with a
    ''' plugin Guid and an account id, and passes the new value and a LastModifiedDate stamp. The
    ''' function result is the procedure's RETURN value. RecordsAffected receives the count from
    ''' ExecuteNonQuery, which is -1 when the procedure counts no rows, for example under SET
    ''' NOCOUNT ON.
    ''' </summary>
    Public Shared Function DefaultReceivePropertyUpdate(ByRef Connection As SqlConnection, _
                                                   ByVal PropertyName_param As String, _
                                                 ByVal PluginGuid_param As System.Guid, _
                                                 ByVal AccountId_param As Integer, _
                                                 ByVal Value_param As String, _
                                                 ByVal LastModifiedDate_param As Long, _
                                                 ByRef RecordsAffected As Integer _
                                                ) As Integer

        ' The command is new on every call and is tied to the caller's connection, which must
        ' already be open or SqlClient throws InvalidOperationException. No Transaction is
        ' assigned, so if the connection has a pending local transaction, SqlClient refuses to
        ' execute the command.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        ' CommandTimeout is measured in seconds and applies to this execution only. A value of 0
        ' would let the call wait without limit.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DefaultReceivePropertyUpdate"
        ' With StoredProcedure, CommandText is only the procedure name, and every parameter name
        ' added below must match a parameter the procedure declares.
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        ' VarChar is given no size, so SqlClient sizes the parameter from the string it is given.
        ' A Nothing string leaves Value unset, and SqlClient then sends the parameter as not
        ' supplied, so the procedure needs a default for it or it raises an error.
        cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        ' NVarChar sends the value as Unicode. VarChar parameters, such as the property name
        ' above, are converted to the database code page, and characters outside that code page do
        ' not survive.
        cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
        cmd.Parameters("@Value").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        ' A ReturnValue parameter is matched by its direction, not its name, so "@return" needs no
        ' counterpart in the procedure. It receives the integer from the procedure's RETURN
        ' statement, which is 0 when the procedure ends without an explicit value.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        ' RecordsAffected and ReturnValue have already been copied out at this point. Clearing the
        ' collection detaches the SqlParameter objects from this command before it is disposed, so
        ' nothing read afterwards depends on them.
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        ' The caller gets the procedure's own code. Exceptions from SqlClient, such as a timeout
        ' or a missing procedure, propagate rather than being turned into a code.
        Return ReturnValue

    End Function


    ''' <summary>
    ''' Passes one disk-usage figure to DiskspaceUpdate, keyed by online service, service and
    ''' package ids, along with the retrieval time and the LastModifiedDate stamp. The result and
    ''' RecordsAffected follow the same pattern as DefaultReceivePropertyUpdate.
    ''' </summary>
    Public Shared Function DiskspaceUpdate(ByRef Connection As SqlConnection, _
                                                   ByVal RetrievalDate_param As Long, _
                                                 ByVal OnlineServiceId_param As Integer, _
                                                 ByVal ServiceId_param As Integer, _
                                                 ByVal PackageId_param As Integer, _
                                                 ByVal BytesUsed_param As Long, _
                                                 ByVal LastModifiedDate_param As Long, _
                                                 ByRef RecordsAffected As Integer _
                                                ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DiskspaceUpdate"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        ' Dates in this file are passed as Long values in BigInt parameters with no conversion.
        ' The caller must encode them the same way as the values already stored.
        cmd.Parameters.Add("@RetrievalDate", SqlDbType.BigInt).Value = RetrievalDate_param
        cmd.Parameters("@RetrievalDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        cmd.Parameters("@PackageId").Direction = ParameterDirection.Input
        ' BytesUsed is a Long in a BigInt parameter, so sizes above Int32.MaxValue fit. For
        ' example, 5 GiB is 5,368,709,120 bytes, which is more than 2,147,483,647.
        cmd.Parameters.Add("@BytesUsed", SqlDbType.BigInt).Value = BytesUsed_param
        cmd.Parameters("@BytesUsed").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Runs DnsTemplateAdd to create one DNS record template under a plan template and a resource.
    ''' The new template's id comes back through DnsTemplateId_param, and the function result is the
    ''' procedure's RETURN value. DnsTemplateUpdate sends the same record fields later, keyed by
    ''' that id.
    ''' </summary>
    Public Shared Function DnsTemplateAdd(ByRef Connection As SqlConnection, _
                                                ByVal PlanTemplateId_param As Integer, _
                                              ByVal ResourceId_param As Integer, _
                                              ByVal DnsRecordName_param As String, _
                                              ByVal DnsRecordData_param As String, _
                                              ByVal DnsRecordPreference_param As Integer, _
                                              ByVal DnsTemplateType_param As Byte, _
                                              ByVal CreationDate_param As Long, _
                                              ByRef DnsTemplateId_param As Integer, _
                                              ByRef RecordsAffected As Integer _
                                             ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DnsTemplateAdd"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        cmd.Parameters("@ResourceId").Direction = ParameterDirection.Input
        ' Record name and data are both VarChar with an inferred size. A Nothing value is sent as
        ' not supplied, as described for DefaultReceivePropertyUpdate.
        cmd.Parameters.Add("@DnsRecordName", SqlDbType.VarChar).Value = DnsRecordName_param
        cmd.Parameters("@DnsRecordName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsRecordData", SqlDbType.VarChar).Value = DnsRecordData_param
        cmd.Parameters("@DnsRecordData").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsRecordPreference", SqlDbType.Int).Value = DnsRecordPreference_param
        cmd.Parameters("@DnsRecordPreference").Direction = ParameterDirection.Input
        ' A VB Byte and SQL tinyint both cover 0 to 255, so any template type value the caller
        ' holds fits without overflow.
        cmd.Parameters.Add("@DnsTemplateType", SqlDbType.TinyInt).Value = DnsTemplateType_param
        cmd.Parameters("@DnsTemplateType").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' InputOutput sends the caller's current value to the procedure and lets the procedure
        ' overwrite it. The value passed in only matters if the procedure reads it.
        cmd.Parameters.Add("@DnsTemplateId", SqlDbType.Int).Value = DnsTemplateId_param
        cmd.Parameters("@DnsTemplateId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()
        ' The key is read back only after execution. For example, a caller passing 0 gets 57 if
        ' the procedure sets @DnsTemplateId to 57. The procedure must leave a non-null integer
        ' here, because converting DBNull to Integer throws InvalidCastException.
        DnsTemplateId_param = cmd.Parameters("@DnsTemplateId").Value

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Removes one DNS template by id through DnsTemplateDelete. If no row has that id,
    ''' RecordsAffected is 0, or -1 if the procedure suppresses row counts. The RETURN value is
    ''' passed through unchanged.
    ''' </summary>
    Public Shared Function DnsTemplateDelete(ByRef Connection As SqlConnection, _
                                             ByVal DnsTemplateId_param As Integer, _
                                             ByRef RecordsAffected As Integer _
                                            ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DnsTemplateDelete"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@DnsTemplateId", SqlDbType.Int).Value = DnsTemplateId_param
        cmd.Parameters("@DnsTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Returns one template through dr. The reader is left open for the caller, who must close it.
    ''' The rows are read in full before the method returns, so the connection is free for other
    ''' commands at once.
    ''' CommandBehavior.Default means closing the reader leaves the connection open, so the caller
    ''' still owns the connection.
    ''' </summary>
    Public Shared Function DnsTemplateGet(ByRef Connection As SqlConnection, _
                                               ByVal DnsTemplateId_param As Integer, _
                                                ByRef dr As IDataReader _
                                            ) As Integer

        ' The command runs with CommandBehavior.Default, and its reader is handed straight to
        ' BufferReader. The object BufferReader returns is what the caller receives in dr.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DnsTemplateGet"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@DnsTemplateId", SqlDbType.Int).Value = DnsTemplateId_param
        cmd.Parameters("@DnsTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        ' SqlClient fills ReturnValue and output parameters only once the reader from
        ' ExecuteReader has been closed. If the reader is still open when Value is read, Value is
        ' Nothing, which VB converts to 0, the same result as a procedure that returns 0.
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        ' Clearing and disposing the command happens after dr has been assigned, so dr no longer
        ' needs the command's parameter collection.
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Same reader contract as DnsTemplateGet: the caller closes dr, and the connection is free
    ''' once the method returns.
    ''' </summary>
    Public Shared Function DnsTemplatesGet(ByRef Connection As SqlConnection, _
                                                 ByVal PlanTemplateId_param As Integer, _
                                                 ByRef dr As IDataReader _
                                            ) As Integer

        ' Lists the DNS templates of one plan template through DnsTemplatesGet. PlanTemplateId is
        ' the same key that DnsTemplateAdd and DnsTemplateUpdate write, so it returns the
        ' templates created under that plan.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DnsTemplatesGet"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        ' The only filter is PlanTemplateId. The rows in dr, and how many there are, are decided
        ' by the procedure.
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        ' The @return value has been read before this point, so the notes on reader closing at
        ' DnsTemplateGet apply here too.
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Rewrites one DNS template through DnsTemplateUpdate. It sends every record field again, plus
    ''' LastModifiedDate in place of the CreationDate that DnsTemplateAdd sends. The id is a plain
    ''' input here, so the caller's DnsTemplateId is never changed.
    ''' </summary>
    Public Shared Function DnsTemplateUpdate(ByRef Connection As SqlConnection, _
                                                ByVal DnsTemplateId_param As Integer, _
                                                ByVal PlanTemplateId_param As Integer, _
                                                ByVal ResourceId_param As Integer, _
                                               ByVal DnsRecordName_param As String, _
                                               ByVal DnsRecordData_param As String, _
                                               ByVal DnsRecordPreference_param As Integer, _
                                               ByVal DnsTemplateType_param As Byte, _
                                               ByVal LastModifiedDate_param As Long, _
                                               ByRef RecordsAffected As Integer _
                                              ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DnsTemplateUpdate"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        ' DnsTemplateId selects the row to change. If no row matches, RecordsAffected is 0 unless
        ' the procedure suppresses counts, in which case it is -1.
        cmd.Parameters.Add("@DnsTemplateId", SqlDbType.Int).Value = DnsTemplateId_param
        cmd.Parameters("@DnsTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        cmd.Parameters("@ResourceId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsRecordName", SqlDbType.VarChar).Value = DnsRecordName_param
        cmd.Parameters("@DnsRecordName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsRecordData", SqlDbType.VarChar).Value = DnsRecordData_param
        cmd.Parameters("@DnsRecordData").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsRecordPreference", SqlDbType.Int).Value = DnsRecordPreference_param
        cmd.Parameters("@DnsRecordPreference").Direction = ParameterDirection.Input
        ' Same tinyint binding as in DnsTemplateAdd, so a value read back and sent again arrives
        ' unchanged.
        cmd.Parameters.Add("@DnsTemplateType", SqlDbType.TinyInt).Value = DnsTemplateType_param
        cmd.Parameters("@DnsTemplateType").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Runs DomainAliasAdd to create one alias name for a domain. The new alias id comes back
    ''' through AliasId_param; DomainAliasGet, DomainAliasUpdate and DomainAliasDelete all take that
    ''' same id.
    ''' </summary>
    Public Shared Function DomainAliasAdd(ByRef Connection As SqlConnection, _
                                         ByVal DomainId_param As Integer, _
                                         ByVal Name_param As String, _
                                         ByVal CreationDate_param As Long, _
                                         ByRef AliasId_param As Integer, _
                                         ByRef RecordsAffected As Integer _
                                        ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainAliasAdd"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@DomainId", SqlDbType.Int).Value = DomainId_param
        cmd.Parameters("@DomainId").Direction = ParameterDirection.Input
        ' The alias name is VarChar with an inferred size, so its length at this call sets the
        ' parameter size.
        cmd.Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' InputOutput, as for @DnsTemplateId in DnsTemplateAdd. The caller's value goes in, and
        ' the procedure's value replaces it.
        cmd.Parameters.Add("@AliasId", SqlDbType.Int).Value = AliasId_param
        cmd.Parameters("@AliasId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()
        ' The procedure must set @AliasId to a non-null integer, because a DBNull here throws
        ' InvalidCastException when it is assigned to the Integer argument.
        AliasId_param = cmd.Parameters("@AliasId").Value

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Deletes one alias by its id. RecordsAffected reports the driver's count, and the RETURN
    ''' value is passed through.
    ''' </summary>
    Public Shared Function DomainAliasDelete(ByRef Connection As SqlConnection, _
                                             ByVal AliasId_param As Integer, _
                                             ByRef RecordsAffected As Integer _
                                            ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainAliasDelete"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@AliasId", SqlDbType.Int).Value = AliasId_param
        cmd.Parameters("@AliasId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Deletes aliases by DomainId rather than by alias id, so one call can affect several rows.
    ''' For example, a domain with three aliases gives RecordsAffected of 3, unless the procedure
    ''' suppresses counts.
    ''' </summary>
    Public Shared Function DomainAliasDeleteAll(ByRef Connection As SqlConnection, _
                                             ByVal DomainId_param As Integer, _
                                             ByRef RecordsAffected As Integer _
                                            ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainAliasDeleteAll"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        ' The same DomainId key is used by DomainAliasAdd and DomainAliasesGet, which ties these
        ' calls to one domain's set of aliases.
        cmd.Parameters.Add("@DomainId", SqlDbType.Int).Value = DomainId_param
        cmd.Parameters("@DomainId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Reader contract as in DnsTemplateGet. The caller must close dr when done with it.
    ''' </summary>
    Public Shared Function DomainAliasesGet(ByRef Connection As SqlConnection, _
                                              ByVal DomainId_param As Integer, _
                                              ByRef dr As IDataReader _
                                             ) As Integer

        ' Runs DomainAliasesGet for one DomainId. The reader and @return handling match
        ' DnsTemplateGet, including that the return code is read after BufferReader has the
        ' reader.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainAliasesGet"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@DomainId", SqlDbType.Int).Value = DomainId_param
        cmd.Parameters("@DomainId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    Public Shared Function DomainAliasGet(ByRef Connection As SqlConnection, _
                                               ByVal AliasId_param As Integer, _
                                               ByRef dr As IDataReader _
                                            ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainAliasGet"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@AliasId", SqlDbType.Int).Value = AliasId_param
        cmd.Parameters("@AliasId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        ' The same rule as at DnsTemplateGet applies: a return value read while the reader is
        ' still open comes back as Nothing and converts to 0.
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Updates one alias through DomainAliasUpdate. AliasId selects the row, and DomainId and Name
    ''' are sent as new values, so the caller must pass the current domain even when only the name
    ''' changes.
    ''' </summary>
    Public Shared Function DomainAliasUpdate(ByRef Connection As SqlConnection, _
                                              ByVal AliasId_param As Integer, _
                                              ByVal DomainId_param As Integer, _
                                              ByVal Name_param As String, _
                                              ByVal LastModifiedDate_param As Long, _
                                              ByRef RecordsAffected As Integer _
                                             ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainAliasUpdate"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@AliasId", SqlDbType.Int).Value = AliasId_param
        cmd.Parameters("@AliasId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DomainId", SqlDbType.Int).Value = DomainId_param
        cmd.Parameters("@DomainId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input
        ' LastModifiedDate is sent as a BigInt Long, with the same encoding as CreationDate in
        ' DomainAliasAdd.
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Runs DomainRegistrationAdd to create one domain registration row for an account. It carries
    ''' status, renewal and property flags, extension and period ids, the domain name, registration
    ''' and expiry dates, and free-form extra info. The new id comes back through
    ''' DomainRegistrationId_param, and DomainRegistrationDelete takes that same id.
    ''' </summary>
    Public Shared Function DomainRegistrationAdd(ByRef Connection As SqlConnection, _
                                                ByVal AccountId_param As Integer, _
                                                ByVal Status_param As Integer, _
                                               ByVal IsAutoRenewed_param As Boolean, _
                                               ByVal DomainRegistrationExtId_param As Integer, _
                                               ByVal DomainExtPeriodId_param As Integer, _
                                               ByVal DomainName_param As String, _
                                               ByVal RegistrationDate_param As Long, _
                                               ByVal ExpiryDate_param As Long, _
                                               ByVal IsPropertiesUpdated_param As Boolean, _
                                               ByVal ExtraInfo_param As String, _
                                               ByVal CreationDate_param As Long, _
                                               ByRef DomainRegistrationId_param As Integer, _
                                               ByRef RecordsAffected As Integer _
                                              ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainRegistrationAdd"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Status", SqlDbType.Int).Value = Status_param
        cmd.Parameters("@Status").Direction = ParameterDirection.Input
        ' Boolean values bind to SQL bit, with True sent as 1 and False as 0. The same applies to
        ' IsPropertiesUpdated below.
        cmd.Parameters.Add("@IsAutoRenewed", SqlDbType.Bit).Value = IsAutoRenewed_param
        cmd.Parameters("@IsAutoRenewed").Direction = ParameterDirection.Input
        ' DomainRegistrationExtId is the key that DomainRegistrationExtAdd returns, so the
        ' extension row is normally created first.
        cmd.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        cmd.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DomainExtPeriodId", SqlDbType.Int).Value = DomainExtPeriodId_param
        cmd.Parameters("@DomainExtPeriodId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DomainName", SqlDbType.VarChar).Value = DomainName_param
        cmd.Parameters("@DomainName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@RegistrationDate", SqlDbType.BigInt).Value = RegistrationDate_param
        cmd.Parameters("@RegistrationDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ExpiryDate", SqlDbType.BigInt).Value = ExpiryDate_param
        cmd.Parameters("@ExpiryDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@IsPropertiesUpdated", SqlDbType.Bit).Value = IsPropertiesUpdated_param
        cmd.Parameters("@IsPropertiesUpdated").Direction = ParameterDirection.Input
        ' ExtraInfo is VarChar with its size taken from the string. A long value is sent whole,
        ' and the procedure's declared parameter length decides what is kept.
        cmd.Parameters.Add("@ExtraInfo", SqlDbType.VarChar).Value = ExtraInfo_param
        cmd.Parameters("@ExtraInfo").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' InputOutput key, as in the other Add calls. Its value on input matters only if the
        ' procedure reads it.
        cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
        cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()
        ' Read back after execution; a DBNull from the procedure would throw when it is converted
        ' to Integer.
        DomainRegistrationId_param = cmd.Parameters("@DomainRegistrationId").Value

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Deletes one registration by id. RecordsAffected is 0 when no row matches, or -1 when counts
    ''' are suppressed, and the RETURN value is passed through.
    ''' </summary>
    Public Shared Function DomainRegistrationDelete(ByRef Connection As SqlConnection, _
                                             ByVal DomainRegistrationId_param As Integer, _
                                             ByRef RecordsAffected As Integer _
                                            ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainRegistrationDelete"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
        cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Runs DomainRegistrationExtAdd to create one extension row for a registrar. It carries a
    ''' parent extension id, availability and transfer flags, a transfer period id, an availability
    ''' window given as two BigInt dates, and a transfer fee. The new id comes back through
    ''' DomainRegistrationExtId_param.
    ''' </summary>
    Public Shared Function DomainRegistrationExtAdd(ByRef Connection As SqlConnection, _
                                             ByVal RegistrarId_param As Integer, _
                                             ByVal ParentDomainRegistrationExtId_param As Integer, _
                                             ByVal Extension_param As String, _
                                             ByVal IsAvailable_param As Boolean, _
                                             ByVal IsTransferable_param As Boolean, _
                                             ByVal TransferExtPeriodId_param As Integer, _
                                             ByVal AvailableStartDate_param As Long, _
                                             ByVal AvailableEndDate_param As Long, _
                                             ByVal TransferFee_param As Decimal, _
                                             ByVal CreationDate_param As Long, _
                                             ByRef DomainRegistrationExtId_param As Integer, _
                                             ByRef RecordsAffected As Integer _
                                            ) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "DomainRegistrationExtAdd"
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
        cmd.Parameters("@RegistrarId").Direction = ParameterDirection.Input
        ' The parent id is sent as a plain Int with no check here. Whether a given value means "no
        ' parent" is left to the procedure.
        cmd.Parameters.Add("@ParentDomainRegistrationExtId", SqlDbType.Int).Value = ParentDomainRegistrationExtId_param
        cmd.Parameters("@ParentDomainRegistrationExtId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Extension", SqlDbType.VarChar).Value = Extension_param
        cmd.Parameters("@Extension").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
        cmd.Parameters("@IsAvailable").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@IsTransferable", SqlDbType.Bit).Value = IsTransferable_param
        cmd.Parameters("@IsTransferable").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@TransferExtPeriodId", SqlDbType.Int).Value = TransferExtPeriodId_param
        cmd.Parameters("@TransferExtPeriodId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
        cmd.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
        cmd.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input
        ' The Decimal fee binds to SQL money, which keeps four decimal places. Fractions finer
        ' than that do not survive, and the value must stay within money's range or the call
        ' fails.
        cmd.Parameters.Add("@TransferFee", SqlDbType.Money).Value = TransferFee_param
        cmd.Parameters("@TransferFee").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' InputOutput key, as in DomainRegistrationAdd. The caller's value goes in, and the
        ' procedure's value replaces it.
        cmd.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        cmd.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'is the operation successful ?
        RecordsAffected = cmd.ExecuteNonQuery()
        ' The procedure must set @DomainRegistrationExtId to a non-null integer, because
        ' converting DBNull to Integer throws InvalidCastException.
        DomainRegistrationExtId_param = cmd.Parameters("@DomainRegistrationExtId").Value

        ' Return the error code (Returned integer value)
        Dim ReturnValue As Integer = cmd.Parameters("@return").Value

        'clean after
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        ' The caller gets the procedure's RETURN value. The new extension id is already in
        ' DomainRegistrationExtId_param for use with DomainRegistrationAdd.
        Return ReturnValue

    End Function

#End Region

End Class
