#Region "Options"
Option Strict On
Option Explicit On
#End Region

#Region "Imports"
Imports System.Data
#End Region

Partial Public NotInheritable Class Helm4DB

    ''' <summary>
    ''' Every member of this class is Shared and wraps the stored procedure of the same name. The
    ''' caller passes in an already open connection and keeps ownership of it: nothing here opens or
    ''' closes it. Any SqlException raised by a procedure reaches the caller. The timeout is in
    ''' seconds, so each call may run for up to five minutes rather than SqlClient's default of 30
    ''' seconds.
    ''' </summary>
    Private Const COMMAND_TIMEOUT As Integer = 300
    
    ''' <summary>
    ''' Inserts an account and hands back its new key through AccountId_param. The Integer result is
    ''' the procedure's RETURN value. RecordsAffected is -1 when the procedure runs with SET NOCOUNT
    ''' ON.
    ''' </summary>
    Public Shared Function AccountAdd(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal ParentAccountId_param As Integer, _
                                        ByVal AccountName_param As String, _
                                        ByVal AccountStatus_param As Integer, _
                                        ByVal AccountRoleId_param As Integer, _
                                        ByVal EmailAddress_param As String, _
                                        ByVal CompanyName_param As String, _
                                        ByVal AddressLine1_param As String, _
                                        ByVal AddressLine2_param As String, _
                                        ByVal AddressLine3_param As String, _
                                        ByVal Town_param As String, _
                                        ByVal CountyCode_param As String, _
                                        ByVal CountryCode_param As String, _
                                        ByVal Postcode_param As String, _
                                        ByVal IsSignUp_param As Boolean, _
                                        ByVal CreationDate_param As Long, _
                                        ByRef AccountId_param As Integer, _
                                        ByRef RecordsAffected As Integer) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        ' This is a per-command limit. It is separate from the connection's own ConnectionTimeout,
        ' which only governs opening the connection.
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountAdd"
        ' With StoredProcedure, CommandText is the procedure name and SqlClient binds parameters
        ' by name. Each name added below must match one declared by the procedure, and the order
        ' they are added in does not matter.
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@ParentAccountId", SqlDbType.Int).Value = ParentAccountId_param
        ' Input is already the default direction for a parameter created by Parameters.Add. These
        ' lines make the direction explicit, and changing them alters nothing.
        cmdToExecute.Parameters("@ParentAccountId").Direction = ParameterDirection.Input
        ' No size is given, so SqlClient sizes each string parameter from the length of its value.
        ' A Nothing string is not sent as SQL NULL. The parameter is left out, so the procedure's
        ' own default is used, or the call fails if it declares none.
        cmdToExecute.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = AccountName_param
        cmdToExecute.Parameters("@AccountName").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AccountStatus", SqlDbType.Int).Value = AccountStatus_param
        cmdToExecute.Parameters("@AccountStatus").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmdToExecute.Parameters("@AccountRoleId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@EmailAddress", SqlDbType.NVarChar).Value = EmailAddress_param
        cmdToExecute.Parameters("@EmailAddress").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = CompanyName_param
        cmdToExecute.Parameters("@CompanyName").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AddressLine1", SqlDbType.NVarChar).Value = AddressLine1_param
        cmdToExecute.Parameters("@AddressLine1").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AddressLine2", SqlDbType.NVarChar).Value = AddressLine2_param
        cmdToExecute.Parameters("@AddressLine2").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AddressLine3", SqlDbType.NVarChar).Value = AddressLine3_param
        cmdToExecute.Parameters("@AddressLine3").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@Town", SqlDbType.NVarChar).Value = Town_param
        cmdToExecute.Parameters("@Town").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@CountyCode", SqlDbType.VarChar).Value = CountyCode_param
        cmdToExecute.Parameters("@CountyCode").Direction = ParameterDirection.Input
        ' No length is given, so the value is sent at its own length, and the procedure's declared
        ' width decides the final length.
        cmdToExecute.Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
        cmdToExecute.Parameters("@CountryCode").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@Postcode", SqlDbType.VarChar).Value = Postcode_param
        cmdToExecute.Parameters("@Postcode").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@IsSignUp", SqlDbType.Bit).Value = IsSignUp_param
        cmdToExecute.Parameters("@IsSignUp").Direction = ParameterDirection.Input
        ' Dates travel as 64-bit integers rather than datetime values. The caller and the
        ' procedure must agree on the encoding, because nothing here converts it.
        cmdToExecute.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmdToExecute.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' Because the direction is InputOutput, the value the caller passes in is sent as well.
        ' The procedure is expected to overwrite it with the key of the new row.
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        ' @AccountId is read back only after ExecuteNonQuery has finished. If the procedure leaves
        ' it NULL, CInt throws InvalidCastException and the cache invalidation below is skipped.
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.InputOutput
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        ' A ReturnValue parameter is matched by its direction, not its name. After the call it
        ' holds the procedure's RETURN value, which is 0 when the procedure ends without an
        ' explicit RETURN.
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        RecordsAffected = cmdToExecute.ExecuteNonQuery()

        'Get the output vars (if any) and return value from the stored proc
        AccountId_param = CInt(cmdToExecute.Parameters("@AccountId").Value)
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        ' The cache is cleared only once the procedure has completed without throwing. It is
        ' cleared whatever the RETURN value is, so a non-zero result still discards cached
        ' accounts.
        If Not cmdToExecute Is Nothing Then
            ' Clearing detaches the SqlParameter objects from this command. A parameter can belong
            ' to only one collection at a time.
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        'Invalidate related cache
        SingletonProvider(Of AccsCache).Instance.Invalidate()
        Return intRtnValue
    End Function

    ''' <summary>
    ''' On return, dr is an open reader over an in-memory copy of the procedure's result sets, and
    ''' the caller owns it. The server's reader is already closed, so this connection can run
    ''' another command at once. Because CommandBehavior.Default is used, closing that reader
    ''' leaves the connection open.
    ''' </summary>
    Public Shared Function AccountBandwidthGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal StartDate_param As Long, _
                                        ByVal EndDate_param As Long, _
                                        ByVal AccountId_param As Integer, _
                                        ByVal OnlineServiceTypeCode_param As Integer, _
                                        ByVal ProviderType_param As Integer, _
                                        ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountBandwidthGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        ' Both bounds are 64-bit integers in the same encoding as the other dates in this class.
        ' No check is made here that StartDate_param is less than or equal to EndDate_param.
        cmdToExecute.Parameters("@StartDate").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        cmdToExecute.Parameters("@EndDate").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmdToExecute.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@ProviderType", SqlDbType.Int).Value = ProviderType_param
        cmdToExecute.Parameters("@ProviderType").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        ' Disposing the command here does not close dr, so the reader is still usable after this
        ' method returns.
        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    Public Shared Function AccountDelete(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal AccountId_param As Integer, _
                                        ByRef RecordsAffected As Integer) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountDelete"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        RecordsAffected = cmdToExecute.ExecuteNonQuery()

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        ' Both caches are cleared once the procedure completes, whatever its RETURN value. If the
        ' call throws, neither cache is touched.
        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        'Invalidate related cache
        SingletonProvider(Of AccsCache).Instance.Invalidate()
        'Invalidate related cache
        SingletonProvider(Of OnlineSvcCache).Instance.Invalidate()

        Return intRtnValue
    End Function

    ''' <summary>
    ''' Gets the total diskspace per online service type/provider type for this account for the specified time period
    ''' </summary>
    Public Shared Function AccountDiskspaceGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                               ByVal StartDate_param As Long, _
                                               ByVal EndDate_param As Long, _
                                               ByVal AccountId_param As Integer, _
                                               ByVal OnlineServiceTypeCode_param As Integer, _
                                               ByVal ProviderType_param As Integer, _
                                               ByRef dr As IDataReader) As Integer

        ' Follows the same reader ownership rule as AccountBandwidthGet. dr is a copy in memory, so
        ' this connection can run another command before the caller closes it.
        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountDiskspaceGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        ' The parameters are the same as those of AccountBandwidthGet, so one set of date bounds
        ' and filters can be passed to both calls.
        cmdToExecute.Parameters("@StartDate").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        cmdToExecute.Parameters("@EndDate").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmdToExecute.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@ProviderType", SqlDbType.Int).Value = ProviderType_param
        cmdToExecute.Parameters("@ProviderType").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue

    End Function

    ''' <summary>
    ''' Returns an open reader over the domain extensions for one account. The caller must close dr
    ''' as described for AccountBandwidthGet.
    ''' </summary>
    Public Shared Function AccountDomainRegistrationExtsGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                            ByVal AccountId_param As Integer, _
                                            ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountDomainRegistrationExtsGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' The procedure's RETURN value is passed through unchanged, and this method gives it no
    ''' meaning. Whether any row came back can only be learned by reading dr.
    ''' </summary>
    Public Shared Function AccountGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal AccountId_param As Integer, _
                                        ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' Looks an account up by login name. A Nothing name is left out of the call rather than sent
    ''' as NULL.
    ''' </summary>
    Public Shared Function AccountGetByLoginName(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                    ByVal LoginName_param As String, _
                                    ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountGetByLoginName"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@LoginName", SqlDbType.NVarChar).Value = LoginName_param
        cmdToExecute.Parameters("@LoginName").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue

    End Function

    ''' <summary>
    ''' Looks an account up by its name, passed as NVarChar in the same way as in AccountAdd. The
    ''' reader returned in dr is owned and closed by the caller.
    ''' </summary>
    Public Shared Function AccountGetByName(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                    ByVal AccountName_param As String, _
                                    ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountGetByName"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = AccountName_param
        cmdToExecute.Parameters("@AccountName").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' Returns an open reader over the logins of one account. The connection can be reused before
    ''' the caller closes it.
    ''' </summary>
    Public Shared Function AccountLoginsGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal AccountId_param As Integer, _
                                        ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountLoginsGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' None of the message and note methods invalidate a cache, unlike AccountAdd and
    ''' AccountDelete. Cached account data is left as it is.
    ''' </summary>
    Public Shared Function AccountMessageAdd(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal MessageId_param As Integer, _
                                        ByVal AccountId_param As Integer, _
                                        ByVal CreationDate_param As Long, _
                                        ByRef RecordsAffected As Integer) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountMessageAdd"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@MessageId", SqlDbType.Int).Value = MessageId_param
        cmdToExecute.Parameters("@MessageId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmdToExecute.Parameters("@CreationDate").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        RecordsAffected = cmdToExecute.ExecuteNonQuery()

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' The message is identified by the pair MessageId and AccountId. Both values are sent to the
    ''' procedure.
    ''' </summary>
    Public Shared Function AccountMessageDelete(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                            ByVal MessageId_param As Integer, _
                                            ByVal AccountId_param As Integer, _
                                            ByRef RecordsAffected As Integer) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountMessageDelete"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@MessageId", SqlDbType.Int).Value = MessageId_param
        cmdToExecute.Parameters("@MessageId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        RecordsAffected = cmdToExecute.ExecuteNonQuery()

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' SentMessage_param is sent as a Bit, so True arrives as 1 and False as 0.
    ''' </summary>
    Public Shared Function AccountMessageGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                            ByVal MessageId_param As Integer, _
                                            ByVal AccountId_param As Integer, _
                                            ByVal SentMessage_param As Boolean, _
                                            ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountMessageGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@MessageId", SqlDbType.Int).Value = MessageId_param
        cmdToExecute.Parameters("@MessageId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@SentMessage", SqlDbType.Bit).Value = SentMessage_param
        cmdToExecute.Parameters("@SentMessage").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' SentMessages_param is sent as a Bit in the same way as in AccountMessageGet. The connection can
    ''' be reused before the caller closes dr.
    ''' </summary>
    Public Shared Function AccountMessagesGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                            ByVal AccountId_param As Integer, _
                                            ByVal SentMessages_param As Boolean, _
                                            ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountMessagesGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@SentMessages", SqlDbType.Bit).Value = SentMessages_param
        cmdToExecute.Parameters("@SentMessages").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' IsRead_param and LastModifiedDate_param are written together in one call.
    ''' LastModifiedDate_param uses the same 64-bit date encoding as the rest of this class.
    ''' </summary>
    Public Shared Function AccountMessageUpdate(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal MessageId_param As Integer, _
                                        ByVal AccountId_param As Integer, _
                                        ByVal IsRead_param As Boolean, _
                                        ByVal LastModifiedDate_param As Long, _
                                        ByRef RecordsAffected As Integer) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountMessageUpdate"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@MessageId", SqlDbType.Int).Value = MessageId_param
        cmdToExecute.Parameters("@MessageId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@IsRead", SqlDbType.Bit).Value = IsRead_param
        cmdToExecute.Parameters("@IsRead").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmdToExecute.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        RecordsAffected = cmdToExecute.ExecuteNonQuery()

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    Public Shared Function AccountNoteAdd(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal AccountId_param As Integer, _
                                        ByVal NoteBody_param As String, _
                                        ByVal NotificationDate_param As Long, _
                                        ByVal ExpiryDate_param As Long, _
                                        ByVal PageId_param As String, _
                                        ByVal UrlParameters_param As String, _
                                        ByVal CreationDate_param As Long, _
                                        ByRef NoteId_param As Integer, _
                                        ByRef RecordsAffected As Integer) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountNoteAdd"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@NoteBody", SqlDbType.NVarChar).Value = NoteBody_param
        cmdToExecute.Parameters("@NoteBody").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@NotificationDate", SqlDbType.BigInt).Value = NotificationDate_param
        cmdToExecute.Parameters("@NotificationDate").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@ExpiryDate", SqlDbType.BigInt).Value = ExpiryDate_param
        cmdToExecute.Parameters("@ExpiryDate").Direction = ParameterDirection.Input
        ' PageId and UrlParameters are VarChar, not NVarChar. Characters outside the server's code
        ' page for these parameters may be replaced during conversion.
        cmdToExecute.Parameters.Add("@PageId", SqlDbType.VarChar).Value = PageId_param
        cmdToExecute.Parameters("@PageId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@UrlParameters", SqlDbType.VarChar).Value = UrlParameters_param
        cmdToExecute.Parameters("@UrlParameters").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmdToExecute.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' Because the direction is InputOutput, the incoming NoteId_param is sent as well. The
        ' procedure is expected to overwrite it with the new key.
        cmdToExecute.Parameters.Add("@NoteId", SqlDbType.Int).Value = NoteId_param
        cmdToExecute.Parameters("@NoteId").Direction = ParameterDirection.InputOutput
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        RecordsAffected = cmdToExecute.ExecuteNonQuery()

        'Get the output vars (if any) and return value from the stored proc
        NoteId_param = CInt(cmdToExecute.Parameters("@NoteId").Value)
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' The note is identified by NoteId alone, and no account id is sent with this call.
    ''' </summary>
    Public Shared Function AccountNoteDelete(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal NoteId_param As Integer, _
                                        ByRef RecordsAffected As Integer) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountNoteDelete"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@NoteId", SqlDbType.Int).Value = NoteId_param
        cmdToExecute.Parameters("@NoteId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        RecordsAffected = cmdToExecute.ExecuteNonQuery()

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' Returns an open reader over a single note looked up by NoteId. The caller owns dr and must
    ''' close it.
    ''' </summary>
    Public Shared Function AccountNoteGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal NoteId_param As Integer, _
                                        ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountNoteGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@NoteId", SqlDbType.Int).Value = NoteId_param
        cmdToExecute.Parameters("@NoteId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function

    ''' <summary>
    ''' Returns an open reader over the notes of one account filtered by PageId_param. The caller
    ''' owns dr, and this connection can run another command before dr is closed.
    ''' </summary>
    Public Shared Function AccountNotesGet(ByRef Connection As System.Data.SqlClient.SqlConnection, _
                                        ByVal AccountId_param As Integer, _
                                        ByVal PageId_param As String, _
                                        ByRef dr As IDataReader) As Integer

        Dim cmdToExecute As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()

        'Initialise the command object for stored proc execution
        cmdToExecute.Connection = Connection
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT
        cmdToExecute.CommandText = "AccountNotesGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        'Add parameters to command, which will be passed to the stored procedure
        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input
        ' PageId is sent as VarChar, the same type used when the note was added, so stored values
        ' and this filter go through the same conversion.
        cmdToExecute.Parameters.Add("@PageId", SqlDbType.VarChar).Value = PageId_param
        cmdToExecute.Parameters("@PageId").Direction = ParameterDirection.Input
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue

        'Execute the command
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))

        'Get the output vars (if any) and return value from the stored proc
        'Populate the return value to the calling function
        Dim intRtnValue As Integer
        intRtnValue = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        Return intRtnValue
    End Function
End Class
