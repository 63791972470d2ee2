' Wraps SQL Server stored procedures for notification templates, their named properties, online
' services and their usage limits, one shared function per procedure. Each function builds a new
' SqlCommand on the caller's connection, binds its arguments by name, adds an @return parameter
' for the procedure's RETURN value and runs the command. It hands back the row count through
' RecordsAffected, or the rows through a reader passed through BufferReader, and returns the
' @return value as the function result. Functions that add or delete an online service also reset
' the shared OnlineSvcCache. OnlineServiceLimitTotalUsageGet differs: it returns the prepared
' command without running it.
#Region " "

Partial Public NotInheritable Class Helm4DB

#Region " Constants "

#End Region

#Region " Notification "

    ''' <summary>
    ''' Runs the NotificationTemplateDelete procedure for one template id. The caller must pass a
    ''' connection that is already open, because ExecuteNonQuery does not open it. The function
    ''' result is the procedure's RETURN value, not a success flag computed here, so callers must
    ''' interpret it against what the procedure returns.
    ''' </summary>
    Public Shared Function NotificationTemplateDelete( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal TemplateId_param As Integer, _
        ByRef RecordsAffected As Integer _
    ) As Integer

    ' A fresh command per call means no parameter state carries over between calls or threads
    ' sharing this class; only the connection is shared with the caller.
    Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        ' CommandTimeout is in seconds; a procedure running longer than this makes the execute
        ' call throw a SqlException instead of returning.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "NotificationTemplateDelete"
        ' With StoredProcedure, SqlClient matches parameters to the procedure by name, so each
        ' name added below must equal the procedure's parameter name exactly, while the order of
        ' the Add calls does not matter.
        cmd.CommandType = CommandType.StoredProcedure

        ' TemplateId 
        cmd.Parameters.Add( _
            "@TemplateId", _
            SqlDbType.Int).Value = TemplateId_param

        ' Input is already the default direction; setting it explicitly keeps the pattern uniform
        ' with the ReturnValue and InputOutput parameters used elsewhere in this class.
        cmd.Parameters("@TemplateId").Direction = ParameterDirection.Input

        ' A ReturnValue parameter receives the integer from the procedure's RETURN statement; its
        ' name is local to this command and need not exist in the procedure.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery reports rows changed by INSERT, UPDATE and DELETE; for example, a
        ' procedure that deletes one row gives 1, but it gives -1 if the procedure runs with SET
        ' NOCOUNT ON or changes nothing through those statements.
        RecordsAffected = cmd.ExecuteNonQuery

        ' The return value has to be read before the parameter collection is cleared below, since
        ' the lookup by name would no longer find @return afterwards.
        NotificationTemplateDelete = cmd.Parameters("@return").Value

        ' cmd was created with New, so this test is always true here. If the execute call throws,
        ' the exception leaves the function before these lines run, and neither RecordsAffected
        ' nor the result is set.
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Runs NotificationTemplateGet for one template id and returns its rows through dr and its
    ''' RETURN value as the result. The caller owns dr and must close it; the connection stays under
    ''' the caller's control.
    ''' </summary>
    Public Shared Function NotificationTemplateGet( _
    ByRef Connection As SqlClient.SqlConnection, _
    ByVal TemplateId_param As Integer, _
    ByRef dr As IDataReader _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "NotificationTemplateGet"
        cmd.CommandType = CommandType.StoredProcedure

        ' TemplateId (ByVal)
        cmd.Parameters.Add( _
            "@TemplateId", _
            SqlDbType.Int).Value = TemplateId_param

        cmd.Parameters("@TemplateId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' CommandBehavior.Default leaves Connection open when dr is closed, so the caller manages
        ' the connection separately.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' With SqlClient, return and output parameter values are filled in only after the data
        ' reader has been closed. The value read here is therefore meaningful only if BufferReader
        ' has consumed and closed the reader it was given.
        NotificationTemplateGet = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function


    Public Shared Function NotificationTemplatePropertiesGet(ByRef Connection As SqlClient.SqlConnection, ByVal NotificationTemplateId_param As Integer, ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "NotificationTemplatePropertiesGet"
        cmd.CommandType = CommandType.StoredProcedure

        'NotificationTemplateId (ByVal)
        cmd.Parameters.Add("@NotificationTemplateId", SqlDbType.Int).Value = NotificationTemplateId_param
        cmd.Parameters("@NotificationTemplateId").Direction = ParameterDirection.Input

        'return value 
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Same reader handling as NotificationTemplateGet: the raw SqlDataReader is passed to
        ' BufferReader, and only its result reaches the caller.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        'Return value
        NotificationTemplatePropertiesGet = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Runs NotificationTemplatePropertyAdd with a template id, property name, value text and a
    ''' creation stamp sent as BigInt. RecordsAffected and the function result come from the
    ''' procedure exactly as in NotificationTemplateDelete.
    ''' </summary>
    Public Shared Function NotificationTemplatePropertyAdd( _
ByRef Connection As SqlClient.SqlConnection, _
ByVal NotificationTemplateId_param As Integer, _
ByVal PropertyName_param As String, _
ByVal Value_param As String, _
ByVal CreationDate_param As Long, _
ByRef RecordsAffected As Integer _
) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "NotificationTemplatePropertyAdd"
        cmd.CommandType = CommandType.StoredProcedure

        ' NotificationTemplateId (ByVal)
        cmd.Parameters.Add("@NotificationTemplateId", SqlDbType.Int).Value = NotificationTemplateId_param
        cmd.Parameters("@NotificationTemplateId").Direction = ParameterDirection.Input

        ' PropertyName (ByVal)
        cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        ' Property names and values go as non-Unicode VarChar, unlike the NVarChar subject and
        ' message in NotificationTemplateUpdate. Characters outside the server's code page may not
        ' survive the round trip. A Nothing string leaves Value null rather than DBNull.Value,
        ' which SqlClient sends as if the parameter had been omitted.
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        ' Value (ByVal)
        cmd.Parameters.Add("@Value", SqlDbType.VarChar).Value = Value_param
        cmd.Parameters("@Value").Direction = ParameterDirection.Input

        ' CreationDate (ByVal)
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        ' The Long is passed unchanged as a 64-bit BigInt; any conversion to or from a date is
        ' left to the caller and the procedure.
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        'return value 
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' No transaction is set on the command, so it runs in autocommit mode unless the caller
        ' has started one on this connection by other means.
        RecordsAffected = cmd.ExecuteNonQuery

        'Return value
        NotificationTemplatePropertyAdd = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Runs NotificationTemplatePropertyDelete for one template id and property name pair. It
    ''' reports rows through RecordsAffected, so a count of 0 (with NOCOUNT off) shows that no
    ''' matching property existed.
    ''' </summary>
    Public Shared Function NotificationTemplatePropertyDelete( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal NotificationTemplateId_param As Integer, _
        ByVal PropertyName_param As String, _
        ByRef RecordsAffected As Integer _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "NotificationTemplatePropertyDelete"
        cmd.CommandType = CommandType.StoredProcedure

        ' NotificationTemplateId (ByVal)
        cmd.Parameters.Add("@NotificationTemplateId", SqlDbType.Int).Value = NotificationTemplateId_param
        cmd.Parameters("@NotificationTemplateId").Direction = ParameterDirection.Input

        ' PropertyName (ByVal)
        cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        ' The property name is the second half of the key; the same template id with a different
        ' name addresses a different property.
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Count semantics as in NotificationTemplateDelete: -1 when the procedure suppresses
        ' counts.
        RecordsAffected = cmd.ExecuteNonQuery

        NotificationTemplatePropertyDelete = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Fetches through dr whatever rows NotificationTemplatePropertyGet returns for one template id
    ''' and property name pair; an empty result leaves a reader with no rows rather than Nothing, as
    ''' long as BufferReader returns one.
    ''' </summary>
    Public Shared Function NotificationTemplatePropertyGet( _
      ByRef Connection As SqlClient.SqlConnection, _
      ByVal NotificationTemplateId_param As Integer, _
      ByVal PropertyName_param As String, _
      ByRef dr As IDataReader _
  ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "NotificationTemplatePropertyGet"
        cmd.CommandType = CommandType.StoredProcedure

        ' NotificationTemplateId (ByVal)
        cmd.Parameters.Add("@NotificationTemplateId", SqlDbType.Int).Value = NotificationTemplateId_param
        cmd.Parameters("@NotificationTemplateId").Direction = ParameterDirection.Input


        cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input


        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' dr is replaced on every call; a reader the caller passed in is overwritten, not closed,
        ' so the caller must close any earlier reader first.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        NotificationTemplatePropertyGet = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function


    ''' <summary>
    ''' Runs NotificationTemplatePropertyUpdate, sending the new value text and a last-modified
    ''' stamp for the template id and property name pair; it uses the same VarChar typing and
    ''' Nothing handling as NotificationTemplatePropertyAdd.
    ''' </summary>
    Public Shared Function NotificationTemplatePropertyUpdate( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal NotificationTemplateId_param As Integer, _
        ByVal PropertyName_param As String, _
        ByVal Value_param As String, _
        ByVal LastModifiedDate_param As Long, _
        ByRef RecordsAffected As Integer _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "NotificationTemplatePropertyUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        ' NotificationTemplateId (ByVal)
        cmd.Parameters.Add("@NotificationTemplateId", SqlDbType.Int).Value = NotificationTemplateId_param
        cmd.Parameters("@NotificationTemplateId").Direction = ParameterDirection.Input

        ' PropertyName (ByVal)
        cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        ' Value (ByVal)
        cmd.Parameters.Add("@Value", SqlDbType.VarChar).Value = Value_param
        cmd.Parameters("@Value").Direction = ParameterDirection.Input


        ' LastModifiedDate (ByVal)
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        ' The stamp is a BigInt like CreationDate in NotificationTemplatePropertyAdd, so both
        ' should be produced by the same caller-side convention.
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        ' The result is the procedure's RETURN value; how a missing property shows up (a status
        ' code or zero RecordsAffected) depends on the procedure.
        NotificationTemplatePropertyUpdate = _
            cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Runs NotificationTemplateUpdate with a template's internal subject and message text, two
    ''' flags and a last-modified stamp. Every field is sent on each call, so a caller that changes
    ''' one field must still pass the current values of the others.
    ''' </summary>
    Public Shared Function NotificationTemplateUpdate( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal TemplateId_param As Integer, _
        ByVal InternalSubject_param As String, _
        ByVal InternalMessage_param As String, _
        ByVal SendInternal_param As Boolean, _
        ByVal Enabled_param As Boolean, _
        ByVal LastModifiedDate_param As Long, _
        ByRef RecordsAffected As Integer _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "NotificationTemplateUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        ' TemplateId (ByVal)
        cmd.Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
        cmd.Parameters("@TemplateId").Direction = ParameterDirection.Input

        ' InternalSubject (ByVal)
        cmd.Parameters.Add("@InternalSubject", SqlDbType.NVarChar).Value = InternalSubject_param
        ' Subject and message go as NVarChar, so Unicode text is preserved, unlike the VarChar
        ' property values above.
        cmd.Parameters("@InternalSubject").Direction = ParameterDirection.Input

        ' InternalMessage (ByVal)
        cmd.Parameters.Add("@InternalMessage", SqlDbType.NVarChar).Value = InternalMessage_param
        cmd.Parameters("@InternalMessage").Direction = ParameterDirection.Input


        ' SendInternal (ByVal)
        cmd.Parameters.Add("@SendInternal", SqlDbType.Bit).Value = SendInternal_param
        ' Booleans map to SQL bit: True is sent as 1 and False as 0.
        cmd.Parameters("@SendInternal").Direction = ParameterDirection.Input

        ' Enabled (ByVal)
        cmd.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
        cmd.Parameters("@Enabled").Direction = ParameterDirection.Input

        ' LastModifiedDate (ByVal)
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected is taken straight from ExecuteNonQuery, with no check here that exactly
        ' one template row changed.
        RecordsAffected = cmd.ExecuteNonQuery

        NotificationTemplateUpdate = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

#End Region

#Region " Online Service "

    ''' <summary>
    ''' Runs OnlineServiceAdd with the service's type code, name, account, package, plan template
    ''' and creation stamp. It returns the procedure's RETURN value, passes back an id through
    ''' OnlineServiceId_param and then resets the shared online service cache.
    ''' </summary>
    Public Shared Function OnlineServiceAdd( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal OnlineServiceTypeCode_param As Integer, _
        ByVal Name_param As String, _
        ByVal AccountId_param As Integer, _
        ByVal PackageId_param As Integer, _
        ByVal PlanTemplateId_param As Integer, _
        ByVal CreationDate_param As Long, _
        ByRef OnlineServiceId_param As Integer, _
        ByRef RecordsAffected As Integer _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceAdd"
        cmd.CommandType = CommandType.StoredProcedure

        ' OnlineServiceTypeCode (ByVal)
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        ' Name (ByVal)
        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input

        ' AccountId (ByVal)
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' PackageId (ByVal)
        cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        cmd.Parameters("@PackageId").Direction = ParameterDirection.Input

        ' PlanTemplateId (ByVal)
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input

        ' CreationDate (ByVal)
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' OnlineServiceId (ByRef)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        ' InputOutput sends the caller's current value and also receives whatever the procedure
        ' assigns. For example, if the caller passes 0 and the procedure sets @OnlineServiceId to
        ' 42, the caller's variable holds 42 afterwards; if the procedure never assigns it, the 0
        ' comes back unchanged.
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.InputOutput

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        ' Output values are read only after execution has finished, and before Clear empties the
        ' collection.
        OnlineServiceId_param = cmd.Parameters("@OnlineServiceId").Value
        OnlineServiceAdd = cmd.Parameters("@return").Value

        ' Cleanup happens before the cache reset below. The reset is reached only when the execute
        ' call returned normally, so an exception from the procedure leaves the cache untouched.
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        ' Invalidate OnlineSvc Cache
        SingletonProvider(Of OnlineSvcCache).Instance.Invalidate()

    End Function

    ''' <summary>
    ''' Returns through dr the rows that OnlineServiceBandwidthGet produces for a StartDate to
    ''' EndDate range (both BigInt), a service id, a provider type and a service type code. No check
    ''' is made here that StartDate is not after EndDate; the procedure receives the values as
    ''' given.
    ''' </summary>
    Public Shared Function OnlineServiceBandwidthGet( _
     ByRef Connection As SqlClient.SqlConnection, _
     ByVal StartDate_param As Long, _
     ByVal EndDate_param As Long, _
     ByVal OnlineServiceId_param As Integer, _
     ByVal ProviderType_param As Integer, _
     ByVal OnlineServiceTypeCode_param As Integer, _
     ByRef dr As IDataReader _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceBandwidthGet"
        cmd.CommandType = CommandType.StoredProcedure

        ' StartDate (ByVal)
        cmd.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        cmd.Parameters("@StartDate").Direction = ParameterDirection.Input

        ' EndDate (ByVal)
        cmd.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        cmd.Parameters("@EndDate").Direction = ParameterDirection.Input

        ' OnlineServiceId (ByVal)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        ' ProviderType (ByVal)
        cmd.Parameters.Add("@ProviderType", SqlDbType.Int).Value = ProviderType_param
        cmd.Parameters("@ProviderType").Direction = ParameterDirection.Input

        ' OnlineServiceTypeCode (ByVal)
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        ' This function takes ProviderType before OnlineServiceTypeCode, while
        ' OnlineServiceDiskspaceGet takes them in the reverse order. Because parameters bind by
        ' name, only the caller's argument order matters: swapping two Integer arguments compiles
        ' silently and sends each value under the wrong name.
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        OnlineServiceBandwidthGet = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function


    ''' <summary>
    ''' Runs OnlineServiceDelete for one service id, then resets the shared online service cache,
    ''' mirroring OnlineServiceAdd so that cached services reflect the deletion.
    ''' </summary>
    Public Shared Function OnlineServiceDelete( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal OnlineServiceId_param As Integer, _
        ByRef RecordsAffected As Integer _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceDelete"
        cmd.CommandType = CommandType.StoredProcedure

        ' OnlineServiceId (ByVal)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        ' The result is the procedure's RETURN value; the cache is reset whether or not any row
        ' was deleted, as long as no exception was raised.
        OnlineServiceDelete = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        ' Invalidate OnlineSvc Cache
        SingletonProvider(Of OnlineSvcCache).Instance.Invalidate()

    End Function

    ''' <summary>
    ''' Same shape as OnlineServiceBandwidthGet but for disk space rows. Note the parameter order
    ''' OnlineServiceTypeCode then ProviderType in the signature when calling.
    ''' </summary>
    Public Shared Function OnlineServiceDiskspaceGet( _
      ByRef Connection As SqlClient.SqlConnection, _
      ByVal StartDate_param As Long, _
      ByVal EndDate_param As Long, _
      ByVal OnlineServiceId_param As Integer, _
      ByVal OnlineServiceTypeCode_param As Integer, _
      ByVal ProviderType_param As Integer, _
      ByRef dr As IDataReader _
  ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceDiskspaceGet"
        cmd.CommandType = CommandType.StoredProcedure

        ' StartDate (ByVal)
        cmd.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        cmd.Parameters("@StartDate").Direction = ParameterDirection.Input

        ' EndDate (ByVal)
        cmd.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        cmd.Parameters("@EndDate").Direction = ParameterDirection.Input

        ' OnlineServiceId (ByVal)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        ' OnlineServiceTypeCode (ByVal)
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        ' ProviderType (ByVal)
        cmd.Parameters.Add("@ProviderType", SqlDbType.Int).Value = ProviderType_param
        cmd.Parameters("@ProviderType").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        OnlineServiceDiskspaceGet = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Returns through dr the rows OnlineServiceGet produces for one service id, reading straight
    ''' from the database; OnlineSvcCache is neither consulted nor updated here.
    ''' </summary>
    Public Shared Function OnlineServiceGet( _
    ByRef Connection As SqlClient.SqlConnection, _
    ByVal OnlineServiceId_param As Integer, _
    ByRef dr As IDataReader _
) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceGet"
        cmd.CommandType = CommandType.StoredProcedure

        ' OnlineServiceId (ByVal)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        OnlineServiceGet = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Runs OnlineServiceLimitAdd to record a usage figure (BigInt) for a limit identified by limit
    ''' name, service id, provider GUID, provider type code and service type code. Unlike adding or
    ''' deleting a service, changing limits does not reset OnlineSvcCache.
    ''' </summary>
    Public Shared Function OnlineServiceLimitAdd( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal LimitName_param As String, _
        ByVal OnlineServiceId_param As Integer, _
        ByVal ProviderGuid_param As Guid, _
        ByVal ProviderTypeCode_param As Integer, _
        ByVal OnlineServiceTypeCode_param As Integer, _
        ByVal Usage_param As Long, _
        ByVal CreationDate_param As Long, _
        ByRef RecordsAffected As Integer _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceLimitAdd"
        cmd.CommandType = CommandType.StoredProcedure

        ' LimitName (ByVal)
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input

        ' OnlineServiceId (ByVal)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        ' ProviderGuid (ByVal)
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        ' The Guid goes as SQL uniqueidentifier; together with the other key fields it must match
        ' exactly what OnlineServiceLimitGet and OnlineServiceLimitDelete are later called with to
        ' address the same limit.
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input


        ' ProviderTypeCode (ByVal)
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input


        ' OnlineServiceTypeCode (ByVal)
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input


        ' Usage (ByVal)
        cmd.Parameters.Add("@Usage", SqlDbType.BigInt).Value = Usage_param
        cmd.Parameters("@Usage").Direction = ParameterDirection.Input

        ' CreationDate (ByVal)
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The count reflects only what the procedure reports, as in the other ExecuteNonQuery
        ' calls in this class.
        RecordsAffected = cmd.ExecuteNonQuery

        OnlineServiceLimitAdd = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Runs OnlineServiceLimitDelete with the same five key fields as OnlineServiceLimitAdd, minus
    ''' usage and creation stamp; a mismatch in any one of them addresses a different limit.
    ''' </summary>
    Public Shared Function OnlineServiceLimitDelete( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal LimitName_param As String, _
        ByVal OnlineServiceId_param As Integer, _
        ByVal ProviderGuid_param As Guid, _
        ByVal ProviderTypeCode_param As Integer, _
        ByVal OnlineServiceTypeCode_param As Integer, _
        ByRef RecordsAffected As Integer _
    ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceLimitDelete"
        cmd.CommandType = CommandType.StoredProcedure

        ' LimitName (ByVal)
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input

        ' OnlineServiceId (ByVal)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        ' ProviderGuid (ByVal)
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input

        ' ProviderTypeCode (ByVal)
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input


        ' OnlineServiceTypeCode (ByVal)
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        ' RETURN value of the procedure, read before the parameters are cleared.
        OnlineServiceLimitDelete = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Returns through dr the row or rows OnlineServiceLimitGet produces for the same five key
    ''' fields used by OnlineServiceLimitAdd and OnlineServiceLimitDelete.
    ''' </summary>
    Public Shared Function OnlineServiceLimitGet( _
      ByRef Connection As SqlClient.SqlConnection, _
      ByVal LimitName_param As String, _
      ByVal OnlineServiceId_param As Integer, _
      ByVal ProviderGuid_param As Guid, _
      ByVal ProviderTypeCode_param As Integer, _
      ByVal OnlineServiceTypeCode_param As Integer, _
      ByRef dr As IDataReader _
  ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceLimitGet"
        cmd.CommandType = CommandType.StoredProcedure

        ' LimitName (ByVal)
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input

        ' OnlineServiceId (ByVal)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input


        ' ProviderGuid (ByVal)
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input

        ' ProviderTypeCode (ByVal)
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input

        ' OnlineServiceTypeCode (ByVal)
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        OnlineServiceLimitGet = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function


    ''' <summary>
    ''' Returns through dr the limits OnlineServiceLimitsGet produces for a service id and a master
    ''' plan template id, rather than a single limit selected by its full key.
    ''' </summary>
    Public Shared Function OnlineServiceLimitsGet( _
        ByRef Connection As SqlClient.SqlConnection, _
        ByVal OnlineServiceId_param As Integer, _
        ByVal MasterPlanTemplateId_param As Integer, _
        ByRef dr As IDataReader _
        ) As Integer

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceLimitsGet"
        cmd.CommandType = CommandType.StoredProcedure

        ' OnlineServiceId (ByVal)
        cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        ' MasterPlanTemplateId (ByVal)
        cmd.Parameters.Add("@MasterPlanTemplateId", SqlDbType.Int).Value = MasterPlanTemplateId_param
        cmd.Parameters("@MasterPlanTemplateId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' As elsewhere, the caller closes dr; the connection remains open and usable for the next
        ' call.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        OnlineServiceLimitsGet = cmd.Parameters("@return").Value

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    Public Shared Function OnlineServiceLimitTotalUsageGet( _
      ByRef Connection As SqlClient.SqlConnection, _
      ByVal AccountId_param As Integer, _
      ByVal LimitName_param As String, _
      ByVal ProviderGuid_param As Guid, _
      ByVal ProviderTypeCode_param As Integer, _
      ByVal OnlineServiceTypeCode_param As Integer _
  ) As IDbCommand

        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "OnlineServiceLimitTotalUsageGet"
        cmd.CommandType = CommandType.StoredProcedure

        ' AccountId (ByVal)
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' LimitName (ByVal)
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input

        ' ProviderGuid (ByVal)
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input

        ' ProviderTypeCode (ByVal)
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input

        ' OnlineServiceTypeCode (ByVal)
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        ' @return is added so the caller can read the procedure's RETURN value from the returned
        ' command after running it.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The command is handed back with its parameters still attached and undisposed, unlike
        ' every other function in this class; ownership passes to the caller.
        Return cmd

    End Function


#End Region

End Class

#End Region
