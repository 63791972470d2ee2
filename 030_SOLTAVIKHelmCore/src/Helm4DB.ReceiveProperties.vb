' Wraps SQL Server stored procedures covering providers, provider methods and their parameters,
' per-plugin and per-account receive properties, and registrars and their properties. Each shared
' function calls the procedure of the same name on the caller's connection, binds typed
' parameters, runs the call, and returns the procedure's RETURN value as an Integer. Write calls
' report the row count through ByRef RecordsAffected. Read calls pass the ExecuteReader result
' through BufferReader and hand it back through ByRef dr. Nothing here opens, closes or enlists
' the connection in a transaction, so the caller owns the connection's lifetime and any
' transaction around a sequence of calls.
Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

	''' <summary>
	''' Sends every column of one provider-method parameter to ProviderMethodParameterUpdate. The
	''' Integer result is the procedure's RETURN code, not a row count, so callers need to check
	''' RecordsAffected separately to see whether a row matched ParameterId.
	''' </summary>
	Public Shared Function ProviderMethodParameterUpdate(ByRef Connection As SqlConnection, ByVal ParameterId_param As Integer, ByVal FriendlyName_param As String, ByVal ParameterType_param As String, ByVal ReferenceGuid_param As System.Guid, ByVal RegularExpression_param As String, ByVal MinimumValue_param As Integer, ByVal MaximumValue_param As Integer, ByVal DefaultValue_param As String, ByVal PossibleValues_param As String, ByVal IsRequired_param As Boolean, ByVal AllowTagText_param As Boolean, ByVal PermittedTags_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		' COMMAND_TIMEOUT is the class-level value used by every method in this class, so changing
		' it changes the timeout of all these calls together.
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ProviderMethodParameterUpdate"
		' With StoredProcedure, CommandText holds only the procedure name, and SqlClient binds the
		' parameters below by name. Each "@Name" string must match the procedure's declaration
		' exactly, or SQL Server rejects the call.
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
		cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
		' No Size is given, so SqlClient infers the length from the string passed in. As VarChar,
		' the text is converted to the server's code page, so characters outside it may not
		' round-trip; a Nothing string is sent as no value, which leaves the procedure's own
		' default to apply or makes the call fail if it has none.
		cmd.Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
		cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@ParameterType", SqlDbType.VarChar).Value = ParameterType_param
		cmd.Parameters("@ParameterType").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@ReferenceGuid", SqlDbType.UniqueIdentifier).Value = ReferenceGuid_param
		cmd.Parameters("@ReferenceGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@RegularExpression", SqlDbType.VarChar).Value = RegularExpression_param
		cmd.Parameters("@RegularExpression").Direction = ParameterDirection.Input
		' MinimumValue and MaximumValue go through unchanged, and nothing here checks that the
		' minimum is at most the maximum. A caller passing 10 and 5 gets exactly 10 and 5 in the
		' procedure.
		cmd.Parameters.Add("@MinimumValue", SqlDbType.Int).Value = MinimumValue_param
		cmd.Parameters("@MinimumValue").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@MaximumValue", SqlDbType.Int).Value = MaximumValue_param
		cmd.Parameters("@MaximumValue").Direction = ParameterDirection.Input
		' DefaultValue is the only NVarChar text here, so it keeps Unicode characters that the
		' VarChar parameters around it would convert.
		cmd.Parameters.Add("@DefaultValue", SqlDbType.NVarChar).Value = DefaultValue_param
		cmd.Parameters("@DefaultValue").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@PossibleValues", SqlDbType.VarChar).Value = PossibleValues_param
		cmd.Parameters("@PossibleValues").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@IsRequired", SqlDbType.Bit).Value = IsRequired_param
		cmd.Parameters("@IsRequired").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AllowTagText", SqlDbType.Bit).Value = AllowTagText_param
		cmd.Parameters("@AllowTagText").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@PermittedTags", SqlDbType.VarChar).Value = PermittedTags_param
		cmd.Parameters("@PermittedTags").Direction = ParameterDirection.Input
		' The Long goes into a BigInt as the same 64-bit number. No date conversion happens on
		' this side, so the caller and the procedure must agree on what the number counts.
		cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
		cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
		' A ReturnValue parameter receives the integer from the procedure's RETURN statement. A
		' procedure that ends without RETURN yields 0.
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' ExecuteNonQuery returns the number of rows changed by the procedure's INSERT, UPDATE and
		' DELETE statements. It returns -1 when none ran or when the procedure uses SET NOCOUNT
		' ON, so -1 does not by itself mean failure.
		RecordsAffected = cmd.ExecuteNonQuery
		' After ExecuteNonQuery the return parameter is already filled, so it can be read here.
		' CInt would throw InvalidCastException if the value were DBNull.
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			' Clear detaches each SqlParameter from this command's collection before the command
			' is disposed. A SqlParameter can belong to only one collection at a time.
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Calls ProviderMethodsGet for one provider and hands the open reader to the caller, who must
	''' close it. CommandBehavior.Default leaves the connection open after the reader closes.
	''' </summary>
	Public Shared Function ProviderMethodsGet(ByRef Connection As SqlConnection, ByVal ProviderGuid_param As System.Guid, ByRef dr As IDataReader) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ProviderMethodsGet"
		cmd.CommandType = CommandType.StoredProcedure

		' The Guid is sent as a uniqueidentifier unchanged. Because System.Guid is a value type,
		' this argument can never be Nothing.
		cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
		cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' The SqlDataReader from ExecuteReader goes straight into BufferReader, and dr receives
		' whatever BufferReader returns. The command is disposed before this method returns, so
		' any reading the caller does relies on that returned object, not on cmd.
		dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
		' With SqlClient, return and output values are filled in only after the data reader has
		' been read to the end and closed. The Results value read here therefore depends on what
		' BufferReader has done with the reader by this point.
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Updates one provider method row identified by ProviderMethodId, setting its friendly name,
	''' read-only flag and modification number. Rows matched come back through RecordsAffected, and
	''' the procedure's RETURN code is the function result.
	''' </summary>
	Public Shared Function ProviderMethodUpdate(ByRef Connection As SqlConnection, ByVal ProviderMethodId_param As Integer, ByVal FriendlyName_param As String, ByVal IsReadOnly_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ProviderMethodUpdate"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
		cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
		cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
		' A Boolean bound as Bit arrives in SQL Server as 1 for True and 0 for False.
		cmd.Parameters.Add("@IsReadOnly", SqlDbType.Bit).Value = IsReadOnly_param
		cmd.Parameters("@IsReadOnly").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
		cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' A RecordsAffected of 0 with NOCOUNT off means the procedure's statements matched no row
		' for that ProviderMethodId. No error is raised here in that case.
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Calls ProviderTypeGet with both codes and hands the open reader to the caller. The caller
	''' must close it.
	''' </summary>
	Public Shared Function ProviderTypeGet(ByRef Connection As SqlConnection, ByVal OnlineServiceTypeCode_param As Integer, ByVal ProviderTypeCode_param As Integer, ByRef dr As IDataReader) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ProviderTypeGet"
		cmd.CommandType = CommandType.StoredProcedure

		' Both codes are plain Integers with no range check. Whatever the caller passes, including
		' 0 or a negative number, reaches the procedure as is.
		cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
		cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
		cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' This call follows the same reader pattern as ProviderMethodsGet. BufferReader receives
		' the live reader, and the connection is left open afterward.
		dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Looks up provider type rows by a provider's Guid instead of by the two codes that
	''' ProviderTypeGet takes. The rows come back through dr, and the procedure's RETURN code is the
	''' result, which is read straight after BufferReader returns.
	''' </summary>
	Public Shared Function ProviderTypeGetByGuid(ByRef Connection As SqlConnection, ByVal ProviderGuid_param As System.Guid, ByRef dr As IDataReader) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ProviderTypeGetByGuid"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
		cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Sends a full provider record, keyed by ProviderGuid, to ProviderUpdate. This includes both
	''' type codes, its names, whether an IP is required, a version string and the modification
	''' number.
	''' </summary>
	Public Shared Function ProviderUpdate(ByRef Connection As SqlConnection, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByVal Name_param As String, ByVal FriendlyName_param As String, ByVal IsIpRequired_param As Boolean, ByVal ProviderVersion_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ProviderUpdate"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
		cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
		cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
		cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
		' Name and FriendlyName are NVarChar here, but FriendlyName is VarChar in the two
		' method-level updates above. The same kind of text is therefore converted differently
		' depending on which procedure receives it.
		cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
		cmd.Parameters("@Name").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
		cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@IsIpRequired", SqlDbType.Bit).Value = IsIpRequired_param
		cmd.Parameters("@IsIpRequired").Direction = ParameterDirection.Input
		' ProviderVersion is passed as free text. Nothing here parses or checks its format before
		' the procedure sees it.
		cmd.Parameters.Add("@ProviderVersion", SqlDbType.VarChar).Value = ProviderVersion_param
		cmd.Parameters("@ProviderVersion").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
		cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' As in the other write calls, RecordsAffected and the Integer result are independent. The
		' first counts rows, and the second is whatever the procedure RETURNs.
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Takes only the plugin Guid and the account id, with no property name, unlike
	''' ReceivePropertyDelete. Only these two key values are sent to ReceivePropertiesDelete.
	''' </summary>
	Public Shared Function ReceivePropertiesDelete(ByRef Connection As SqlConnection, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ReceivePropertiesDelete"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
		cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
		cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' When several rows are removed and NOCOUNT is off, RecordsAffected holds their total. For
		' example, three deleted rows give 3, regardless of the RETURN code.
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Reads the receive properties for one plugin Guid and account pair. It uses the same two keys
	''' as ReceivePropertiesDelete, so a read before the delete and a read after it cover the same
	''' pair of values.
	''' </summary>
	Public Shared Function ReceivePropertiesGet(ByRef Connection As SqlConnection, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ReceivePropertiesGet"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
		cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
		cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' The reader passes through BufferReader, and the caller must close it. Output values
		' depend on the reader being consumed, as in ProviderMethodsGet.
		dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Inserts one property value under the name, plugin Guid and account triple, which are the
	''' same three key arguments that ReceivePropertyGet, ReceivePropertyUpdate and
	''' ReceivePropertyDelete take. A new row gets CreationDate, while the update path passes
	''' LastModifiedDate instead.
	''' </summary>
	Public Shared Function ReceivePropertyAdd(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByVal Value_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ReceivePropertyAdd"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
		cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
		cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
		cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
		' Property values are sent as NVarChar while property names are VarChar, so Unicode is
		' kept in the value but not in the name.
		cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
		cmd.Parameters("@Value").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
		cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Removes a single named property for one plugin Guid and account. RecordsAffected shows
	''' whether such a row was found, with 0 meaning none (or -1 under NOCOUNT).
	''' </summary>
	Public Shared Function ReceivePropertyDelete(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ReceivePropertyDelete"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
		cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
		cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
		cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Fetches one named property for a plugin Guid and account. If nothing matches, the caller
	''' gets a reader with no rows, not an error from this method.
	''' </summary>
	Public Shared Function ReceivePropertyGet(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ReceivePropertyGet"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
		cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
		cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
		cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' As with the other readers, the caller must close dr, and the connection stays open until
		' the caller closes it.
		dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Changes the value of an existing named property. If no row matches, the procedure's
	''' statements affect nothing, which shows up in RecordsAffected and not as an exception here.
	''' </summary>
	Public Shared Function ReceivePropertyUpdate(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal PluginGuid_param As System.Guid, ByVal AccountId_param As Integer, ByVal Value_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "ReceivePropertyUpdate"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
		cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
		cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
		cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
		cmd.Parameters("@Value").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
		cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Creates a registrar row for an account, with three Boolean flags and a creation number, and
	''' returns the new id through ByRef RegistrarId_param. The function result is still the
	''' procedure's RETURN code, separate from that id.
	''' </summary>
	Public Shared Function RegistrarAdd(ByRef Connection As SqlConnection, ByVal RegistrarGUID_param As System.Guid, ByVal AccountId_param As Integer, ByVal Enabled_param As Boolean, ByVal AutoPay_param As Boolean, ByVal AutoProcess_param As Boolean, ByVal CreationDate_param As Long, ByRef RegistrarId_param As Integer, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "RegistrarAdd"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@RegistrarGUID", SqlDbType.UniqueIdentifier).Value = RegistrarGUID_param
		cmd.Parameters("@RegistrarGUID").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
		cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
		cmd.Parameters("@Enabled").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AutoPay", SqlDbType.Bit).Value = AutoPay_param
		cmd.Parameters("@AutoPay").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@AutoProcess", SqlDbType.Bit).Value = AutoProcess_param
		cmd.Parameters("@AutoProcess").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
		cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
		' InputOutput sends the caller's current RegistrarId_param value in and receives the
		' procedure's value back. Whatever the caller passes in, for example 0, is overwritten by
		' the line after ExecuteNonQuery.
		cmd.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
		cmd.Parameters("@RegistrarId").Direction = ParameterDirection.InputOutput
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		RecordsAffected = cmd.ExecuteNonQuery
		' If the procedure sets @RegistrarId to 42, RegistrarId_param becomes 42 for the caller.
		' If the procedure leaves it NULL, CInt throws InvalidCastException and the method exits
		' before returning.
		RegistrarId_param = CInt(cmd.Parameters("@RegistrarId").Value)
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Deletes by RegistrarId alone. The same id is the one that RegistrarAdd writes back and that
	''' RegistrarGet and RegistrarPropertiesGet take.
	''' </summary>
	Public Shared Function RegistrarDelete(ByRef Connection As SqlConnection, ByVal RegistrarId_param As Integer, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "RegistrarDelete"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
		cmd.Parameters("@RegistrarId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Reads one registrar by id into dr through BufferReader. The RETURN code is read afterward,
	''' subject to the same reader-consumption rule as the other read calls.
	''' </summary>
	Public Shared Function RegistrarGet(ByRef Connection As SqlConnection, ByVal RegistrarId_param As Integer, ByRef dr As IDataReader) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "RegistrarGet"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
		cmd.Parameters("@RegistrarId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Reads the property rows for one registrar id. These are the rows that RegistrarPropertyAdd
	''' and RegistrarPropertyDelete write and remove by name and id.
	''' </summary>
	Public Shared Function RegistrarPropertiesGet(ByRef Connection As SqlConnection, ByVal RegistrarId_param As Integer, ByRef dr As IDataReader) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "RegistrarPropertiesGet"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
		cmd.Parameters("@RegistrarId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Adds a named property value to a registrar. No matching update call exists in this class, so
	''' a changed value has to go through RegistrarPropertyDelete followed by another add.
	''' </summary>
	Public Shared Function RegistrarPropertyAdd(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal RegistrarId_param As Integer, ByVal PropertyValue_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "RegistrarPropertyAdd"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
		cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
		cmd.Parameters("@RegistrarId").Direction = ParameterDirection.Input
		' PropertyValue is NVarChar and PropertyName is VarChar, the same split used for receive
		' properties.
		cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
		cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
		cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

	''' <summary>
	''' Removes one named property from a registrar. The result is the procedure's RETURN code, and
	''' the row count comes back through RecordsAffected.
	''' </summary>
	Public Shared Function RegistrarPropertyDelete(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal RegistrarId_param As Integer, ByRef RecordsAffected As Integer) As Integer

		Dim cmd As New SqlCommand
		cmd.Connection = Connection
		cmd.CommandTimeout = COMMAND_TIMEOUT
		cmd.CommandText = "RegistrarPropertyDelete"
		cmd.CommandType = CommandType.StoredProcedure

		cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
		cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
		cmd.Parameters("@RegistrarId").Direction = ParameterDirection.Input
		cmd.Parameters.Add("@return", SqlDbType.Int)
		cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
		' A RecordsAffected of 0 here means no property with that name existed for the registrar,
		' assuming NOCOUNT is off.
		RecordsAffected = cmd.ExecuteNonQuery
		Dim Results As Integer = CInt(cmd.Parameters("@return").Value)
		If cmd IsNot Nothing Then
			cmd.Parameters.Clear()
			cmd.Dispose()
		End If
		Return Results
	End Function

End Class
