' Wraps SQL Server stored procedures for service limits, service methods, method parameters and
' service properties, with one Shared function per procedure of the same name. Every function
' builds a new SqlCommand on the caller's connection, binds each argument as a typed input
' parameter plus a ReturnValue parameter, runs the command and returns the procedure's RETURN code
' as its result. Read functions pass the rows through BufferReader and hand them back in the ByRef
' dr; write functions hand back ExecuteNonQuery's row count in the ByRef RecordsAffected. Each
' function disposes only its own command and never opens, closes or disposes the connection, so
' the caller controls its lifetime and can chain these calls on one open connection.
#Region " Imports Statements "

Imports System.Data
Imports System.Data.SqlClient


Imports SOLTAVIK.Common.ErrorHandler
Imports SOLTAVIK.Common.Utilities
Imports SOLTAVIK.Utility.ConnectionKeeper
Imports System.Security.Principal

#End Region

' ReSharper disable RedundantNameQualifier
Partial Public NotInheritable Class Helm4DB

#Region "Declarations"

#End Region

#Region " Public Methods "

#Region "Service"


	''' <summary>
	''' Runs ServiceLimitGet for one limit name, service id and method name, returning the RETURN
	''' code and giving the rows back in dr. A procedure that ends without an explicit RETURN value
	''' yields 0, so a result of 0 alone does not show that a row exists; read dr for that.
	''' </summary>
	Public Shared Function ServiceLimitGet( _
	ByRef Connection As SqlConnection, _
			ByVal LimitName_param As String, _
			ByVal ServiceId_param As Integer, _
			ByVal MethodName_param As String, _
			ByRef dr As IDataReader _
		) As Integer

		' A new command is created on every call and disposed before returning, so the connection
		' is the only thing calls share.
		Dim dbCmd As New SqlClient.SqlCommand

		' Connection must already be open: ExecuteReader and ExecuteNonQuery throw
		' InvalidOperationException on a closed connection, and nothing here opens it.
		dbCmd.Connection = Connection
		' CommandTimeout is in seconds; when it runs out the execute call throws SqlException,
		' which reaches the caller without passing through the cleanup block.
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceLimitGet"
		' With StoredProcedure the text is taken as a procedure name and the parameters are sent
		' by name, so the order in which they are added does not matter.
		dbCmd.CommandType = CommandType.StoredProcedure

		' No size is given, so SqlClient takes it from the value's length; a Nothing string is
		' treated as not supplied, so the procedure's default is used, or it fails if the
		' parameter has none.
		dbCmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
		dbCmd.Parameters("@LimitName").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
		dbCmd.Parameters("@MethodName").Direction = ParameterDirection.Input
		' For a ReturnValue parameter the name "@return" is only a local key; SqlClient fills it
		' from the procedure's RETURN statement, not from a parameter of that name.
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' The rows are read into memory first, so the RETURN code is set when the call ends and
		' the connection is free again. The caller owns dr and should still close it.
		dr = BufferReader(dbCmd.ExecuteReader(CommandBehavior.Default))

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		' Runs only after a successful execute; if the execute throws, dr keeps whatever value the
		' caller passed in and no return code is produced.
		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		'note：返回DataReader时，因为传入了数据库连接串参数，所以这里不释放数据库连接
		Return returnValue
	End Function

	''' <summary>
	''' Runs ServiceLimitsGet for every limit of one service id; same pattern as ServiceLimitGet,
	''' with only the service id as input.
	''' </summary>
	Public Shared Function ServiceLimitsGet( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceLimitsGet"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' BufferReader must come before the @return read: SqlClient fills ReturnValue parameters
		' only after the reader's results are used up and it is closed, so reading first would see
		' Nothing, which CInt turns into 0 and not into the real code.
		dr = BufferReader(dbCmd.ExecuteReader(CommandBehavior.Default))

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		'note：返回DataReader时，因为传入了数据库连接串参数，所以这里不释放数据库连接
		Return returnValue
	End Function

	''' <summary>
	''' Runs ServiceLimitUpdate and returns two separate results: the RETURN code as the function
	''' value and the affected row count in RecordsAffected. Action_param is forwarded as a plain
	''' Int without any check of its value.
	''' </summary>
	Public Shared Function ServiceLimitUpdate( _
	ByRef Connection As SqlConnection, _
			ByVal LimitName_param As String, _
			ByVal ServiceId_param As Integer, _
			ByVal MethodName_param As String, _
			ByVal Action_param As Integer, _
			ByVal LastModifiedDate_param As Long, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceLimitUpdate"
		dbCmd.CommandType = CommandType.StoredProcedure

		' VarChar sends the text in the database's non-Unicode code page, so characters outside
		' that code page may not survive; compare the NVarChar parameters in ServicePropertyAdd.
		dbCmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
		dbCmd.Parameters("@LimitName").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
		dbCmd.Parameters("@MethodName").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@Action", SqlDbType.Int).Value = Action_param
		dbCmd.Parameters("@Action").Direction = ParameterDirection.Input
		' The Long goes to BigInt unchanged with its full 64-bit range; no date conversion happens
		' here, so caller and procedure must agree on what the number means.
		dbCmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
		dbCmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' ExecuteNonQuery returns the rows touched by INSERT, UPDATE and DELETE statements,
		' including trigger rows, and -1 if the procedure runs with SET NOCOUNT ON. Example: an
		' update of one row with no RETURN statement gives RecordsAffected = 1 and a function
		' result of 0.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodAdd, linking a provider method id to a service id with two flags and a
	''' creation stamp; returns the RETURN code and fills RecordsAffected.
	''' </summary>
	Public Shared Function ServiceMethodAdd( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByVal IsSubDomainsRequired_param As Boolean, _
			ByVal IsDomainAliasesRequired_param As Boolean, _
			ByVal CreationDate_param As Long, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodAdd"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		' A Boolean bound to Bit is sent as 1 for True and 0 for False.
		dbCmd.Parameters.Add("@IsSubDomainsRequired", SqlDbType.Bit).Value = IsSubDomainsRequired_param
		dbCmd.Parameters("@IsSubDomainsRequired").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@IsDomainAliasesRequired", SqlDbType.Bit).Value = IsDomainAliasesRequired_param
		dbCmd.Parameters("@IsDomainAliasesRequired").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
		dbCmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' If the procedure raises an error, for example on a duplicate key, SqlException
		' propagates and RecordsAffected keeps the value the caller passed in.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodDelete for one service id and provider method id pair.
	''' </summary>
	Public Shared Function ServiceMethodDelete( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodDelete"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' A pair that matches no row normally gives RecordsAffected = 0 and no exception, so
		' callers that need a row removed should check this count or the RETURN code.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodGet for one service id and provider method id pair, with rows in dr and
	''' the RETURN code as result.
	''' </summary>
	Public Shared Function ServiceMethodGet( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodGet"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' CommandBehavior.Default is used instead of CloseConnection, so closing dr later leaves
		' Connection open for more calls.
		dr = BufferReader(dbCmd.ExecuteReader(CommandBehavior.Default))

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		'note：返回DataReader时，因为传入了数据库连接串参数，所以这里不释放数据库连接
		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodLimitsGet for a method name within one service; unlike ServiceLimitGet, no
	''' limit name narrows the rows.
	''' </summary>
	Public Shared Function ServiceMethodLimitsGet( _
	ByRef Connection As SqlConnection, _
			ByVal MethodName_param As String, _
			ByVal ServiceId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodLimitsGet"
		dbCmd.CommandType = CommandType.StoredProcedure

		' MethodName is added before ServiceId here, unlike elsewhere; because stored procedure
		' parameters are bound by name, this order has no effect.
		dbCmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
		dbCmd.Parameters("@MethodName").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		dr = BufferReader(dbCmd.ExecuteReader(CommandBehavior.Default))

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		'note：返回DataReader时，因为传入了数据库连接串参数，所以这里不释放数据库连接
		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodParameterAdd, linking a parameter id to a service id and provider method
	''' id triple with a creation stamp.
	''' </summary>
	Public Shared Function ServiceMethodParameterAdd( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByVal ParameterId_param As Integer, _
			ByVal CreationDate_param As Long, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodParameterAdd"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
		dbCmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
		dbCmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' Same result split as the other writers: row count from ExecuteNonQuery, status from the
		' ReturnValue parameter read after it.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodParameterDelete for one service id, provider method id and parameter id
	''' triple; all three must match what ServiceMethodParameterAdd stored.
	''' </summary>
	Public Shared Function ServiceMethodParameterDelete( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByVal ParameterId_param As Integer, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodParameterDelete"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
		dbCmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' 0 rows affected here means no row matched the triple; -1 means the procedure suppressed
		' its row counts.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodParameterGet for one triple, with rows in dr and the RETURN code as
	''' result.
	''' </summary>
	Public Shared Function ServiceMethodParameterGet( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByVal ParameterId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodParameterGet"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
		dbCmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' dr is replaced, not appended to; any reader the caller passed in through dr is
		' overwritten without being closed here.
		dr = BufferReader(dbCmd.ExecuteReader(CommandBehavior.Default))

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		'note：返回DataReader时，因为传入了数据库连接串参数，所以这里不释放数据库连接
		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodParametersGet for every parameter under one service id and provider method
	''' id pair.
	''' </summary>
	Public Shared Function ServiceMethodParametersGet( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodParametersGet"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' Returns the RETURN code read after buffering; an empty result set still gives a readable
		' dr with no rows, not Nothing, as long as BufferReader returns a reader for it.
		dr = BufferReader(dbCmd.ExecuteReader(CommandBehavior.Default))

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		'note：返回DataReader时，因为传入了数据库连接串参数，所以这里不释放数据库连接
		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodParameterUpdate; apart from the three key ids, the only value sent is
	''' LastModifiedDate.
	''' </summary>
	Public Shared Function ServiceMethodParameterUpdate( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByVal ParameterId_param As Integer, _
			ByVal LastModifiedDate_param As Long, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodParameterUpdate"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
		dbCmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
		dbCmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' An update matching no triple gives RecordsAffected = 0 and no exception, unless the
		' procedure raises one.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodsGet for every method of one service id, with rows in dr and the RETURN
	''' code as result.
	''' </summary>
	Public Shared Function ServiceMethodsGet( _
	   ByRef Connection As SqlConnection, _
	   ByVal ServiceId_param As Integer, _
	   ByRef dr As IDataReader _
		) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodsGet"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' Same ordering as the other readers: buffer first, then read @return, then dispose the
		' command.
		dr = BufferReader(dbCmd.ExecuteReader(CommandBehavior.Default))

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		'note：返回DataReader时，因为传入了数据库连接串参数，所以这里不释放数据库连接
		Return returnValue

	End Function

	''' <summary>
	''' Runs ServiceMethodUpdate with the same inputs as ServiceMethodAdd, except that
	''' LastModifiedDate is sent in place of CreationDate.
	''' </summary>
	Public Shared Function ServiceMethodUpdate( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByVal ProviderMethodId_param As Integer, _
			ByVal IsSubDomainsRequired_param As Boolean, _
			ByVal IsDomainAliasesRequired_param As Boolean, _
			ByVal LastModifiedDate_param As Long, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServiceMethodUpdate"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		dbCmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@IsSubDomainsRequired", SqlDbType.Bit).Value = IsSubDomainsRequired_param
		dbCmd.Parameters("@IsSubDomainsRequired").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@IsDomainAliasesRequired", SqlDbType.Bit).Value = IsDomainAliasesRequired_param
		dbCmd.Parameters("@IsDomainAliasesRequired").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
		dbCmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' RecordsAffected and the RETURN code are independent: a procedure can update one row and
		' still RETURN a non-zero code, and both reach the caller.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServicePropertiesDelete for every property of one service id, so RecordsAffected can be
	''' greater than 1; for example, a service with 3 properties and counting on gives 3.
	''' </summary>
	Public Shared Function ServicePropertiesDelete( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServicePropertiesDelete"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' The delete is committed or not by the procedure and any transaction already on the
		' connection; no SqlTransaction is attached to this command.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServicePropertiesGet for every property of one service id, with rows in dr and the
	''' RETURN code as result.
	''' </summary>
	Public Shared Function ServicePropertiesGet( _
	ByRef Connection As SqlConnection, _
			ByVal ServiceId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServicePropertiesGet"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' Because the rows are buffered and the command is disposed right after, dr stays readable
		' once this function returns.
		dr = BufferReader(dbCmd.ExecuteReader(CommandBehavior.Default))

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		'note：返回DataReader时，因为传入了数据库连接串参数，所以这里不释放数据库连接
		Return returnValue

	End Function

	''' <summary>
	''' Runs ServicePropertyAdd with fifteen input values describing one property of a service,
	''' returning the RETURN code and filling RecordsAffected.
	''' </summary>
	Public Shared Function ServicePropertyAdd( _
	ByRef Connection As SqlConnection, _
			ByVal PropertyName_param As String, _
			ByVal ServiceId_param As Integer, _
			ByVal FriendlyName_param As String, _
			ByVal PropertyType_param As String, _
			ByVal IsPublic_param As Boolean, _
			ByVal RegularExpression_param As String, _
			ByVal MinValue_param As Integer, _
			ByVal MaxValue_param As Integer, _
			ByVal SortOrder_param As Integer, _
			ByVal PropertyValue_param As String, _
			ByVal PossibleValues_param As String, _
			ByVal IsRequired_param As Boolean, _
			ByVal AllowTagText_param As Boolean, _
			ByVal PermittedTags_param As String, _
			ByVal CreationDate_param As Long, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServicePropertyAdd"
		dbCmd.CommandType = CommandType.StoredProcedure

		' PropertyName, FriendlyName and PropertyValue use NVarChar and keep Unicode text;
		' PropertyType, RegularExpression, PossibleValues and PermittedTags use VarChar and go
		' through the non-Unicode code page.
		dbCmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
		dbCmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
		dbCmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@PropertyType", SqlDbType.VarChar).Value = PropertyType_param
		dbCmd.Parameters("@PropertyType").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@IsPublic", SqlDbType.Bit).Value = IsPublic_param
		dbCmd.Parameters("@IsPublic").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@RegularExpression", SqlDbType.VarChar).Value = RegularExpression_param
		dbCmd.Parameters("@RegularExpression").Direction = ParameterDirection.Input
		' MinValue and MaxValue are forwarded without being compared, so MinValue 10 with MaxValue
		' 5 reaches the procedure as given.
		dbCmd.Parameters.Add("@MinValue", SqlDbType.Int).Value = MinValue_param
		dbCmd.Parameters("@MinValue").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@MaxValue", SqlDbType.Int).Value = MaxValue_param
		dbCmd.Parameters("@MaxValue").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@SortOrder", SqlDbType.Int).Value = SortOrder_param
		dbCmd.Parameters("@SortOrder").Direction = ParameterDirection.Input
		' A Nothing string in any of these parameters makes SqlClient omit it, so the procedure's
		' default applies or the call fails; String.Empty is sent as an empty value instead.
		dbCmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
		dbCmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@PossibleValues", SqlDbType.VarChar).Value = PossibleValues_param
		dbCmd.Parameters("@PossibleValues").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@IsRequired", SqlDbType.Bit).Value = IsRequired_param
		dbCmd.Parameters("@IsRequired").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@AllowTagText", SqlDbType.Bit).Value = AllowTagText_param
		dbCmd.Parameters("@AllowTagText").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@PermittedTags", SqlDbType.VarChar).Value = PermittedTags_param
		dbCmd.Parameters("@PermittedTags").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
		dbCmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' A single property insert with counting on normally gives RecordsAffected = 1; a
		' procedure error propagates as SqlException before the return code is read.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Runs ServicePropertyDelete for one property name within one service id; the name is NVarChar
	''' to match how ServicePropertyAdd stores it.
	''' </summary>
	Public Shared Function ServicePropertyDelete( _
	ByRef Connection As SqlConnection, _
			ByVal PropertyName_param As String, _
			ByVal ServiceId_param As Integer, _
			ByRef RecordsAffected As Integer _
			) As Integer

		Dim dbCmd As New SqlClient.SqlCommand

		dbCmd.Connection = Connection
		dbCmd.CommandTimeout = COMMAND_TIMEOUT
		dbCmd.CommandText = "ServicePropertyDelete"
		dbCmd.CommandType = CommandType.StoredProcedure

		dbCmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
		dbCmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
		dbCmd.Parameters("@ServiceId").Direction = ParameterDirection.Input
		dbCmd.Parameters.Add("@return", SqlDbType.Int)
		dbCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

		' 0 here means no property with that name existed for the service; matching depends on the
		' database collation, for example on whether case is ignored.
		RecordsAffected = dbCmd.ExecuteNonQuery()

		' Get the Return Value to function 
		Dim returnValue As Integer = CInt(dbCmd.Parameters("@return").Value)

		If Not dbCmd Is Nothing Then
			dbCmd.Parameters.Clear()
			dbCmd.Dispose()
		End If

		' Gives the caller the procedure's RETURN code; the row count has already been handed back
		' through RecordsAffected.
		Return returnValue

	End Function

#End Region

#End Region ' Public Methods

End Class
