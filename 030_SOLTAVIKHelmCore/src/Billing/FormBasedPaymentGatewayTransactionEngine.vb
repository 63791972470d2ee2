' Stores and reads form-based payment gateway transactions, and the links between a transaction
' and its invoices and orders, through BillingDB stored-procedure wrappers. Callers get the one
' shared engine from GetInstance, because the constructor is Friend. Every method except Create
' follows one pattern: take a connection string from a data singleton, open a new SqlConnection,
' log, call the wrapper, and close the connection in Finally. A zero return value becomes a
' Success Result with code 2, and a SqlException becomes a Failure Result with code 3 and one log
' line per SqlError. Create builds a new transaction and hands it to that object's own Save, while
' this engine's Save chooses the add or update procedure from the IsNew and IsDirty flags.
#Region " Namespace Imports "

Imports System.Data.SqlClient
Imports System.Text

Imports SOLTAVIK.Helm.Response

#End Region

#Region " Namespace: SOLTAVIK.Helm.Core.Billing "

Namespace Billing

#Region " FormBasedPaymentGatewayTransactionEngine "

	''' <summary>
	''' Holds no per-call state: every connection, reader and Result is a local of the method that
	''' uses it, so one shared instance serves all callers.
	''' </summary>
	Public Class FormBasedPaymentGatewayTransactionEngine

		' Class Name.
		Private Const CLASS_NAME As String = "FormBasedPaymentGatewayTransactionEngine"

		' An internal static instance of the Data Engine to allow internal methods.
		Private Shared _engine As FormBasedPaymentGatewayTransactionEngine


#Region " Constructors "

		''' <summary>
		''' Friend limits construction to this assembly; outside code has to go through GetInstance.
		''' </summary>
		Friend Sub New()
			MyBase.New()

			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
		End Sub

		' <summary>
		' This method is used to retrieve the current instance of this class.
		' </summary>
		Public Shared Function GetInstance() As FormBasedPaymentGatewayTransactionEngine

			' A new engine is created only while the shared field is still Nothing, so later calls
			' reuse the first instance.
			If (_engine Is Nothing) Then
				_engine = New FormBasedPaymentGatewayTransactionEngine()
			End If

			Return _engine
		End Function

#End Region


#Region " FormBasedPaymentGatewayTransactionInvoice "

#Region " Public Methods "

		' <summary>
		' This method retrieves Invoices for the given Form Based Gateway Transaction.
		' </summary>
		Friend Function GetInvoices(ByVal TransactionId As Integer, ByRef InvoicesRef As InvoiceCollection) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare local objects.
			Dim _Connection As New SqlConnection()
			' Starts as Nothing so that the Finally block disposes a reader only when the
			' procedure call actually produced one.
			Dim _DataReader As IDataReader = Nothing
			Dim _Invoice As Invoice = Nothing

			' Logged before the connection string is read, so this line appears even if building
			' the connection fails.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetInvoices", "Attempting to retrieve Form Based Gateway Transaction Invoices from the database.")

			' Initialise
			_Connection.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

			' Only SqlException is caught below; any other exception, such as a cast failure while
			' reading a row, leaves the method after the Finally block has disposed the reader and
			' closed the connection.
			Try
				_Connection.Open()

				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetInvoices", String.Format("Executing stored procedure {0} with parameters (@TransactionId: {1}).", "Billing_FormBasedGatewayTransaction_InvoicesGet", TransactionId))

				' The wrapper takes the open connection and the transaction id, and hands back the
				' reader through its last argument; the integer it returns decides which branch
				' runs.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedGatewayTransaction_InvoicesGet(_Connection, _
																													TransactionId, _
																													_DataReader)

				' A non-zero return value skips both the row loop and SetResponse, so the caller
				' gets the Result as it was constructed and the collection is not touched.
				If (_return_value = 0) Then
					Do While _DataReader.Read()

						' Each column comes back as Object and is converted implicitly to the
						' declared type; a DBNull in any column makes that conversion throw, which
						' ends the method without a Result.
						Dim _InvoiceId As Integer = _DataReader("InvoiceId")
						Dim _AccountId As Integer = _DataReader("AccountId")
						Dim _InvoiceReferenceNumber As Integer = _DataReader("InvoiceReferenceNumber")
						Dim _InvoiceReferenceText As String = _DataReader("InvoiceReferenceText")
						' Dates are stored as Long tick counts and rebuilt as UTC without any
						' time-zone shift; for example, 10,000,000 ticks is exactly one second,
						' since one tick is 100 nanoseconds.
						Dim _DueDate As New DateTime(CType(_DataReader("DueDate"), Long), DateTimeKind.Utc)
						Dim _NetAmount As Decimal = _DataReader("NetAmount")
						Dim _TaxAmount As Decimal = _DataReader("TaxAmount")
						Dim _DiscountAmount As Decimal = _DataReader("DiscountAmount")
						Dim _GrossAmount As Decimal = _DataReader("GrossAmount")
						Dim _DiscountPercentage As Decimal = _DataReader("DiscountPercentage")
						Dim _PromotionCode As String = _DataReader("PromotionCode")
						Dim _PromotionAccountId As Integer = _DataReader("PromotionAccountId")
						Dim _PromotionAmount As Decimal = _DataReader("PromotionAmount")
						Dim _PromotionPercentage As Decimal = _DataReader("PromotionPercentage")
						Dim _TaxApplies As Boolean = _DataReader("TaxApplies")
						Dim _TaxBandName As String = _DataReader("TaxBandName")
						Dim _TaxRate As Decimal = _DataReader("TaxRate")
						Dim _IsPaid As Boolean = _DataReader("IsPaid")
						' Built the same way as the due date, so a stored value of 0 ticks gives
						' DateTime.MinValue rather than Nothing.
						Dim _LastPaymentReminderDate As New DateTime(CType(_DataReader("LastPaymentReminderDate"), Long), DateTimeKind.Utc)
						Dim _CreationDate As New DateTime(CType(_DataReader("CreationDate"), Long), DateTimeKind.Utc)
						Dim _LastModifiedDate As New DateTime(CType(_DataReader("LastModifiedDate"), Long), DateTimeKind.Utc)

						' Every column read above is passed to the constructor in that order; a
						' new column must be read above and added here in the matching position.
						_Invoice = New Invoice(_InvoiceId, _
											   _AccountId, _
											   _InvoiceReferenceNumber, _
											   _InvoiceReferenceText, _
											   _DueDate, _
											   _NetAmount, _
											   _TaxAmount, _
											   _DiscountAmount, _
											   _GrossAmount, _
											   _DiscountPercentage, _
											   _PromotionCode, _
											   _PromotionAccountId, _
											   _PromotionAmount, _
											   _PromotionPercentage, _
											   _TaxApplies, _
											   _TaxBandName, _
											   _TaxRate, _
											   _IsPaid, _
											   _LastPaymentReminderDate, _
											   _CreationDate, _
											   _LastModifiedDate)
						' InvoicesRef must already exist, because unlike GetOrders this method
						' never creates it. Rows are appended to whatever it already holds, and a
						' result set with no rows leaves it unchanged.
						InvoicesRef.Add(_Invoice)
					Loop

					' Closing here ends reading before the success log and SetResponse; the
					' Finally block still disposes the reader.
					_DataReader.Close()

					' Reached only after every row has been converted without an exception.
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetInvoices", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedGatewayTransaction_InvoicesGet"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Success, 2, _
									  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									  "Generic", _
									  String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_InvoicesGet"))
				End If

			Catch _sqlExp As SqlException

				' SetResponse here replaces nothing, since no response was set before the
				' exception.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetInvoices", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedGatewayTransaction_InvoicesGet"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_InvoicesGet"))

				' One SqlException can carry several SqlError entries, and each is logged with the
				' procedure, error number and message that SQL Server reported.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetInvoices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' AdvancedErrors keeps the stack trace together with the requested transaction id
				' for whoever inspects the failed Result.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Invoices for Form Based Gateway Transaction Id {0}): {1}", TransactionId, _sqlExp.StackTrace)

			Finally

				' Runs on both success and failure; a reader that was already closed above is
				' disposed again here.
				If Not (_DataReader Is Nothing) Then
					_DataReader.Dispose()
				End If

				' Close and Dispose run only when the connection reached the Open state.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result

		End Function

		' <summary>
		' This method retrieves Orders for the given Form Based Gateway Transaction.
		' </summary>
		Friend Function GetOrders(ByVal TransactionId As Integer, ByRef OrdersRef As OrderCollection) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare local objects.
			Dim _Connection As New SqlConnection()
			' Same role as in GetInvoices: stays Nothing unless the procedure call supplies a
			' reader.
			Dim _DataReader As IDataReader = Nothing
			Dim _Order As Order = Nothing

			' Follows the same flow as GetInvoices, but reads order columns and maps them to Order
			' objects.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", "Attempting to retrieve Form Based Gateway Transaction Orders from the database.")

			' Initialise
			_Connection.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

			' The null check sits inside the Try so that the collection exists before any row is
			' added.
			Try
				' Because OrdersRef is ByRef, the collection created here is handed back to the
				' caller; a collection the caller passes in keeps its existing items and gets rows
				' appended.
				If (OrdersRef Is Nothing) Then
					OrdersRef = New OrderCollection
				End If

				' The collection is in place before this line, so a caller that passed Nothing
				' gets back an empty collection even if Open throws a SqlException.
				_Connection.Open()

				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", String.Format("Executing stored procedure {0} with parameters (@TransactionId: {1}).", "Billing_FormBasedGatewayTransaction_OrdersGet", TransactionId))

				' Same contract as the invoice call: zero selects the success path and the reader
				' comes back through the last argument.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedGatewayTransaction_OrdersGet(_Connection, TransactionId, _DataReader)

				' A non-zero return value leaves the Result unset, and OrdersRef stays empty or as
				' supplied.
				If (_return_value = 0) Then
					Do While _DataReader.Read()

						Dim _OrderId As Integer = _DataReader("OrderId")
						Dim _ResellerId As Integer = _DataReader("ResellerId")
						Dim _AccountId As Integer = _DataReader("AccountId")
						Dim _FriendlyName As String = _DataReader("FriendlyName")
						' Status is held as a Byte, so the stored value has to fit in the range 0
						' to 255 or the conversion throws.
						Dim _Status As Byte = _DataReader("Status")
						Dim _NetAmount As Decimal = _DataReader("NetAmount")
						Dim _DiscountAmount As Decimal = _DataReader("DiscountAmount")
						Dim _DiscountPercentage As Decimal = _DataReader("DiscountPercentage")
						Dim _PromotionCode As String = _DataReader("PromotionCode")
						Dim _PromotionAmount As Decimal = _DataReader("PromotionAmount")
						Dim _PromotionPercentage As Decimal = _DataReader("PromotionPercentage")
						Dim _TaxBandName As String = _DataReader("TaxBandName")
						Dim _TaxRate As Decimal = _DataReader("TaxRate")
						Dim _TaxAmount As Decimal = _DataReader("TaxAmount")
						Dim _GrossAmount As Decimal = _DataReader("GrossAmount")
						' Creation and last-modified values are rebuilt from tick counts as UTC,
						' in the same way as on invoices.
						Dim _CreationDate As New DateTime(CType(_DataReader("CreationDate"), Long), DateTimeKind.Utc)
						Dim _LastModifiedDate As New DateTime(CType(_DataReader("LastModifiedDate"), Long), DateTimeKind.Utc)

						' Argument order must match the Order constructor exactly; several
						' neighbouring arguments are Decimal, so a swap would still compile.
						_Order = New Order(_OrderId, _
										   _ResellerId, _
										   _AccountId, _
										   _FriendlyName, _
										   _Status, _
										   _NetAmount, _
										   _DiscountAmount, _
										   _DiscountPercentage, _
										   _PromotionCode, _
										   _PromotionAmount, _
										   _PromotionPercentage, _
										   _TaxBandName, _
										   _TaxRate, _
										   _TaxAmount, _
										   _GrossAmount, _
										   _CreationDate, _
										   _LastModifiedDate)
						' Each row becomes a separate Order, appended in the order the procedure
						' returns the rows.
						OrdersRef.Add(_Order)
					Loop

					' Closes the reader before the success log; the Finally block disposes it
					' afterwards.
					_DataReader.Close()

					' Logged only after every row has been read without an exception.
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedGatewayTransaction_OrdersGet"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Success, 2, _
									  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									  "Generic", _
									  String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_OrdersGet"))
				End If

			Catch _sqlExp As SqlException

				' Only SqlException is handled here; conversion errors on a row propagate to the
				' caller.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedGatewayTransaction_OrdersGet"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_OrdersGet"))

				' Logs every SqlError that the exception carries, not just the first.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' The message includes the transaction id that was requested, together with the
				' stack trace.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Deferred Payment Orders for Form Based Gateway Transaction Id: {0}: {1}", TransactionId, _sqlExp.StackTrace)

			Finally

				' Disposal runs whether or not the loop finished.
				If Not (_DataReader Is Nothing) Then
					_DataReader.Dispose()
				End If

				' A connection that never reached the Open state is not closed or disposed here.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result

		End Function

#End Region


#End Region

#Region " CreateFormBasedGatewayTransactionInvoice "

#Region " Public Methods "

		' <summary>
		' This method deletes a Invoice to a Form Based Gateway Transaction.
		' </summary>
		Friend Function DeleteFormBasedGatewayTransactionInvoice(ByRef TransactionRef As FormBasedPaymentGatewayTransaction, ByRef InvoiceRef As Invoice) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare the local variables
			Dim _Connection As New SqlConnection()
			' Passed as the last argument of the delete wrapper; this method never reads it
			' afterwards.
			Dim _formbasedpaymentgatewaytransaction_id As Integer
			' Collects parameter text only for the debug log line; the procedure call takes its
			' values directly from the two objects.
			Dim _sqlStreamBuilder As New StringBuilder()

			' Logged before either argument is touched, so it appears even when TransactionRef or
			' InvoiceRef is Nothing.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionInvoice", "Attempting to delete Form Based Gateway Transaction Invoice data from the database.")

			' Initialise.
			_Connection.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

			' TransactionRef and InvoiceRef are read inside the Try, but a NullReferenceException
			' from either is not a SqlException and escapes the method.
			Try
				' Build the SQL parameter string, for debug purposes only.
				_sqlStreamBuilder.AppendFormat("(@TransactionId: {0}, @InvoiceId: {1}, ", TransactionRef.TransactionId, InvoiceRef.InvoiceId)

				' Open the connection and execute the Query.
				_Connection.Open()

				' The debug line shows the ids as built into the parameter text above.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionInvoice", String.Format("Executing stored procedure {0} with parameters {1}.", "Billing_FormBasedGatewayTransaction_InvoiceDelete", _sqlStreamBuilder.ToString()))
				' The link is removed by transaction id and invoice id together, so the invoice
				' record itself is not passed, only its id.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedGatewayTransaction_InvoiceDelete(_Connection, TransactionRef.TransactionId, InvoiceRef.InvoiceId, _formbasedpaymentgatewaytransaction_id)

				' Any non-zero value skips SetResponse, and the caller gets back the Result as it
				' was constructed.
				If (_return_value = 0) Then
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionInvoice", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedGatewayTransaction_InvoiceDelete"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Success, 2, _
									  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									  "Generic", _
									  String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_InvoiceDelete"))

				End If

			Catch _sqlExp As SqlException

				' A SqlException raised by Open or by the procedure both end up here, so the
				' Failure Result does not show which step failed.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionInvoice", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedGatewayTransaction_InvoiceDelete"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_InvoiceDelete"))

				' Each SqlError from the exception is logged on its own line.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionInvoice", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' Unlike the read methods, this message carries the exception message and the
				' stack trace, not the ids.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Form Based Gateway Transaction Invoice: {0}:- {1}", _sqlExp.Message, _sqlExp.StackTrace)

			Finally

				' Closing is tied to the Open state, so a failed Open leaves nothing to close.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result

		End Function

		' <summary>
		' This method deletes a Order from a Form Based Gateway Transaction.
		' </summary>
		Friend Function DeleteFormBasedGatewayTransactionOrder(ByRef TransactionRef As FormBasedPaymentGatewayTransaction, ByRef OrderRef As Order) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare the local variables
			Dim _Connection As New SqlConnection()
			' Filled through the last argument of the order delete wrapper and not read again.
			Dim _formbasedpaymentgatewaytransaction_id As Integer
			' Holds parameter text for the debug log line only.
			Dim _sqlStreamBuilder As New StringBuilder()

			' Same flow as DeleteFormBasedGatewayTransactionInvoice, but the link is keyed by
			' OrderId.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionOrder", "Attempting to delete Form Based Gateway Transaction Order data from the database.")

			' Initialise.
			_Connection.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

			' A Nothing TransactionRef or OrderRef throws inside the Try, but the exception is not
			' a SqlException, so it leaves the method.
			Try
				' Build the SQL parameter string, for debug purposes only.
				_sqlStreamBuilder.AppendFormat("(@TransactionId: {0}, @OrderId: {1}, ", TransactionRef.TransactionId, OrderRef.OrderId)

				' Open the connection and execute the Query.
				_Connection.Open()

				' The parameter text is logged just before the call it describes.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionOrder", String.Format("Executing stored procedure {0} with parameters {1}.", "Billing_FormBasedGatewayTransaction_OrderDelete", _sqlStreamBuilder.ToString()))
				' Removes the pairing of this transaction id and this order id.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedGatewayTransaction_OrderDelete(_Connection, TransactionRef.TransactionId, OrderRef.OrderId, _formbasedpaymentgatewaytransaction_id)

				' Zero is the only value that is reported as Success.
				If (_return_value = 0) Then
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionOrder", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedGatewayTransaction_OrderDelete"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Success, 2, _
									  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									  "Generic", _
									  String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_OrderDelete"))

				End If

			Catch _sqlExp As SqlException

				' Both connection failures and procedure errors land in this handler.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionOrder", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedGatewayTransaction_OrderDelete"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_OrderDelete"))

				' Logs each SqlError with its procedure, number and message.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DeleteFormBasedGatewayTransactionOrder", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' The failure detail keeps the exception message together with its stack trace.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Form Based Gateway Transaction Order: {0}:- {1}", _sqlExp.Message, _sqlExp.StackTrace)

			Finally

				' Closes and disposes the connection only if it is open.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result

		End Function

#End Region


#Region " Private Methods "

		' <summary>
		' This method creates a Invoice to a Form Based Gateway Transaction.
		' </summary>
		Friend Function CreateFormBasedGatewayTransactionInvoice(ByRef TransactionRef As FormBasedPaymentGatewayTransaction, ByRef InvoiceRef As Invoice) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare the local variables
			Dim _Connection As New SqlConnection()
			' Receives the last output argument of the add wrapper; this method does not use the
			' value afterwards.
			Dim _formbasedpaymentgatewaytransaction_id As Integer
			' Used only to build the text of the debug log line.
			Dim _sqlStreamBuilder As New StringBuilder()

			' Same flow as the delete methods, but it adds the transaction and invoice pair with a
			' creation time.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionInvoice", "Attempting to save Form Based Gateway Transaction Invoice data to the database.")

			' Initialise.
			_Connection.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

			Try
				' Build the SQL parameter string, for debug purposes only.
				_sqlStreamBuilder.AppendFormat("(@TransactionId: {0}, @InvoiceId: {1}, ", TransactionRef.TransactionId, InvoiceRef.InvoiceId)
				' DateTime.UtcNow is read here and again in the call below, so the logged
				' CreationDate ticks can differ slightly from the value that is stored.
				_sqlStreamBuilder.AppendFormat("@CreationDate: {0})", DateTime.UtcNow.Ticks)

				' Open the connection and execute the Query.
				_Connection.Open()

				' Logs the parameter text built above, including the first UtcNow reading.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionInvoice", String.Format("Executing stored procedure {0} with parameters {1}.", "Billing_FormBasedGatewayTransaction_InvoiceAdd", _sqlStreamBuilder.ToString()))
				' The creation time is stamped here as the UTC tick count at the moment of the
				' call, not taken from either object.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedGatewayTransaction_InvoiceAdd(_Connection, TransactionRef.TransactionId, InvoiceRef.InvoiceId, DateTime.UtcNow.Ticks, _formbasedpaymentgatewaytransaction_id)

				' Only a zero return value produces a Success response.
				If (_return_value = 0) Then
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionInvoice", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedGatewayTransaction_InvoiceAdd"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Success, 2, _
									  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									  "Generic", _
									  String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_InvoiceAdd"))

				End If

			Catch _sqlExp As SqlException

				' Handles SqlExceptions from both Open and the add call.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionInvoice", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedGatewayTransaction_InvoiceAdd"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_InvoiceAdd"))

				' Every error in the exception's Errors collection is logged.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionInvoice", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' The exception message and the stack trace are kept for diagnosis; no ids are
				' included.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Form Based Gateway Transaction Invoice: {0}:- {1}", _sqlExp.Message, _sqlExp.StackTrace)

			Finally

				' The connection is released only if it was opened.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result

		End Function

		' <summary>
		' This method relates a Order to a Form Based Gateway Transaction.
		' </summary>
		Friend Function CreateFormBasedGatewayTransactionOrder(ByRef TransactionRef As FormBasedPaymentGatewayTransaction, ByRef OrderRef As Order) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare the local variables
			Dim _Connection As New SqlConnection()
			' Output slot for the order add wrapper; this method does not read it afterwards.
			Dim _formbasedpaymentgatewaytransaction_id As Integer
			' Holds the parameter text for the debug log line.
			Dim _sqlStreamBuilder As New StringBuilder()

			' Mirrors CreateFormBasedGatewayTransactionInvoice, with OrderId in place of
			' InvoiceId.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionOrder", "Attempting to save Form Based Gateway Transaction Order data to the database.")

			' Initialise.
			_Connection.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

			' A Nothing TransactionRef or OrderRef raises an exception that is not caught here.
			Try
				' Build the SQL parameter string, for debug purposes only.
				_sqlStreamBuilder.AppendFormat("(@TransactionRef: {0}, @OrderId: {1}, ", TransactionRef.TransactionId, OrderRef.OrderId)
				' This UtcNow reading goes only into the log text; the call below takes its own
				' reading.
				_sqlStreamBuilder.AppendFormat("@CreationDate: {0})", DateTime.UtcNow.Ticks)

				' Open the connection and execute the Query.
				_Connection.Open()

				' Logs the parameter text just before the add call.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionOrder", String.Format("Executing stored procedure {0} with parameters {1}.", "Billing_FormBasedGatewayTransaction_OrderAdd", _sqlStreamBuilder.ToString()))
				' Stores the link with the UTC tick count read at call time as its creation stamp.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedGatewayTransaction_OrderAdd(_Connection, TransactionRef.TransactionId, OrderRef.OrderId, DateTime.UtcNow.Ticks, _formbasedpaymentgatewaytransaction_id)

				' Non-zero return values leave the Result without a response.
				If (_return_value = 0) Then
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionOrder", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedGatewayTransaction_OrderAdd"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Success, 2, _
									  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									  "Generic", _
									  String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_OrderAdd"))

				End If

			Catch _sqlExp As SqlException

				' One handler covers connection failures and procedure errors alike.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionOrder", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedGatewayTransaction_OrderAdd"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedGatewayTransaction_OrderAdd"))

				' Logs each SqlError separately.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateFormBasedGatewayTransactionOrder", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' Records the exception message and the stack trace on the Failure Result.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Form Based Gateway Transaction Order: {0}:- {1}", _sqlExp.Message, _sqlExp.StackTrace)

			Finally

				' Closes and disposes the connection only when it is open.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result

		End Function

#End Region

#End Region

#Region " CRUD "
		' <summary>
		' This method creates a new instance of a FormBasedPaymentGatewayTransaction.
		' </summary>
		Public Function Create(ByVal AccountFormBasedPaymentGatewayId As Integer, _
			   ByVal AccountId As Integer, _
			   ByVal Amount As Decimal, _
			   ByVal TransactionDescription As String, _
			   ByVal AutoAllocateMoney As Boolean, _
			   ByRef FormBasedPaymentGatewayTransactionRef As FormBasedPaymentGatewayTransaction) As Result

			' Declare the return object.
			Dim _Result As Result = Nothing
			' A single UTC reading is used for both the creation and last-modified values, so the
			' two are exactly equal on a new transaction.
			Dim _CreationDateUTC As DateTime = DateTime.UtcNow

			' This Try catches every exception type, so Create reports failures only through its
			' Result and never throws.
			Try
				' The object is constructed with TransactionId -1 before anything is stored; the
				' log lines below report whatever TransactionId it holds after Save.
				FormBasedPaymentGatewayTransactionRef = New FormBasedPaymentGatewayTransaction(-1, _
																							AccountFormBasedPaymentGatewayId, _
																							AccountId, _
																							Amount, _
																							TransactionDescription, _
																							AutoAllocateMoney, _
																							_CreationDateUTC, _
																							_CreationDateUTC)

				' Save the new object to the database.
				_Result = FormBasedPaymentGatewayTransactionRef.Save()

				' Both branches log at debug level; only the wording depends on the Status that
				' Save returned.
				If (_Result.Status = ResponseStatus.Success) Then
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created FormBasedPaymentGatewayTransaction '{0}'.", FormBasedPaymentGatewayTransactionRef.TransactionId))
				Else
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create FormBasedPaymentGatewayTransaction '{0}'.", FormBasedPaymentGatewayTransactionRef.TransactionId))
				End If

			Catch ex As Exception
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a FormBasedPaymentGatewayTransaction.", ex.Message))

				' A new Result is needed here because _Result is still Nothing if the exception
				' happened before Save returned.
				_Result = New Result()
				' Failure code 1 with its own code string and no parameter text tells this path
				' apart from the code 3 failures that come from SQL errors.
				_Result.SetResponse(ResponseStatus.Failure, 1, _
												"ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
												"Generic")
				' Only the stack trace is stored in AdvancedErrors; the message went to the log
				' above.
				_Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a FormBasedPaymentGatewayTransaction: {0}.", ex.StackTrace)
			End Try

			' The caller also gets back the new object through
			' FormBasedPaymentGatewayTransactionRef, even when saving failed.
			Return _Result

		End Function

		' <summary>
		' This method deletes a FormBasedPaymentGatewayTransaction and all related objects from the database.
		' </summary>
		Public Function Delete(ByRef FormBasedPaymentGatewayTransactionRef As FormBasedPaymentGatewayTransaction) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare the local variables
			Dim _Connection As New SqlConnection()
			' Receives the wrapper's last output argument and is not read afterwards.
			Dim _formbasedpaymentgatewaytransaction_id As Integer

			' Logged before the object is touched, so a Nothing argument still produces this line.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a FormBasedPaymentGatewayTransaction from the database.")

			' Initialise.
			_Connection.ConnectionString = Helm.Core.Data.HelmData.GetInstance().GetConnStr()

			' Only SqlException is caught; a Nothing FormBasedPaymentGatewayTransactionRef throws
			' a NullReferenceException that leaves the method.
			Try
				_Connection.Open()

				' The log line names the procedure by the text written here, and that text differs
				' from the wrapper method called on the next line.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure {0} with parameters (@TransactionId: {1}).", "Billing_FormBasedPaymenGatewayDelete", FormBasedPaymentGatewayTransactionRef.TransactionId))
				' The transaction is identified by its TransactionId alone.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedPaymentGatewayTransactionDelete(_Connection, FormBasedPaymentGatewayTransactionRef.TransactionId, _formbasedpaymentgatewaytransaction_id)

				' Only zero is reported as Success; other values leave the Result unset.
				If (_return_value = 0) Then
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedPaymenGatewayDelete"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Success, 2, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedPaymenGatewayDelete"))
				End If

			Catch _sqlExp As SqlException

				' Handles SqlExceptions from both Open and the delete call.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedPaymenGatewayDelete"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedPaymenGatewayDelete"))

				' Logs each SqlError with its procedure, number and message.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' Only the stack trace is kept in AdvancedErrors.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Order: {0}", _sqlExp.StackTrace)

			Finally

				' The connection is closed and disposed only if it was opened.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result
		End Function


		' <summary>
		' This method fetches a given FormBasedPaymentGatewayTransaction from the database.
		' </summary>
		Public Function GetFormBasedPaymentGatewayTransaction(ByVal FormBasedPaymentGatewayTransactionId_param As Integer, _
			   ByRef FormBasedPaymentGatewayTransactionRef As FormBasedPaymentGatewayTransaction) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare the local variables.
			Dim _Connection As New SqlConnection()
			' Stays Nothing unless the procedure supplies a reader, so disposal in Finally can be
			' skipped.
			Dim _DataReader As IDataReader = Nothing

			' Reads at most one transaction by its id.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransaction", "Attempting to retrieve Form Based Payment Gateways from the database.")

			' Initialise.
			_Connection.ConnectionString = Helm.Core.Data.HelmData.GetInstance().GetConnStr()

			' Cast failures while reading the row are not SqlExceptions and propagate to the
			' caller.
			Try
				_Connection.Open()

				' The log text labels the id with its own fixed string, written out as it stands
				' here.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransaction", String.Format("Executing stored procedure {0} with parameters - {1} {2}", "Billing_FormBasedPaymentGatewayTransactionGet", "FormPasedPaymentGatewayId", FormBasedPaymentGatewayTransactionId_param))

				' Zero selects the success path, and the reader comes back through the last
				' argument.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedPaymentGatewayTransactionGet(_Connection, FormBasedPaymentGatewayTransactionId_param, _DataReader)

				' The Success response below is set whether or not a row was found.
				If (_return_value = 0) Then
					' Only the first row is read. With no row,
					' FormBasedPaymentGatewayTransactionRef is left as the caller passed it while
					' the Result still reports Success, so callers must check the reference as
					' well as the Status.
					If (_DataReader.Read()) Then
						Dim _TransactionId As Integer = _DataReader("TransactionId")
						Dim _AccountFormBasedPaymentGatewayId As Integer = _DataReader("AccountFormBasedPaymentGatewayId")
						Dim _AccountId As Integer = _DataReader("AccountId")
						Dim _Amount As Decimal = _DataReader("Amount")
						Dim _TransactionDescription As String = _DataReader("TransactionDescription")
						Dim _AutoAllocateMoney As Boolean = _DataReader("AutoAllocateMoney")
						' Stored tick counts become UTC DateTime values; for example,
						' 864,000,000,000 ticks is exactly one day.
						Dim _CreationDate As New DateTime(CType(_DataReader("CreationDate"), Long), DateTimeKind.Utc)
						Dim _LastModifiedDate As New DateTime(CType(_DataReader("LastModifiedDate"), Long), DateTimeKind.Utc)

						' Replaces the caller's reference with a new object built from the row.
						FormBasedPaymentGatewayTransactionRef = New FormBasedPaymentGatewayTransaction(_TransactionId, _
																									   _AccountFormBasedPaymentGatewayId, _
																									   _AccountId, _
																									   _Amount, _
																									   _TransactionDescription, _
																									   _AutoAllocateMoney, _
																									   _CreationDate, _
																									   _LastModifiedDate)

						' The reader is closed only when a row was read; otherwise the Finally
						' block's Dispose releases it.
						_DataReader.Close()
					End If

					' Reached after a zero return value whether or not a row existed.
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransaction", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedPaymentGatewayTransactionGet"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Success, 2, _
										"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
										"Generic", _
										String.Format("storedprocedurename={0}", "Billing_FormBasedPaymentGatewayTransactionGet"))
				End If

			Catch _sqlExp As SqlException

				' Only SqlException reaches this handler.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransaction", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedPaymentGatewayTransactionGet"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedPaymentGatewayTransactionGet"))

				' Logs every SqlError that the exception carries.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransaction", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' The message records the requested id together with the stack trace.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve FormBasedPaymentGatewayTransaction (FormBasedPaymentGatewayTransactionId: {0} : {1}", FormBasedPaymentGatewayTransactionId_param, _sqlExp.StackTrace)

			Finally

				' Disposes the reader on every path once the procedure has supplied one.
				If Not (_DataReader Is Nothing) Then
					_DataReader.Dispose()
				End If

				' Closes the connection only if it is open.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result

		End Function

		' <summary>
		' This method fetches the FormBasedPaymentGatewayTransactions of a given Account from the database.
		' </summary>
		Public Function GetFormBasedPaymentGatewayTransactions(ByVal AccountID_param As Integer, _
		   ByRef FormBasedPaymentGatewayTransactionsRef As FormBasedPaymentGatewayTransactionCollection) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare the local variables.
			Dim _Connection As New SqlConnection()
			' Starts as Nothing; the Finally block disposes it only if the procedure produced a
			' reader.
			Dim _DataReader As IDataReader = Nothing
			' Holds each row's object just long enough to add it to the collection.
			Dim _FormBasedPaymentGatewayTransaction As FormBasedPaymentGatewayTransaction

			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransactions", "Attempting to retrieve Form Based Payment Gateway Transactions from the database.")

			' Initialise.
			_Connection.ConnectionString = Helm.Core.Data.HelmData.GetInstance().GetConnStr()

			' A DBNull column throws a cast exception that this Try does not catch.
			Try
				_Connection.Open()

				' The log line shows the account id that filters the transactions.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransactions", String.Format("Executing stored procedure {0} with parameters - {1} {2}", "Billing_FormBasedPaymentGatewayTransactionsGet", "AccountId", AccountID_param))

				' All transactions for one account come back through the reader in the last
				' argument.
				Dim _return_value As Integer = BillingDB.Billing_FormBasedPaymentGatewayTransactionsGet(_Connection, AccountID_param, _DataReader)

				' A non-zero return value skips the row loop, and the collection is left
				' unchanged.
				If (_return_value = 0) Then
					If (_return_value = 0) Then
						' Every row becomes one transaction object, read in the order the
						' procedure returns them.
						Do While _DataReader.Read()
							Dim _TransactionId As Integer = _DataReader("TransactionId")
							Dim _AccountFormBasedPaymentGatewayId As Integer = _DataReader("AccountFormBasedPaymentGatewayId")
							Dim _AccountId As Integer = _DataReader("AccountId")
							Dim _Amount As Decimal = _DataReader("Amount")
							Dim _TransactionDescription As String = _DataReader("TransactionDescription")
							Dim _AutoAllocateMoney As Boolean = _DataReader("AutoAllocateMoney")
							' Each row's creation and last-modified ticks are rebuilt as UTC.
							Dim _CreationDate As New DateTime(CType(_DataReader("CreationDate"), Long), DateTimeKind.Utc)
							Dim _LastModifiedDate As New DateTime(CType(_DataReader("LastModifiedDate"), Long), DateTimeKind.Utc)

							_FormBasedPaymentGatewayTransaction = New FormBasedPaymentGatewayTransaction(_TransactionId, _
																										 _AccountFormBasedPaymentGatewayId, _
																										 _AccountId, _
																										 _Amount, _
																										 _TransactionDescription, _
																										 _AutoAllocateMoney, _
																										 _CreationDate, _
																										 _LastModifiedDate)
							' FormBasedPaymentGatewayTransactionsRef must already exist, because
							' this method never creates it; rows are appended to any items it
							' already holds.
							FormBasedPaymentGatewayTransactionsRef.Add(_FormBasedPaymentGatewayTransaction)
						Loop

						' Closed once all rows are read; Finally disposes it afterwards.
						_DataReader.Close()

						' This success line and the SetResponse below name a different procedure
						' from the one called above.
						Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransactions", String.Format("The stored procedure {0} executed successfully.", "Billing_Account_FormBasedPaymentGatewayPropertiesGet"))

						' Set the result object.
						_Result.SetResponse(ResponseStatus.Success, 2, _
										  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
										  "Generic", _
										  String.Format("storedprocedurename={0}", "Billing_Account_FormBasedPaymentGatewayPropertiesGet"))
					End If
				End If

				' Reached whenever no SqlException occurs, so the Result ends as Success even when
				' the return value is non-zero; the SetResponse below replaces any response set
				' inside the If.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransactions", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedPaymentGatewayTransactionGet"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Success, 2, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedPaymentGatewayTransactionGet"))

			Catch _sqlExp As SqlException

				' Handles SqlExceptions from Open, the procedure call or row reading.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransactions", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedPaymentGatewayTransactionGet"))

				' Set the result object.
				_Result.SetResponse(ResponseStatus.Failure, 3, _
									"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
									"Generic", _
									String.Format("storedprocedurename={0}", "Billing_FormBasedPaymentGatewayTransactionGet"))

				' Logs every SqlError in the exception.
				Dim _sqlError As SqlError
				For Each _sqlError In _sqlExp.Errors
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayTransactions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
				Next

				' The account id is formatted into the message alongside the stack trace.
				_Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve FormBasedPaymentGatewayTransaction (FormBasedPaymentGatewayTransactionId: {0} : {1}", AccountID_param, _sqlExp.StackTrace)

			Finally

				' Releases the reader on every path once one was supplied.
				If Not (_DataReader Is Nothing) Then
					_DataReader.Dispose()
				End If

				' Closes the connection only when it is open.
				If (_Connection.State = ConnectionState.Open) Then
					_Connection.Close()
					_Connection.Dispose()
				End If

			End Try

			' Return the result.
			Return _Result

		End Function


		' <summary>
		' This method saves a new or updated FormBasedPaymentGatewayTransaction to the database.
		' </summary>
		Public Function Save(ByRef FormBasedPaymentGatewayTransactionRef As FormBasedPaymentGatewayTransaction) As Result

			' Declare the return object.
			Dim _Result As New Result()

			' Declare the local variables
			Dim _Connection As New SqlConnection()
			' Collects parameter text for the debug log lines only.
			Dim _sqlStreamBuilder As New StringBuilder()
			' Receives the final output argument of whichever wrapper runs; Save never reads it
			' afterwards.
			Dim _formbasedpaymentgatewaytransaction_id As Integer

			' Logged on every call, even when neither flag is set and nothing is written.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save FormBasedPaymentGatewayTransaction data to the database.")

			' IsNew is checked first and selects the add procedure; only when it is False is
			' IsDirty checked. When both flags are False, no connection is opened and the Result
			' is returned as constructed.
			If FormBasedPaymentGatewayTransactionRef.IsNew Then
				' Initialise.
				_Connection.ConnectionString = Helm.Core.Data.HelmData.GetInstance().GetConnStr()

				Try
					' This text covers only some of the values sent; it is used for the log and
					' nothing else.
					_sqlStreamBuilder.AppendFormat("(@TransactionId: {0}, @AccountFormBasedPaymentGatewayId: {1}, @AccountId {2}, @Amount {3}", _
												   FormBasedPaymentGatewayTransactionRef.TransactionId, _
												   FormBasedPaymentGatewayTransactionRef.AccountFormBasedPaymentGatewayId, _
												   FormBasedPaymentGatewayTransactionRef.AccountId, _
												   FormBasedPaymentGatewayTransactionRef.Amount)

					_sqlStreamBuilder.AppendFormat("CreationDate: {0})", FormBasedPaymentGatewayTransactionRef.CreationDateUTC.Ticks)

					' Open the connection and execute the Query.
					_Connection.Open()

					' Logs the add parameters just before the call.
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure {0} with parameters {1}.", "Billing_FormBasedPaymentGatewayTransactionAdd", _sqlStreamBuilder.ToString()))
					' Sends gateway id, account id, a void integer value, amount, description,
					' creation ticks and the auto-allocate flag. TransactionId is passed as an
					' argument after them, so its value is read when the call is made.
					Dim _return_value As Integer = BillingDB.Billing_FormBasedPaymentGatewayTransactionAdd(_Connection, _
																											  FormBasedPaymentGatewayTransactionRef.AccountFormBasedPaymentGatewayId, _
																											  FormBasedPaymentGatewayTransactionRef.AccountId, _
																											  Structures.VoidValue.VoidInteger, _
																											  FormBasedPaymentGatewayTransactionRef.Amount, _
																											  FormBasedPaymentGatewayTransactionRef.TransactionDescription, _
																											  FormBasedPaymentGatewayTransactionRef.CreationDateUTC.Ticks, _
																											  FormBasedPaymentGatewayTransactionRef.AutoAllocateMoney, _
																											  FormBasedPaymentGatewayTransactionRef.TransactionId, _
																											  _formbasedpaymentgatewaytransaction_id)

					' Only a zero return value clears the flags; any other value leaves IsNew
					' True, so the next Save tries the add again.
					If (_return_value = 0) Then
						Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedPaymentGatewayTransactionAdd"))

						' Set the result object.
						_Result.SetResponse(ResponseStatus.Success, 2, _
											"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
											"Generic", _
											String.Format("storedprocedurename={0}", "Billing_FormBasedPaymentGatewayTransactionAdd"))

						' Set the result object payload to be the new TransactionId.
						_Result.SetInteger(FormBasedPaymentGatewayTransactionRef.TransactionId)

						' Clearing both flags means a second Save with no further changes does
						' nothing, and the update branch runs only after IsDirty is set again.
						FormBasedPaymentGatewayTransactionRef.IsNew = False
						FormBasedPaymentGatewayTransactionRef.IsDirty = False
					End If

				Catch _sqlExp As SqlException

					' On failure the flags keep their values, so a later Save repeats the add.
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedPaymentGatewayTransactionAdd"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Failure, 3, _
										"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
										"Generic", _
										String.Format("storedprocedurename={0}", "Billing_FormBasedPaymentGatewayTransactionAdd"))

					' Each SqlError from the add is logged separately.
					Dim _sqlError As SqlError
					For Each _sqlError In _sqlExp.Errors
						Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
					Next

					' Only the stack trace is kept in AdvancedErrors.
					_Result.AdvancedErrors = String.Format("An exception occurred while attempting to add an FormBasedPaymentGatewayTransaction: {0}", _sqlExp.StackTrace)

				Finally

					' Closes the add connection only if it was opened.
					If (_Connection.State = ConnectionState.Open) Then
						_Connection.Close()
						_Connection.Dispose()
					End If

				End Try

			ElseIf FormBasedPaymentGatewayTransactionRef.IsDirty Then

				' Initialise.
				_Connection.ConnectionString = Helm.Core.Data.HelmData.GetInstance().GetConnStr()

				' Only SqlException is caught, the same as in the add branch.
				Try

					' The update sends only TransactionId, TransactionDescription and the
					' last-modified ticks, so changes to other fields are not written by this
					' branch.
					_sqlStreamBuilder.AppendFormat("(@TransactionId: {0}, @TransactionDescription: {1}, ", _
												   FormBasedPaymentGatewayTransactionRef.TransactionId, _
												   FormBasedPaymentGatewayTransactionRef.TransactionDescription)
					_sqlStreamBuilder.AppendFormat("@LastModifiedDate: {0})", FormBasedPaymentGatewayTransactionRef.CreationDateUTC.Ticks)

					' Open the connection and execute the Query.
					_Connection.Open()

					' Logs the update parameter text before the call.
					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure {0} with parameters {1}.", "Billing_FormBasedPaymentGatewayTransactionUpdate", _sqlStreamBuilder.ToString()))
					' The record is identified by TransactionId; the object's LastModifiedDateUTC
					' ticks are stored as they are, and this call does not refresh them.
					Dim _return_value As Integer = BillingDB.Billing_FormBasedPaymentGatewayTransactionUpdate(_Connection, _
																												 FormBasedPaymentGatewayTransactionRef.TransactionId, _
																												 FormBasedPaymentGatewayTransactionRef.TransactionDescription, _
																												 FormBasedPaymentGatewayTransactionRef.LastModifiedDateUTC.Ticks, _
																												 _formbasedpaymentgatewaytransaction_id)
					' A non-zero return value leaves IsDirty True, so the update is attempted
					' again on the next Save.
					If (_return_value = 0) Then
						Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The stored procedure {0} executed successfully.", "Billing_FormBasedPaymentGatewayTransactionUpdate"))

						' Set the result object.
						_Result.SetResponse(ResponseStatus.Success, 2, _
											"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
											"Generic", _
											String.Format("storedprocedurename={0}", "Billing_FormBasedPaymentGatewayTransactionUpdate"))

						' Set the result object payload to be the TransactionId.
						_Result.SetInteger(FormBasedPaymentGatewayTransactionRef.TransactionId)

						' Setting IsNew here as well leaves the object in the same state as after
						' a successful add.
						FormBasedPaymentGatewayTransactionRef.IsNew = False
						FormBasedPaymentGatewayTransactionRef.IsDirty = False
					End If

				Catch _sqlExp As SqlException

					' On failure the object stays dirty.
					Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The stored procedure {0} failed with the following exceptions...", "Billing_FormBasedPaymentGatewayTransactionUpdate"))

					' Set the result object.
					_Result.SetResponse(ResponseStatus.Failure, 3, _
										"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
										"Generic", _
										String.Format("storedprocedurename={0}", "Billing_FormBasedPaymentGatewayTransactionUpdate"))

					' Logs each SqlError from the update.
					Dim _sqlError As SqlError
					For Each _sqlError In _sqlExp.Errors
						Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
					Next

					' Only the stack trace goes into AdvancedErrors.
					_Result.AdvancedErrors = String.Format("An exception occurred while attempting to update an FormBasedPaymentGatewayTransaction: {0}", _sqlExp.StackTrace)

				Finally

					' Releases the update connection only if it was opened.
					If (_Connection.State = ConnectionState.Open) Then
						_Connection.Close()
						_Connection.Dispose()
					End If

				End Try

			End If

			' Return the result.
			Return _Result

		End Function

#End Region


	End Class

#End Region

End Namespace

#End Region
