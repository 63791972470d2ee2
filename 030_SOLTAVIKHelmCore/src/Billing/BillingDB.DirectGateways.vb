' Each function runs the single stored procedure whose name matches the function, on a connection
' the caller supplies and keeps owning. Every function builds a SqlCommand, binds its arguments as
' typed input parameters plus a @return parameter, and executes. It then copies results back
' through ByRef arguments, and clears and disposes the command while leaving the connection open.
' Write procedures report rows touched through RecordsAffected; DirectPaymentGatewayAdd and
' ExtraFeatureCostAdd also hand back a key through an InputOutput parameter. Read procedures pass
' their rows back as the IDataReader that Helm4DB.BufferReader returns. Every function returns the
' procedure's integer return code unchanged, leaving its meaning to callers.
Imports System
Imports System.Data
Imports System.Transactions
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.RegistrarBase
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Language
Imports SOLTAVIK.Helm.Locking
Imports SOLTAVIK.Base
Imports SOLTAVIK.Xml
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Notification
Imports SOLTAVIK.Helm.ReportEngine
Imports Microsoft.VisualBasic

Namespace Billing
	Partial Friend NotInheritable Class BillingDB

#Region " Billing.DirectPaymentGatewayAdd "



		''' <summary>
		''' Sends the caller's current DirectPaymentGatewayId_param in and reads it back, because
		''' the parameter is InputOutput. Whatever the procedure leaves there replaces the caller's
		''' variable: a caller passing 0 whose procedure sets 17 holds 17 after the call.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayAdd(ByRef Connection As SqlConnection, ByVal AccountId_param As Int32, ByVal DisplayName_param As String, ByVal GatewayGuid_param As String, ByVal Enabled_param As Boolean, ByVal PreAuthOnly_param As Boolean, ByVal CreationDate_param As Int64, ByRef DirectPaymentGatewayId_param As Int32, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			' CommandText must equal the stored procedure's name. With
			' CommandType.StoredProcedure, SqlClient calls the procedure by name with the bound
			' parameters instead of running the text as a batch.
			cmd.CommandText = "Billing_DirectPaymentGatewayAdd"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			' Each parameter is added with an explicit SqlDbType, so SqlClient does not infer the
			' type from the .NET value. Parameter names must match the names the procedure
			' declares.
			cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
			cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

			' A VarChar parameter with no Size is sized from the string's length. A Nothing string
			' leaves Value as Nothing, which SqlClient sends as DEFAULT rather than NULL, so the
			' procedure's own default applies, or the call fails if it has none.
			cmd.Parameters.Add("@DisplayName", SqlDbType.VarChar).Value = DisplayName_param
			cmd.Parameters("@DisplayName").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@GatewayGuid", SqlDbType.VarChar).Value = GatewayGuid_param
			cmd.Parameters("@GatewayGuid").Direction = ParameterDirection.Input

			' Booleans map to bit, True to 1 and False to 0; PreAuthOnly below is sent the same
			' way.
			cmd.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
			cmd.Parameters("@Enabled").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PreAuthOnly", SqlDbType.Bit).Value = PreAuthOnly_param
			cmd.Parameters("@PreAuthOnly").Direction = ParameterDirection.Input

			' CreationDate travels as a 64-bit integer exactly as the caller built it; no date
			' conversion happens here.
			cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
			cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

			' InputOutput lets the procedure write the new key back into this parameter after
			' execution.
			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.InputOutput

			' ReturnValue direction makes this parameter receive the integer from the procedure's
			' RETURN statement; the name @return only serves to look it up again after execution.
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


			' ExecuteNonQuery requires Connection to be open. It returns the rows changed by the
			' procedure's INSERT, UPDATE and DELETE statements, or -1 when nothing is counted, for
			' example under SET NOCOUNT ON. If the procedure raises an error, the SqlException
			' propagates and neither ByRef output is assigned.
			RecordsAffected = cmd.ExecuteNonQuery()

			' CType throws InvalidCastException if the procedure leaves this output NULL, because
			' DBNull does not convert to Int32.
			DirectPaymentGatewayId_param = CType(cmd.Parameters("@DirectPaymentGatewayId").Value, Int32)

			' Output and return values are read only after execution, which is when SqlClient
			' fills them for a non-query call.
			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				' Clearing detaches the parameters before the command is disposed. Disposing a
				' SqlCommand does not close Connection, so the caller can run further calls on it.
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewayDelete "

		''' <summary>
		''' Deletes by gateway id alone. RecordsAffected lets the caller tell whether a row matched,
		''' as long as the procedure does not suppress row counts.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayDelete(ByRef Connection As SqlConnection, ByVal DirectPaymentGatewayId_param As Int32, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewayDelete"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewayGet "

		''' <summary>
		''' The row comes back through dr, which stays open after the command is disposed. The
		''' caller owns it and must close it. With CommandBehavior.Default, closing the reader
		''' leaves the connection open.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayGet(ByRef Connection As SqlConnection, ByVal DirectPaymentGatewayId_param As Int32, ByRef dr As IDataReader) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewayGet"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' The raw reader from ExecuteReader goes straight to Helm4DB.BufferReader, and its
			' result becomes dr. If ExecuteReader throws, dr keeps whatever the caller passed in.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			' ret comes from the @return parameter, separate from the rows, so callers get both
			' the data through dr and the procedure's code through the function result.
			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewayPropertiesGet "

		''' <summary>
		''' Reads the property rows of one gateway. dr follows the same ownership as in
		''' Billing_DirectPaymentGatewayGet: the caller closes it, and Connection stays open.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayPropertiesGet(ByRef Connection As SqlConnection, ByVal DirectPaymentGatewayId_param As Int32, ByRef dr As IDataReader) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewayPropertiesGet"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' If ExecuteReader throws, dr is left unassigned and the exception reaches the caller
			' before the command is disposed.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewayPropertyAdd "

		''' <summary>
		''' Returns no key. A property is addressed by the gateway id and PropertyName pair, which
		''' is the same pair the property Get and Delete functions take.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayPropertyAdd(ByRef Connection As SqlConnection, ByVal DirectPaymentGatewayId_param As Int32, ByVal PropertyName_param As String, ByVal Value_param As String, ByVal CreationDate_param As Int64, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewayPropertyAdd"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.Input

			' PropertyName is VarChar, so it is converted to the server's code page on the way.
			cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
			cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

			' Value is NVarChar, so Unicode text reaches the procedure without code-page
			' conversion.
			cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
			cmd.Parameters("@Value").Direction = ParameterDirection.Input

			' CreationDate is supplied by the caller; the procedure receives it as a 64-bit
			' integer and no clock is read here.
			cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
			cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


			' The count reflects only the rows the procedure's statements report.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewayPropertyDelete "

		''' <summary>
		''' Deletes the one property named by PropertyName under the given gateway id, not all
		''' properties of that gateway.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayPropertyDelete(ByRef Connection As SqlConnection, ByVal DirectPaymentGatewayId_param As Int32, ByVal PropertyName_param As String, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewayPropertyDelete"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
			cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' A count of 0 after this call lets the caller see that no property matched the pair,
			' provided the procedure reports counts.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewayPropertyGet "

		''' <summary>
		''' Fetches one property by the same gateway id and PropertyName pair used to add it. The
		''' caller owns dr and must close it.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayPropertyGet(ByRef Connection As SqlConnection, ByVal DirectPaymentGatewayId_param As Int32, ByVal PropertyName_param As String, ByRef dr As IDataReader) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewayPropertyGet"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
			cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' The reader behaves as in the other read functions; dr is set only if the call
			' succeeds.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewayPropertyUpdate "

		''' <summary>
		''' Passes OriginalPropertyName beside PropertyName, so the procedure receives both the name
		''' the caller last saw and the name to write. LastModifiedDate takes the place that
		''' CreationDate has in the add call.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayPropertyUpdate(ByRef Connection As SqlConnection, ByVal DirectPaymentGatewayId_param As Int32, ByVal OriginalPropertyName_param As String, ByVal PropertyName_param As String, ByVal Value_param As String, ByVal LastModifiedDate_param As Int64, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewayPropertyUpdate"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.Input

			' Both name parameters are VarChar, while Value below stays NVarChar, matching the
			' types used by the property add function.
			cmd.Parameters.Add("@OriginalPropertyName", SqlDbType.VarChar).Value = OriginalPropertyName_param
			cmd.Parameters("@OriginalPropertyName").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
			cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
			cmd.Parameters("@Value").Direction = ParameterDirection.Input

			' LastModifiedDate is sent as a 64-bit integer, built by the caller in the same form
			' as CreationDate.
			cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
			cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewaysGet "

		''' <summary>
		''' Lists by AccountId instead of by gateway id; this is the same AccountId that
		''' Billing_DirectPaymentGatewayAdd sends.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewaysGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Int32, ByRef dr As IDataReader) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewaysGet"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
			cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' The caller must close dr when done; disposing the command below does not affect it.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DirectPaymentGatewayUpdate "

		''' <summary>
		''' Takes the same fields as Billing_DirectPaymentGatewayAdd, except that the gateway id is
		''' an Input key rather than InputOutput and LastModifiedDate replaces CreationDate. No key
		''' comes back.
		''' </summary>
		Friend Shared Function Billing_DirectPaymentGatewayUpdate(ByRef Connection As SqlConnection, ByVal DirectPaymentGatewayId_param As Int32, ByVal DisplayName_param As String, ByVal GatewayGuid_param As String, ByVal Enabled_param As Boolean, ByVal PreAuthOnly_param As Boolean, ByVal LastModifiedDate_param As Int64, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DirectPaymentGatewayUpdate"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DirectPaymentGatewayId", SqlDbType.Int).Value = DirectPaymentGatewayId_param
			cmd.Parameters("@DirectPaymentGatewayId").Direction = ParameterDirection.Input

			' DisplayName is NVarChar in this call, so Unicode characters pass without code-page
			' conversion.
			cmd.Parameters.Add("@DisplayName", SqlDbType.NVarChar).Value = DisplayName_param
			cmd.Parameters("@DisplayName").Direction = ParameterDirection.Input

			' GatewayGuid is passed as a VarChar string rather than a uniqueidentifier, so its
			' format is whatever the caller supplies.
			cmd.Parameters.Add("@GatewayGuid", SqlDbType.VarChar).Value = GatewayGuid_param
			cmd.Parameters("@GatewayGuid").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
			cmd.Parameters("@Enabled").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PreAuthOnly", SqlDbType.Bit).Value = PreAuthOnly_param
			cmd.Parameters("@PreAuthOnly").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
			cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


			' RecordsAffected lets the caller see whether the gateway id matched a row, when the
			' procedure reports counts.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DomainRegistrationTransactionDebitAdd "

		''' <summary>
		''' Returns no key. The DebitId and DomainRegistrationId the caller passes are the same pair
		''' that the debit Delete and Get functions take later.
		''' </summary>
		Friend Shared Function Billing_DomainRegistrationTransactionDebitAdd(ByRef Connection As SqlConnection, ByVal DebitId_param As Int32, ByVal DomainRegistrationId_param As Int32, ByVal DomainRegistrationExtId_param As Int32, ByVal DomainRegistrationExtPeriodId_param As Int32, ByVal DomainRegistrationType_param As Int32, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DomainRegistrationTransactionDebitAdd"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
			cmd.Parameters("@DebitId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
			cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
			cmd.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
			cmd.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.Input

			' DomainRegistrationType is sent as a plain Int32; this function gives its values no
			' meaning.
			cmd.Parameters.Add("@DomainRegistrationType", SqlDbType.Int).Value = DomainRegistrationType_param
			cmd.Parameters("@DomainRegistrationType").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


			' A failure in the procedure surfaces as a SqlException, and RecordsAffected keeps the
			' caller's previous value.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DomainRegistrationTransactionDebitDelete "

		''' <summary>
		''' Needs both DebitId and DomainRegistrationId, so one debit row is removed for one
		''' registration rather than every row sharing either id.
		''' </summary>
		Friend Shared Function Billing_DomainRegistrationTransactionDebitDelete(ByRef Connection As SqlConnection, ByVal DebitId_param As Int32, ByVal DomainRegistrationId_param As Int32, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DomainRegistrationTransactionDebitDelete"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
			cmd.Parameters("@DebitId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
			cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' The count lets the caller tell a matched pair from one the procedure did not find,
			' when counts are reported.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DomainRegistrationTransactionDebitGet "

		''' <summary>
		''' Reads the debit for the DebitId and DomainRegistrationId pair as an open reader. The
		''' caller must close it.
		''' </summary>
		Friend Shared Function Billing_DomainRegistrationTransactionDebitGet(ByRef Connection As SqlConnection, ByVal DebitId_param As Int32, ByVal DomainRegistrationId_param As Int32, ByRef dr As IDataReader) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DomainRegistrationTransactionDebitGet"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
			cmd.Parameters("@DebitId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
			cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' dr is the reader returned by Helm4DB.BufferReader and is assigned only if
			' ExecuteReader succeeds.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DomainRegistrationTransactionDebitsGet "

		''' <summary>
		''' Keyed by DomainRegistrationId alone, this is the wider form of
		''' Billing_DomainRegistrationTransactionDebitGet, which also needs DebitId.
		''' </summary>
		Friend Shared Function Billing_DomainRegistrationTransactionDebitsGet(ByRef Connection As SqlConnection, ByVal DomainRegistrationId_param As Int32, ByRef dr As IDataReader) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DomainRegistrationTransactionDebitsGet"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
			cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' The caller must close the returned reader; Connection stays open for further calls.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.DomainRegistrationTransactionDebitUpdate "

		''' <summary>
		''' Sends the DebitId and DomainRegistrationId pair along with the three other values, with
		''' the same parameters and order as the debit add function.
		''' </summary>
		Friend Shared Function Billing_DomainRegistrationTransactionDebitUpdate(ByRef Connection As SqlConnection, ByVal DebitId_param As Int32, ByVal DomainRegistrationId_param As Int32, ByVal DomainRegistrationExtId_param As Int32, ByVal DomainRegistrationExtPeriodId_param As Int32, ByVal DomainRegistrationType_param As Int32, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_DomainRegistrationTransactionDebitUpdate"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
			cmd.Parameters("@DebitId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
			cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
			cmd.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
			cmd.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@DomainRegistrationType", SqlDbType.Int).Value = DomainRegistrationType_param
			cmd.Parameters("@DomainRegistrationType").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


			' A count from this call reflects only what the procedure's UPDATE statements report.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.ExtraFeatureCostAdd "

		''' <summary>
		''' Returns the new cost key through ExtraFeatureCostId_param, in the same InputOutput way
		''' that Billing_DirectPaymentGatewayAdd returns the gateway id. The caller's value goes in
		''' and the procedure's value comes back.
		''' </summary>
		Friend Shared Function Billing_ExtraFeatureCostAdd(ByRef Connection As SqlConnection, ByVal ExtraFeatureId_param As Int32, ByVal Recurrence_param As Int32, ByVal RecurrenceType_param As Byte, ByVal SetupFee_param As Decimal, ByVal RecurringFee_param As Decimal, ByVal IsAvailable_param As Boolean, ByVal AvailableStartDate_param As Int64, ByVal AvailableEndDate_param As Int64, ByVal CreationDate_param As Int64, ByRef ExtraFeatureCostId_param As Int32, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_ExtraFeatureCostAdd"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
			cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
			cmd.Parameters("@Recurrence").Direction = ParameterDirection.Input

			' Byte maps to tinyint, whose range of 0 to 255 matches Byte exactly, so this value
			' cannot overflow on the way.
			cmd.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
			cmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

			' money keeps four decimal places. A Decimal outside the money range makes the call
			' fail with an error instead of being stored.
			cmd.Parameters.Add("@SetupFee", SqlDbType.Money).Value = SetupFee_param
			cmd.Parameters("@SetupFee").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
			cmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input

			' IsAvailable goes as bit beside the two availability bounds; nothing here relates the
			' flag to those dates.
			cmd.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
			cmd.Parameters("@IsAvailable").Direction = ParameterDirection.Input

			' AvailableStartDate and AvailableEndDate pass through as 64-bit integers with no
			' check here that the start comes before the end.
			cmd.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
			cmd.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
			cmd.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
			cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

			' As with the gateway add, whatever value the caller holds is sent in and then
			' replaced by the procedure's result.
			cmd.Parameters.Add("@ExtraFeatureCostId", SqlDbType.Int).Value = ExtraFeatureCostId_param
			cmd.Parameters("@ExtraFeatureCostId").Direction = ParameterDirection.InputOutput

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


			' If execution fails, ExtraFeatureCostId_param keeps the caller's value because the
			' read-back never runs.
			RecordsAffected = cmd.ExecuteNonQuery()

			' Throws InvalidCastException if the procedure leaves the key NULL, because DBNull
			' does not convert to Int32.
			ExtraFeatureCostId_param = CType(cmd.Parameters("@ExtraFeatureCostId").Value, Int32)

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.ExtraFeatureCostDelete "

		''' <summary>
		''' Removes one cost by its own id; the parent ExtraFeatureId is not needed.
		''' </summary>
		Friend Shared Function Billing_ExtraFeatureCostDelete(ByRef Connection As SqlConnection, ByVal ExtraFeatureCostId_param As Int32, ByRef RecordsAffected As Int32) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_ExtraFeatureCostDelete"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@ExtraFeatureCostId", SqlDbType.Int).Value = ExtraFeatureCostId_param
			cmd.Parameters("@ExtraFeatureCostId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.ExtraFeatureCostGet "

		''' <summary>
		''' Reads one cost by ExtraFeatureCostId, the key that Billing_ExtraFeatureCostAdd hands
		''' back. The caller must close dr.
		''' </summary>
		Friend Shared Function Billing_ExtraFeatureCostGet(ByRef Connection As SqlConnection, ByVal ExtraFeatureCostId_param As Int32, ByRef dr As IDataReader) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_ExtraFeatureCostGet"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@ExtraFeatureCostId", SqlDbType.Int).Value = ExtraFeatureCostId_param
			cmd.Parameters("@ExtraFeatureCostId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

#Region " Billing.ExtraFeatureCostsGet "

		''' <summary>
		''' Lists costs by the parent ExtraFeatureId, the same id that Billing_ExtraFeatureCostAdd
		''' takes as input.
		''' </summary>
		Friend Shared Function Billing_ExtraFeatureCostsGet(ByRef Connection As SqlConnection, ByVal ExtraFeatureId_param As Int32, ByRef dr As IDataReader) As Int32
			Dim cmd As New SqlCommand
			cmd.Connection = Connection
			cmd.CommandText = "Billing_ExtraFeatureCostsGet"
			cmd.CommandType = System.Data.CommandType.StoredProcedure

			cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
			cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' The caller owns the returned reader; disposing the command afterwards does not close
			' the reader or the connection.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ret As Int32 = CType(cmd.Parameters("@return").Value, Int32)
			If (Not (cmd Is Nothing)) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If
			Return ret
		End Function

#End Region

	End Class
End Namespace
