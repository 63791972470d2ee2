' Calls SQL Server stored procedures for credit cards, deferred payments and deferred payment
' statuses, with one shared function per procedure, each running on an open connection that the
' caller supplies. Every function builds a new SqlCommand on that connection and names the
' procedure. It binds each argument as a typed parameter, adds a return-value parameter and
' executes the command. It then copies any output back through ByRef arguments, clears and
' disposes the command, and returns the procedure's integer RETURN value unchanged. Add, Delete
' and Update functions report ExecuteNonQuery's row count through RecordsAffected, and Get
' functions hand their rows back through dr. The connection is never opened or closed here, so the
' caller must open it before any call and close it afterwards.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes


Namespace Billing
	Partial Friend NotInheritable Class BillingDB


#Region "Credit Methods"


		''' <summary>
		''' Inserts a card through Billing_CreditCardAdd. Connection is taken ByRef but is only
		''' assigned to the command, never replaced. CreditCardId_param is sent in and then
		''' overwritten with the procedure's output value. The function result is the procedure's
		''' RETURN value, whose meaning this code leaves to the caller.
		''' </summary>
		Friend Shared Function Billing_CreditCardAdd(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal AccountId_param As Integer, _
																									ByVal CardTypeName_param As String, _
																									ByVal FriendlyName_param As String, _
																									ByVal CardNumber_param As String, _
																									ByVal CardNumberPrefix_param As String, _
																									ByVal CardNumberSuffix_param As String, _
																									ByVal CardHolderName_param As String, _
																									ByVal HolderAddressLine1_param As String, _
																									ByVal HolderAddressLine2_param As String, _
																									ByVal HolderAddressLine3_param As String, _
																									ByVal HolderTown_param As String, _
																									ByVal HolderPostcode_param As String, _
																									ByVal HolderCounty_param As String, _
																									ByVal HolderCountyCode_param As String, _
																									ByVal HolderCountryCode_param As String, _
																									ByVal StartMonth_param As Short, _
																									ByVal StartYear_param As Short, _
																									ByVal ExpiryMonth_param As Short, _
																									ByVal ExpiryYear_param As Short, _
																									ByVal IssueNumber_param As Short, _
																									ByVal IsDefault_param As Boolean, _
																									ByVal ErrorCount_param As Byte, _
																									ByVal CreationDate_param As Long, _
																									ByRef CreditCardId_param As Integer, _
																									ByRef RecordsAffected As Integer) As Integer

			' A new command per call means parameters from one call never carry into the next. No
			' Try block surrounds the steps below, so an exception during execution reaches the
			' caller directly and the clear-and-dispose steps at the end do not run.
			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_CreditCardAdd"
			' With StoredProcedure, SqlClient binds parameters to the procedure by name. The order
			' of the Add calls below therefore does not matter, but every name must be one the
			' procedure declares.
			cmd.CommandType = CommandType.StoredProcedure

			'AccountId - int
			cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
			' Parameters.Add returns the new parameter, so its Value is set in the same statement.
			' Input is already the default direction, and the explicit setting is repeated for
			' every input parameter below.
			cmd.Parameters.Item("@AccountId").Direction = ParameterDirection.Input

			'CardTypeName - varchar(50)
			cmd.Parameters.Add("@CardTypeName", SqlDbType.VarChar).Value = CardTypeName_param
			' No Size is given, so SqlClient sizes string parameters from the value's length. The
			' widths noted in these comments, such as 50 here, are not checked on the client side.
			cmd.Parameters.Item("@CardTypeName").Direction = ParameterDirection.Input

			'FriendlyName - nvarchar(100)
			cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
			' VarChar text is converted to the server's code page, while NVarChar keeps Unicode.
			' Characters that the code page lacks therefore survive only in NVarChar fields such
			' as this one.
			cmd.Parameters.Item("@FriendlyName").Direction = ParameterDirection.Input

			'CardNumber - nvarchar(100)
			cmd.Parameters.Add("@CardNumber", SqlDbType.NVarChar).Value = CardNumber_param
			' A Nothing string leaves Value null, which SqlClient treats as a parameter that was
			' not supplied rather than as SQL NULL. The procedure then uses its declared default
			' or fails with a missing-parameter error. This applies to every string argument in
			' this file.
			cmd.Parameters.Item("@CardNumber").Direction = ParameterDirection.Input

			'CardNumberPrefix - char(6)
			cmd.Parameters.Add("@CardNumberPrefix", SqlDbType.Char).Value = CardNumberPrefix_param
			' Prefix and suffix are sent as separate arguments, and nothing here checks that they
			' match CardNumber_param. As char(6), a shorter value is padded with spaces on the
			' server, so "41" becomes "41" followed by four spaces.
			cmd.Parameters.Item("@CardNumberPrefix").Direction = ParameterDirection.Input

			'CardNumberSuffix - char(4)
			cmd.Parameters.Add("@CardNumberSuffix", SqlDbType.Char).Value = CardNumberSuffix_param
			' The same fixed-width rule applies here, with a width of four.
			cmd.Parameters.Item("@CardNumberSuffix").Direction = ParameterDirection.Input

			'CardHolderName - varchar(200)
			cmd.Parameters.Add("@CardHolderName", SqlDbType.VarChar).Value = CardHolderName_param
			' The holder name is VarChar, unlike the NVarChar address lines, so the code page
			' conversion described above applies to it.
			cmd.Parameters.Item("@CardHolderName").Direction = ParameterDirection.Input

			'HolderAddressLine1 - nvarchar(200)
			cmd.Parameters.Add("@HolderAddressLine1", SqlDbType.NVarChar).Value = HolderAddressLine1_param
			cmd.Parameters.Item("@HolderAddressLine1").Direction = ParameterDirection.Input

			'HolderAddressLine2 - nvarchar(200)
			cmd.Parameters.Add("@HolderAddressLine2", SqlDbType.NVarChar).Value = HolderAddressLine2_param
			cmd.Parameters.Item("@HolderAddressLine2").Direction = ParameterDirection.Input

			'HolderAddressLine3 - nvarchar(200)
			cmd.Parameters.Add("@HolderAddressLine3", SqlDbType.NVarChar).Value = HolderAddressLine3_param
			cmd.Parameters.Item("@HolderAddressLine3").Direction = ParameterDirection.Input

			'HolderTown - nvarchar(200)
			cmd.Parameters.Add("@HolderTown", SqlDbType.NVarChar).Value = HolderTown_param
			cmd.Parameters.Item("@HolderTown").Direction = ParameterDirection.Input

			'HolderPostcode - varchar(50)
			cmd.Parameters.Add("@HolderPostcode", SqlDbType.VarChar).Value = HolderPostcode_param
			cmd.Parameters.Item("@HolderPostcode").Direction = ParameterDirection.Input

			'HolderCounty - varchar(200)
			cmd.Parameters.Add("@HolderCounty", SqlDbType.VarChar).Value = HolderCounty_param
			' County is VarChar, while town and address lines are NVarChar, so the fields differ
			' in which characters they keep.
			cmd.Parameters.Item("@HolderCounty").Direction = ParameterDirection.Input

			'HolderCountyCode - varchar(5)
			cmd.Parameters.Add("@HolderCountyCode", SqlDbType.VarChar).Value = HolderCountyCode_param
			cmd.Parameters.Item("@HolderCountyCode").Direction = ParameterDirection.Input

			'HolderCountryCode - char(3)
			cmd.Parameters.Add("@HolderCountryCode", SqlDbType.Char).Value = HolderCountryCode_param
			' Country code is char(3), so a shorter code is padded with spaces to three
			' characters.
			cmd.Parameters.Item("@HolderCountryCode").Direction = ParameterDirection.Input

			'StartMonth - smallint
			cmd.Parameters.Add("@StartMonth", SqlDbType.SmallInt).Value = StartMonth_param
			' Short maps exactly onto smallint, so any Short value fits. Nothing here checks that
			' a month lies between 1 and 12 or that the start date comes before expiry.
			cmd.Parameters.Item("@StartMonth").Direction = ParameterDirection.Input

			'StartYear - smallint
			cmd.Parameters.Add("@StartYear", SqlDbType.SmallInt).Value = StartYear_param
			cmd.Parameters.Item("@StartYear").Direction = ParameterDirection.Input

			'ExpiryMonth - smallint
			cmd.Parameters.Add("@ExpiryMonth", SqlDbType.SmallInt).Value = ExpiryMonth_param
			cmd.Parameters.Item("@ExpiryMonth").Direction = ParameterDirection.Input

			'ExpiryYear - smallint
			cmd.Parameters.Add("@ExpiryYear", SqlDbType.SmallInt).Value = ExpiryYear_param
			cmd.Parameters.Item("@ExpiryYear").Direction = ParameterDirection.Input

			'IssueNumber - smallint
			cmd.Parameters.Add("@IssueNumber", SqlDbType.SmallInt).Value = IssueNumber_param
			' IssueNumber is a value type, so some number is always sent; this function cannot
			' pass SQL NULL for it.
			cmd.Parameters.Item("@IssueNumber").Direction = ParameterDirection.Input

			'IsDefault - bit
			cmd.Parameters.Add("@IsDefault", SqlDbType.Bit).Value = IsDefault_param
			' Boolean True is sent as bit 1 and False as 0.
			cmd.Parameters.Item("@IsDefault").Direction = ParameterDirection.Input

			'ErrorCount - tinyint
			cmd.Parameters.Add("@ErrorCount", SqlDbType.TinyInt).Value = ErrorCount_param
			' Byte maps onto tinyint, and both cover exactly 0 to 255, so no value can overflow.
			cmd.Parameters.Item("@ErrorCount").Direction = ParameterDirection.Input

			'CreationDate - bigint
			cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
			' CreationDate is sent as a 64-bit integer with no conversion or validation, so the
			' caller decides its unit.
			cmd.Parameters.Item("@CreationDate").Direction = ParameterDirection.Input

			'CreditCardId - integer
			cmd.Parameters.Add("@CreditCardId", SqlDbType.Int).Value = CreditCardId_param
			' InputOutput sends the caller's current CreditCardId_param and reads the procedure's
			' final value back after execution. With Input alone, the new value would never come
			' back.
			cmd.Parameters.Item("@CreditCardId").Direction = ParameterDirection.InputOutput

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			' SqlClient fills this parameter from the procedure's RETURN statement. A procedure
			' that ends without one returns 0.
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			RecordsAffected = cmd.ExecuteNonQuery

			' Output values exist only after execution finishes. If the procedure leaves
			' @CreditCardId NULL, Value is DBNull and CInt raises InvalidCastException, which
			' leaves the caller's id unchanged and skips cleanup.
			CreditCardId_param = CInt(cmd.Parameters.Item("@CreditCardId").Value)

			' RecordsAffected has just been set by ExecuteNonQuery. It counts rows changed by the
			' procedure's INSERT, UPDATE and DELETE statements, and is -1 when none report a
			' count, as under SET NOCOUNT ON.
			Dim retValue As Integer
			' Value arrives as a boxed Object; for a procedure ending with RETURN 1, CInt yields
			' 1.
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				' This runs after every read from the parameters, because looking up a parameter
				' by name once the collection is cleared throws.
				cmd.Parameters.Clear()
				' Dispose releases only the command. The connection stays open and remains the
				' caller's to close.
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Deletes one card by id through Billing_CreditCardDelete. When the procedure reports
		''' counts, RecordsAffected of 0 versus 1 shows whether a row was removed.
		''' </summary>
		Friend Shared Function Billing_CreditCardDelete(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal CreditCardId_param As Integer, _
																									ByRef RecordsAffected As Integer) As Integer

			' Follows the same build, execute, read-back and cleanup sequence as
			' Billing_CreditCardAdd, with one input parameter and no output.
			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_CreditCardDelete"
			cmd.CommandType = CommandType.StoredProcedure

			'CreditCardId - int
			cmd.Parameters.Add("@CreditCardId", SqlDbType.Int).Value = CreditCardId_param
			cmd.Parameters.Item("@CreditCardId").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			RecordsAffected = cmd.ExecuteNonQuery

			Dim retValue As Integer
			' The procedure has finished at this point, so the return parameter is already filled.
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Hands back an open reader that the caller owns and must close. CommandBehavior.Default
		''' leaves the connection open when the reader closes. Disposing the command below does not
		''' close the reader.
		''' </summary>
		Friend Shared Function Billing_CreditCardGet(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal CreditCardId_param As Integer, _
																									ByRef dr As IDataReader) As Integer

			' Reads one card through Billing_CreditCardGet. The rows come back through dr, and the
			' function result is only the RETURN value.
			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_CreditCardGet"
			cmd.CommandType = CommandType.StoredProcedure

			'CreditCardId - int
			cmd.Parameters.Add("@CreditCardId", SqlDbType.Int).Value = CreditCardId_param
			' The id is the only filter sent; which rows match is decided entirely by the
			' procedure.
			cmd.Parameters.Item("@CreditCardId").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			' SqlClient fills a return parameter only after the reader that produced the rows is
			' closed. The value read here therefore depends on what Helm4DB.BufferReader did with
			' the reader it was given. An unfilled parameter holds Nothing, which CInt turns into
			' 0.
			Dim retValue As Integer
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				' The return value is copied into retValue before this point, because the
				' parameter can no longer be looked up once the collection is cleared.
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Same reader ownership as Billing_CreditCardGet: the caller closes dr.
		''' </summary>
		Friend Shared Function Billing_CreditCardsGet(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal AccountId_param As Integer, _
																									ByRef dr As IDataReader) As Integer

			' Lists the cards of one account through Billing_CreditCardsGet, sending only the
			' account id as a filter.
			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_CreditCardsGet"
			cmd.CommandType = CommandType.StoredProcedure

			'AccountId - int
			cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
			cmd.Parameters.Item("@AccountId").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim retValue As Integer
			' The return value depends on the underlying reader having been closed, just as in
			' Billing_CreditCardGet.
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Rewrites a card through Billing_CreditCardUpdate. Unlike Billing_CreditCardAdd, it sends
		''' no card type name, number prefix or number suffix, and sends LastModifiedDate in place
		''' of CreationDate. The card id is plain input here, so RecordsAffected is the only value
		''' written back.
		''' </summary>
		Friend Shared Function Billing_CreditCardUpdate(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal CreditCardId_param As Integer, _
																									ByVal AccountId_param As Integer, _
																									ByVal FriendlyName_param As String, _
																									ByVal CardNumber_param As String, _
																									ByVal CardHolderName_param As String, _
																									ByVal HolderAddressLine1_param As String, _
																									ByVal HolderAddressLine2_param As String, _
																									ByVal HolderAddressLine3_param As String, _
																									ByVal HolderTown_param As String, _
																									ByVal HolderPostcode_param As String, _
																									ByVal HolderCounty_param As String, _
																									ByVal HolderCountyCode_param As String, _
																									ByVal HolderCountryCode_param As String, _
																									ByVal StartMonth_param As Short, _
																									ByVal StartYear_param As Short, _
																									ByVal ExpiryMonth_param As Short, _
																									ByVal ExpiryYear_param As Short, _
																									ByVal IssueNumber_param As Short, _
																									ByVal IsDefault_param As Boolean, _
																									ByVal ErrorCount_param As Byte, _
																									ByVal LastModifiedDate_param As Long, _
																									ByRef RecordsAffected As Integer) As Integer

			' The command is built, executed and cleaned up exactly as in Billing_CreditCardAdd.
			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_CreditCardUpdate"
			cmd.CommandType = CommandType.StoredProcedure

			'CreditCardId - int
			cmd.Parameters.Add("@CreditCardId", SqlDbType.Int).Value = CreditCardId_param
			' CreditCardId is Input only here; an update has no id to return.
			cmd.Parameters.Item("@CreditCardId").Direction = ParameterDirection.Input

			'AccountId - int
			cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
			' The account id is sent alongside the card id, and nothing on this side checks that
			' the card belongs to that account.
			cmd.Parameters.Item("@AccountId").Direction = ParameterDirection.Input

			'FriendlyName - nvarchar(100)
			cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
			cmd.Parameters.Item("@FriendlyName").Direction = ParameterDirection.Input

			'CardNumber - nvarchar(100)
			cmd.Parameters.Add("@CardNumber", SqlDbType.NVarChar).Value = CardNumber_param
			' The full card number is sent without any prefix or suffix being derived from it.
			cmd.Parameters.Item("@CardNumber").Direction = ParameterDirection.Input

			'CardHolderName - varchar(200)
			cmd.Parameters.Add("@CardHolderName", SqlDbType.VarChar).Value = CardHolderName_param
			cmd.Parameters.Item("@CardHolderName").Direction = ParameterDirection.Input

			'HolderAddressLine1 - nvarchar(200)
			cmd.Parameters.Add("@HolderAddressLine1", SqlDbType.NVarChar).Value = HolderAddressLine1_param
			cmd.Parameters.Item("@HolderAddressLine1").Direction = ParameterDirection.Input

			'HolderAddressLine2 - nvarchar(200)
			cmd.Parameters.Add("@HolderAddressLine2", SqlDbType.NVarChar).Value = HolderAddressLine2_param
			cmd.Parameters.Item("@HolderAddressLine2").Direction = ParameterDirection.Input

			'HolderAddressLine3 - nvarchar(200)
			cmd.Parameters.Add("@HolderAddressLine3", SqlDbType.NVarChar).Value = HolderAddressLine3_param
			cmd.Parameters.Item("@HolderAddressLine3").Direction = ParameterDirection.Input

			'HolderTown - nvarchar(200)
			cmd.Parameters.Add("@HolderTown", SqlDbType.NVarChar).Value = HolderTown_param
			cmd.Parameters.Item("@HolderTown").Direction = ParameterDirection.Input

			'HolderPostcode - varchar(50)
			cmd.Parameters.Add("@HolderPostcode", SqlDbType.VarChar).Value = HolderPostcode_param
			cmd.Parameters.Item("@HolderPostcode").Direction = ParameterDirection.Input

			'HolderCounty - varchar(200)
			cmd.Parameters.Add("@HolderCounty", SqlDbType.VarChar).Value = HolderCounty_param
			cmd.Parameters.Item("@HolderCounty").Direction = ParameterDirection.Input

			'HolderCountyCode - varchar(5)
			cmd.Parameters.Add("@HolderCountyCode", SqlDbType.VarChar).Value = HolderCountyCode_param
			cmd.Parameters.Item("@HolderCountyCode").Direction = ParameterDirection.Input

			'HolderCountryCode - char(3)
			cmd.Parameters.Add("@HolderCountryCode", SqlDbType.Char).Value = HolderCountryCode_param
			cmd.Parameters.Item("@HolderCountryCode").Direction = ParameterDirection.Input

			'StartMonth - smallint
			cmd.Parameters.Add("@StartMonth", SqlDbType.SmallInt).Value = StartMonth_param
			cmd.Parameters.Item("@StartMonth").Direction = ParameterDirection.Input

			'StartYear - smallint
			cmd.Parameters.Add("@StartYear", SqlDbType.SmallInt).Value = StartYear_param
			cmd.Parameters.Item("@StartYear").Direction = ParameterDirection.Input

			'ExpiryMonth - smallint
			cmd.Parameters.Add("@ExpiryMonth", SqlDbType.SmallInt).Value = ExpiryMonth_param
			cmd.Parameters.Item("@ExpiryMonth").Direction = ParameterDirection.Input

			'ExpiryYear - smallint
			cmd.Parameters.Add("@ExpiryYear", SqlDbType.SmallInt).Value = ExpiryYear_param
			cmd.Parameters.Item("@ExpiryYear").Direction = ParameterDirection.Input

			'IssueNumber - smallint
			cmd.Parameters.Add("@IssueNumber", SqlDbType.SmallInt).Value = IssueNumber_param
			cmd.Parameters.Item("@IssueNumber").Direction = ParameterDirection.Input

			'IsDefault - bit
			cmd.Parameters.Add("@IsDefault", SqlDbType.Bit).Value = IsDefault_param
			cmd.Parameters.Item("@IsDefault").Direction = ParameterDirection.Input

			'ErrorCount - tinyint
			cmd.Parameters.Add("@ErrorCount", SqlDbType.TinyInt).Value = ErrorCount_param
			cmd.Parameters.Item("@ErrorCount").Direction = ParameterDirection.Input

			'LastModifiedDate - bigint
			cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
			' LastModifiedDate is sent as a 64-bit integer with no conversion, just as
			' CreationDate is in the Add functions.
			cmd.Parameters.Item("@LastModifiedDate").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			RecordsAffected = cmd.ExecuteNonQuery

			' When the procedure reports counts, an update matching no row leaves RecordsAffected
			' at 0 while the return value is still read normally.
			Dim retValue As Integer
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function


#End Region

#Region "Deferred Payments"


		''' <summary>
		''' Inserts a deferred payment through Billing_DeferredPaymentAdd, following the same
		''' pattern as Billing_CreditCardAdd. DeferredPaymentId_param goes in and comes back through
		''' an InputOutput parameter.
		''' </summary>
		Friend Shared Function Billing_DeferredPaymentAdd(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal AccountId_param As Integer, _
																									ByVal DeferredPaymentTypeId_param As Integer, _
																									ByVal DeferredPaymentStatusId_param As Integer, _
																									ByVal Amount_param As Decimal, _
																									ByVal PaymentRef_param As String, _
																									ByVal Notes_param As String, _
																									ByVal Paid_param As Boolean, _
																									ByVal CreationDate_param As Long, _
																									ByRef DeferredPaymentId_param As Integer, _
																									ByRef RecordsAffected As Integer) As Integer

			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_DeferredPaymentAdd"
			cmd.CommandType = CommandType.StoredProcedure

			'AccountId - int
			cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
			cmd.Parameters.Item("@AccountId").Direction = ParameterDirection.Input

			'DeferredPaymentTypeId - int
			cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
			' The type and status ids are sent as independent integers, and nothing here checks
			' that the status belongs to the type.
			cmd.Parameters.Item("@DeferredPaymentTypeId").Direction = ParameterDirection.Input

			'DeferredPaymentStatusId - int
			cmd.Parameters.Add("@DeferredPaymentStatusId", SqlDbType.Int).Value = DeferredPaymentStatusId_param
			cmd.Parameters.Item("@DeferredPaymentStatusId").Direction = ParameterDirection.Input

			'Amount - money
			cmd.Parameters.Add("@Amount", SqlDbType.Money).Value = Amount_param
			' Money keeps four decimal places, so 10.5 is stored as 10.5000 and a Decimal with
			' more fractional digits cannot be kept exactly.
			cmd.Parameters.Item("@Amount").Direction = ParameterDirection.Input

			'PaymentRef - varchar(50)
			cmd.Parameters.Add("@PaymentRef", SqlDbType.VarChar).Value = PaymentRef_param
			' PaymentRef is VarChar while Notes is NVarChar, so only Notes keeps characters
			' outside the server's code page.
			cmd.Parameters.Item("@PaymentRef").Direction = ParameterDirection.Input

			'Notes - nvarchar(100)
			cmd.Parameters.Add("@Notes", SqlDbType.NVarChar).Value = Notes_param
			cmd.Parameters.Item("@Notes").Direction = ParameterDirection.Input

			'Paid - bit
			cmd.Parameters.Add("@Paid", SqlDbType.Bit).Value = Paid_param
			' Paid is sent as bit 1 or 0 and is independent of the status id passed above.
			cmd.Parameters.Item("@Paid").Direction = ParameterDirection.Input

			'CreationDate - bigint
			cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
			cmd.Parameters.Item("@CreationDate").Direction = ParameterDirection.Input

			'DeferredPaymentId - integer
			cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
			' The caller's incoming id is sent as well, and is then replaced by whatever the
			' procedure assigns.
			cmd.Parameters.Item("@DeferredPaymentId").Direction = ParameterDirection.InputOutput

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			RecordsAffected = cmd.ExecuteNonQuery

			' A NULL output here raises InvalidCastException from CInt, just as for the card id in
			' Billing_CreditCardAdd, and cleanup is skipped.
			DeferredPaymentId_param = CInt(cmd.Parameters.Item("@DeferredPaymentId").Value)

			Dim retValue As Integer
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Deletes one deferred payment by id. RecordsAffected and the RETURN value come back as in
		''' Billing_CreditCardDelete.
		''' </summary>
		Friend Shared Function Billing_DeferredPaymentDelete(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal DeferredPaymentId_param As Integer, _
																									ByRef RecordsAffected As Integer) As Integer

			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_DeferredPaymentDelete"
			cmd.CommandType = CommandType.StoredProcedure

			'DeferredPaymentId - int
			cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
			cmd.Parameters.Item("@DeferredPaymentId").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			RecordsAffected = cmd.ExecuteNonQuery

			Dim retValue As Integer
			' The procedure has finished by this point, so the return value is available.
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Same reader ownership as Billing_CreditCardGet: the caller closes dr.
		''' </summary>
		Friend Shared Function Billing_DeferredPaymentGet(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal DeferredPaymentId_param As Integer, _
																									ByRef dr As IDataReader) As Integer

			' Reads one deferred payment by id, with dr produced the same way as in
			' Billing_CreditCardGet.
			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_DeferredPaymentGet"
			cmd.CommandType = CommandType.StoredProcedure

			'DeferredPaymentId - int
			cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
			cmd.Parameters.Item("@DeferredPaymentId").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			' The return value depends on the underlying reader having been closed; an unfilled
			' parameter gives 0.
			Dim retValue As Integer
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Lists an account's deferred payments. GetChildren is sent as a bit, and how it widens
		''' the result is decided by the procedure. dr is produced exactly as in the other Get
		''' functions, so closing it falls to the caller here too.
		''' </summary>
		Friend Shared Function Billing_DeferredPaymentsGet(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal AccountId_param As Integer, _
																									ByVal GetChildren_param As Boolean, _
																									ByRef dr As IDataReader) As Integer

			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_DeferredPaymentsGet"
			cmd.CommandType = CommandType.StoredProcedure

			'AccountId - int
			cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
			cmd.Parameters.Item("@AccountId").Direction = ParameterDirection.Input

			'GetChildren - bit
			cmd.Parameters.Add("@GetChildren", SqlDbType.Bit).Value = GetChildren_param
			' True is sent as bit 1 and False as 0.
			cmd.Parameters.Item("@GetChildren").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim retValue As Integer
			' This read carries the same closed-reader dependency as the other Get functions.
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function


#End Region

#Region "Deferred Payment Statuss"


		''' <summary>
		''' Adds a status for one deferred payment type through Billing_DeferredPaymentStatusAdd.
		''' The new id is returned through DeferredPaymentStatusId_param, using the InputOutput
		''' pattern of the other Add functions.
		''' </summary>
		Friend Shared Function Billing_DeferredPaymentStatusAdd(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal DeferredPaymentTypeId_param As Integer, _
																									ByVal StatusDescription_param As String, _
																									ByVal TriggersPayment_param As Boolean, _
																									ByVal PaymentFailed_param As Boolean, _
																									ByVal InitialStatus_param As Boolean, _
																									ByVal OrderNum_param As Integer, _
																									ByVal CreationDate_param As Long, _
																									ByRef DeferredPaymentStatusId_param As Integer, _
																									ByRef RecordsAffected As Integer) As Integer

			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_DeferredPaymentStatusAdd"
			cmd.CommandType = CommandType.StoredProcedure

			'DeferredPaymentTypeId - int
			cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
			cmd.Parameters.Item("@DeferredPaymentTypeId").Direction = ParameterDirection.Input

			'StatusDescription - varchar(50)
			cmd.Parameters.Add("@StatusDescription", SqlDbType.VarChar).Value = StatusDescription_param
			' The description is VarChar, so it is converted to the server's code page.
			cmd.Parameters.Item("@StatusDescription").Direction = ParameterDirection.Input

			'TriggersPayment - bit
			cmd.Parameters.Add("@TriggersPayment", SqlDbType.Bit).Value = TriggersPayment_param
			' The three flags are sent as independent bits. Nothing here enforces how they
			' combine, for example how many statuses of a type may be marked initial.
			cmd.Parameters.Item("@TriggersPayment").Direction = ParameterDirection.Input

			'PaymentFailed - bit
			cmd.Parameters.Add("@PaymentFailed", SqlDbType.Bit).Value = PaymentFailed_param
			cmd.Parameters.Item("@PaymentFailed").Direction = ParameterDirection.Input

			'InitialStatus - bit
			cmd.Parameters.Add("@InitialStatus", SqlDbType.Bit).Value = InitialStatus_param
			cmd.Parameters.Item("@InitialStatus").Direction = ParameterDirection.Input

			'OrderNum - int
			cmd.Parameters.Add("@OrderNum", SqlDbType.Int).Value = OrderNum_param
			' OrderNum is passed through unchanged, and nothing here checks it for gaps or
			' duplicates within a type.
			cmd.Parameters.Item("@OrderNum").Direction = ParameterDirection.Input

			'CreationDate - bigint
			cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
			cmd.Parameters.Item("@CreationDate").Direction = ParameterDirection.Input

			'DeferredPaymentStatusId - integer
			cmd.Parameters.Add("@DeferredPaymentStatusId", SqlDbType.Int).Value = DeferredPaymentStatusId_param
			cmd.Parameters.Item("@DeferredPaymentStatusId").Direction = ParameterDirection.InputOutput

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			RecordsAffected = cmd.ExecuteNonQuery

			' A NULL output raises InvalidCastException from CInt, leaving the caller's id
			' unchanged.
			DeferredPaymentStatusId_param = CInt(cmd.Parameters.Item("@DeferredPaymentStatusId").Value)

			Dim retValue As Integer
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Deletes one status by id. RecordsAffected reflects only what the procedure reports.
		''' </summary>
		Friend Shared Function Billing_DeferredPaymentStatusDelete(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal DeferredPaymentStatusId_param As Integer, _
																									ByRef RecordsAffected As Integer) As Integer

			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_DeferredPaymentStatusDelete"
			cmd.CommandType = CommandType.StoredProcedure

			'DeferredPaymentStatusId - int
			cmd.Parameters.Add("@DeferredPaymentStatusId", SqlDbType.Int).Value = DeferredPaymentStatusId_param
			cmd.Parameters.Item("@DeferredPaymentStatusId").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			RecordsAffected = cmd.ExecuteNonQuery

			Dim retValue As Integer
			' The return value is read after ExecuteNonQuery has completed.
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Same reader ownership as Billing_CreditCardGet: the caller closes dr.
		''' </summary>
		Friend Shared Function Billing_DeferredPaymentStatusGet(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal DeferredPaymentStatusId_param As Integer, _
																									ByRef dr As IDataReader) As Integer

			' Reads one status by id, with dr returned and owned as in Billing_CreditCardGet.
			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_DeferredPaymentStatusGet"
			cmd.CommandType = CommandType.StoredProcedure

			'DeferredPaymentStatusId - int
			cmd.Parameters.Add("@DeferredPaymentStatusId", SqlDbType.Int).Value = DeferredPaymentStatusId_param
			cmd.Parameters.Item("@DeferredPaymentStatusId").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim retValue As Integer
			' The return value depends on the underlying reader having been closed.
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function

		''' <summary>
		''' Lists the statuses of one deferred payment type, filtered only by the type id. No
		''' closing note is attached, but dr comes from the same buffering call, so the caller
		''' closes it as with the other Get functions.
		''' </summary>
		Friend Shared Function Billing_DeferredPaymentStatussGet(ByRef Connection As SqlClient.SqlConnection, _
																									ByVal DeferredPaymentTypeId_param As Integer, _
																									ByRef dr As IDataReader) As Integer

			Dim cmd As New SqlCommand

			' init
			cmd.Connection = Connection

			'Setup the command to execute the stored procedure
			cmd.CommandText = "Billing_DeferredPaymentStatussGet"
			cmd.CommandType = CommandType.StoredProcedure

			'DeferredPaymentTypeId - int
			cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
			' The type id is the only input; the procedure decides any ordering of the rows.
			cmd.Parameters.Item("@DeferredPaymentTypeId").Direction = ParameterDirection.Input

			'ReturnValue
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters.Item("@return").Direction = ParameterDirection.ReturnValue

			' execute sp
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim retValue As Integer
			' The same closed-reader dependency applies; an unfilled return parameter yields 0.
			retValue = CInt(cmd.Parameters.Item("@return").Value)

			' destroy
			If Not (cmd Is Nothing) Then
				cmd.Parameters.Clear()
				' Disposing leaves the connection open for the caller's next call or for reading
				' dr.
				cmd.Dispose()
			End If

			' return value
			Return retValue

		End Function


#End Region


	End Class
End Namespace
