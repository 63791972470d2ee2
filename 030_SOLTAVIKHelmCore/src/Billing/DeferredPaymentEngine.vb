' Reads and writes deferred-payment records, and the links between a deferred payment and its
' invoices or orders, through BillingDB stored-procedure wrappers, behind one lazily created
' engine obtained from GetInstance. Each method that calls a wrapper opens its own SqlConnection
' from BillingData's connection string and treats a wrapper return value of 0 as success. Outcomes
' go back in a Result, which is marked Failure with SqlError details logged when a SqlException is
' caught. Readers turn tick-count columns into UTC DateTime values and add built Invoice, Order or
' DeferredPayment objects to caller-supplied collections. Save chooses the add or update procedure
' from the object's IsNew and IsDirty flags.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Collections
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing
	''' <summary>
	''' Holds no per-call state: every method builds its own connection, reader and Result, so the
	''' only field that outlives a call is the shared engine reference.
	''' </summary>
	Friend NotInheritable Class DeferredPaymentEngine

		''' <summary>
		''' Passed as the class argument to every Log call so log lines can be filtered by this
		''' engine.
		''' </summary>
		Private Const ClassName As String = "DeferredPaymentEngine"

		''' <summary>
		''' Set once by GetInstance on first use and returned on every later call.
		''' </summary>
		Private Shared _engine As DeferredPaymentEngine

		''' <summary>
		''' Private so that instances can only be obtained through GetInstance.
		''' </summary>
		Private Sub New()
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
		End Sub 'New

		''' <summary>
		''' Creates the engine on the first call and returns that same object from then on; callers
		''' never construct it directly.
		''' </summary>
		Friend Shared Function GetInstance() As DeferredPaymentEngine
			If (_engine Is Nothing) Then
				_engine = New DeferredPaymentEngine
			End If
			Return _engine
		End Function 'GetInstance


		''' <summary>
		''' Removes the link between one deferred payment and one invoice, identified by
		''' DeferredPaymentId and InvoiceId. A wrapper return value other than 0 raises nothing and
		''' sets nothing, so the caller gets the Result exactly as it was constructed.
		''' </summary>
		Friend Function DeleteDeferredPaymentInvoice(ByRef DeferredPaymentRef As SOLTAVIK.Helm.Core.Billing.DeferredPayment, ByRef InvoiceRef As SOLTAVIK.Helm.Core.Billing.Invoice) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim d As Integer
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			Dim sql As New StringBuilder

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentInvoice", "Attempting to delete Deferred Payment Invoice data from the database.")

			' The connection string is read fresh from BillingData on each call rather than cached
			' in this engine.
			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				' This text is only for the debug log; the ids go to the procedure as separate
				' arguments, not through this string.
				sql.AppendFormat("(@DefferedPaymentId: {0}, @InvoiceId: {1}, ", DeferredPaymentRef.DeferredPaymentId, InvoiceRef.InvoiceId)

				' If Open throws a SqlException the catch block reports it, and the connection
				' state stays closed, so the Finally block does nothing.
				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentInvoice", String.Format("Executing stored procedure Billing_DeferredPayment_InvoiceDelete with parameters {0}.", sql.ToString))

				' The trailing argument d is passed by the wrapper's signature; its value isn't
				' read anywhere in this method.
				ReturnValue = BillingDB.Billing_DeferredPayment_InvoiceDelete(conn, DeferredPaymentRef.DeferredPaymentId, InvoiceRef.InvoiceId, d)

				' Only a zero return is treated as success; the Result status and code 2 identify
				' the procedure that ran through the last argument.
				If (ReturnValue = 0) Then

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentInvoice", "The stored procedure Billing_DeferredPayment_InvoiceDelete executed successfully.")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_InvoiceDelete")
				End If

			Catch ex As SqlException
				' Only SqlException is handled here; any other exception type passes out of the
				' method once the Finally block has run.
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentInvoice", "The stored procedure Billing_DeferredPayment_InvoiceDelete failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_InvoiceDelete")

				' A single SqlException can carry several SqlError entries, so each one is logged
				' with its procedure, number and message.
				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentInvoice", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				' AdvancedErrors receives both the exception message and its stack trace, unlike
				' the Get methods below, which record only the stack trace.
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Deferred Payment Invoice: {0}:- {1}", ex.Message, ex.StackTrace)

			Finally

				' Close and Dispose run only when the connection actually reached the Open state,
				' so a failed Open leaves nothing to release here.
				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			' Returned in every path: Success, Failure from a SqlException, or an unset Result
			' when the procedure returned a non-zero value.
			Return msg
		End Function 'DeleteDeferredPaymentInvoice


		''' <summary>
		''' Same flow as DeleteDeferredPaymentInvoice, but removes the link to an order, passing
		''' OrderRef.OrderId to Billing_DeferredPayment_OrderDelete.
		''' </summary>
		Friend Function DeleteDeferredPaymentOrder(ByRef DeferredPaymentRef As SOLTAVIK.Helm.Core.Billing.DeferredPayment, ByRef OrderRef As SOLTAVIK.Helm.Core.Billing.Order) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim d As Integer
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			Dim sql As New StringBuilder

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentOrder", "Attempting to delete Deferred Payment Order data from the database.")

			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				' Log-only text; the ids reach the procedure as separate arguments below.
				sql.AppendFormat("(@DefferedPaymentId: {0}, @OrderId: {1}, ", DeferredPaymentRef.DeferredPaymentId, OrderRef.OrderId)

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentOrder", String.Format("Executing stored procedure Billing_DeferredPayment_OrderDelete with parameters {0}.", sql.ToString))


				ReturnValue = BillingDB.Billing_DeferredPayment_OrderDelete(conn, DeferredPaymentRef.DeferredPaymentId, OrderRef.OrderId, d)

				' A non-zero return leaves the Result unset, so callers should not assume a
				' Failure status means the only way this can go wrong.
				If (ReturnValue = 0) Then

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentOrder", "The stored procedure Billing_DeferredPayment_OrderDelete executed successfully.")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_OrderDelete")
				End If

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentOrder", "The stored procedure Billing_DeferredPayment_OrderDelete failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_OrderDelete")

				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteDeferredPaymentOrder", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Deferred Payment Order: {0}:- {1}", ex.Message, ex.StackTrace)

			Finally

				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			Return msg
		End Function 'DeleteDeferredPaymentOrder

		''' <summary>
		''' Links a deferred payment to an invoice and stamps the link with a creation time taken as
		''' UTC ticks.
		''' </summary>
		Friend Function CreateDeferredPaymentInvoice(ByRef DeferredPaymentRef As SOLTAVIK.Helm.Core.Billing.DeferredPayment, ByRef InvoiceRef As SOLTAVIK.Helm.Core.Billing.Invoice) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim d As Integer
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			Dim sql As New StringBuilder

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentInvoice", "Attempting to save Deferred Payment Invoice data to the database.")

			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				sql.AppendFormat("(@DefferedPaymentId: {0}, @InvoiceId: {1}, ", DeferredPaymentRef.DeferredPaymentId, InvoiceRef.InvoiceId)
				' DateTime.UtcNow.Ticks is read here and again in the procedure call, so the
				' logged creation time and the stored one can differ by the time between the two
				' reads.
				sql.AppendFormat("@CreationDate: {0})", DateTime.UtcNow.Ticks)

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentInvoice", String.Format("Executing stored procedure Billing_DeferredPayment_InvoiceAdd with parameters {0}.", sql.ToString))


				' The creation date is passed as a tick count; 10,000,000 ticks make one second,
				' so 864,000,000,000 ticks is exactly one day.
				ReturnValue = BillingDB.Billing_DeferredPayment_InvoiceAdd(conn, DeferredPaymentRef.DeferredPaymentId, InvoiceRef.InvoiceId, DateTime.UtcNow.Ticks, d)

				' On success nothing is written back to DeferredPaymentRef or InvoiceRef; the
				' Result is the only output.
				If (ReturnValue = 0) Then

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentInvoice", "The stored procedure Billing_DeferredPayment_InvoiceAdd executed successfully.")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_InvoiceAdd")
				End If

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentInvoice", "The stored procedure Billing_DeferredPayment_InvoiceAdd failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_InvoiceAdd")

				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentInvoice", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to add a Deferred Payment Invoice: {0}:- {1}", ex.Message, ex.StackTrace)

			Finally

				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			Return msg
		End Function 'CreateDeferredPaymentInvoice

		''' <summary>
		''' Order counterpart of CreateDeferredPaymentInvoice, linking by OrderRef.OrderId through
		''' Billing_DeferredPayment_OrderAdd.
		''' </summary>
		Friend Function CreateDeferredPaymentOrder(ByRef DeferredPaymentRef As SOLTAVIK.Helm.Core.Billing.DeferredPayment, ByRef OrderRef As SOLTAVIK.Helm.Core.Billing.Order) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim d As Integer
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			Dim sql As New StringBuilder

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentOrder", "Attempting to save Deferred Payment Order data to the database.")

			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				sql.AppendFormat("(@DefferedPaymentId: {0}, @OrderId: {1}, ", DeferredPaymentRef.DeferredPaymentId, OrderRef.OrderId)
				' Separate UtcNow read from the one passed below, so the two tick values may not
				' match exactly.
				sql.AppendFormat("@CreationDate: {0})", DateTime.UtcNow.Ticks)

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentOrder", String.Format("Executing stored procedure Billing_DeferredPayment_OrderAdd with parameters {0}.", sql.ToString))


				' Stored creation time is this second reading of the clock, not the value written
				' to the log.
				ReturnValue = BillingDB.Billing_DeferredPayment_OrderAdd(conn, DeferredPaymentRef.DeferredPaymentId, OrderRef.OrderId, DateTime.UtcNow.Ticks, d)

				If (ReturnValue = 0) Then

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentOrder", "The stored procedure Billing_DeferredPayment_OrderAdd executed successfully.")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_OrderAdd")
				End If

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentOrder", "The stored procedure Billing_DeferredPayment_OrderAdd failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_OrderAdd")

				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateDeferredPaymentOrder", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to add a Deferred Payment Order: {0}:- {1}", ex.Message, ex.StackTrace)

			Finally

				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			Return msg
		End Function 'CreateDeferredPaymentOrder


		''' <summary>
		''' Appends every invoice linked to DeferredPaymentId to the caller's collection.
		''' InvoicesRef must already exist on entry, because, unlike GetOrders, this method does not
		''' create one when it is Nothing; existing items are kept and new ones are added after
		''' them.
		''' </summary>
		Friend Function GetInvoices(ByVal DeferredPaymentId As Integer, ByRef InvoicesRef As SOLTAVIK.Helm.Core.Billing.InvoiceCollection) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			' Starts as Nothing so the Finally block can tell whether the wrapper ever handed back
			' a reader.
			Dim dr As IDataReader = Nothing
			Dim item As Invoice = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "Attempting to retrieve Deferred Payment Invoices from the database.")

			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", String.Format("Executing stored procedure Billing_DeferredPayment_InvoicesGet with parameters (@DeferredPaymentId: {0}).", DeferredPaymentId))

				' The wrapper returns the reader through dr; it is read only when the return value
				' is 0.
				ReturnValue = BillingDB.Billing_DeferredPayment_InvoicesGet(conn, DeferredPaymentId, dr)
				If (ReturnValue = 0) Then

					' Every column read below must be non-null: CType on a DBNull value raises
					' InvalidCastException, which is not a SqlException and so leaves the method
					' uncaught, possibly with some invoices already added.
					While dr.Read()
						Dim InvoiceId As Integer = CType(dr("InvoiceId"), Integer)
						Dim AccountId As Integer = CType(dr("AccountId"), Integer)
						Dim InvoiceReferenceNumber As Integer = CType(dr("InvoiceReferenceNumber"), Integer)
						Dim InvoiceReferenceText As String = CType(dr("InvoiceReferenceText"), String)
						' Dates are stored as Long tick counts and rebuilt with DateTimeKind.Utc;
						' a stored value of 0 becomes DateTime.MinValue rather than an error.
						Dim DueDateUTC As DateTime = New DateTime(CType(dr("DueDate"), Long), DateTimeKind.Utc)
						Dim NetAmount As Decimal = CType(dr("NetAmount"), Decimal)
						Dim TaxAmount As Decimal = CType(dr("TaxAmount"), Decimal)
						Dim DiscountAmount As Decimal = CType(dr("DiscountAmount"), Decimal)
						Dim GrossAmount As Decimal = CType(dr("GrossAmount"), Decimal)
						Dim DiscountPercentage As Decimal = CType(dr("DiscountPercentage"), Decimal)
						Dim PromotionCode As String = CType(dr("PromotionCode"), String)
						Dim PromotionAccountId As Integer = CType(dr("PromotionAccountId"), Integer)
						Dim PromotionAmount As Decimal = CType(dr("PromotionAmount"), Decimal)
						Dim PromotionPercentage As Decimal = CType(dr("PromotionPercentage"), Decimal)
						Dim TaxApplies As Boolean = CType(dr("TaxApplies"), Boolean)
						Dim TaxBandName As String = CType(dr("TaxBandName"), String)
						Dim TaxRate As Decimal = CType(dr("TaxRate"), Decimal)
						Dim IsPaid As Boolean = CType(dr("IsPaid"), Boolean)
						' The reminder date is converted the same way, so an invoice with no
						' reminder yet comes back with whatever tick value the row holds, 0 giving
						' DateTime.MinValue.
						Dim LastPaymentReminderDateUTC As DateTime = New DateTime(CType(dr("LastPaymentReminderDate"), Long), DateTimeKind.Utc)
						Dim CreationDateUTC As DateTime = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
						Dim LastModifiedDateUTC As DateTime = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)

						item = New Invoice(InvoiceId, AccountId, InvoiceReferenceNumber, InvoiceReferenceText, DueDateUTC, NetAmount, TaxAmount, DiscountAmount, GrossAmount, DiscountPercentage, PromotionCode, PromotionAccountId, PromotionAmount, PromotionPercentage, TaxApplies, TaxBandName, TaxRate, IsPaid, LastPaymentReminderDateUTC, CreationDateUTC, LastModifiedDateUTC)
						' Rows are added in the order the procedure returns them; no sorting or
						' duplicate check happens here.
						InvoicesRef.Add(item)
					End While
					' The reader is closed before the success log so the Result is only marked
					' Success after every row has been consumed.
					dr.Close()

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "The stored procedure Billing_DeferredPayment_InvoicesGet executed successfully.")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_InvoicesGet")
				End If

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "The stored procedure Billing_DeferredPayment_InvoicesGet failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_InvoicesGet")

				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				' Records the DeferredPaymentId and the stack trace but not the exception message.
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Invoices for Deferred Payment Id {0}): {1}", DeferredPaymentId, ex.StackTrace)

			Finally
				' The reader is disposed before the connection is closed, so it is released while
				' its connection is still available.
				If (Not (dr) Is Nothing) Then
					dr.Dispose()
				End If

				If (conn.State = ConnectionState.Open) Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			' An empty result set still yields Success with the collection unchanged.
			Return (msg)
		End Function 'GetInvoices


		''' <summary>
		''' Appends every order linked to DeferredPaymentId to OrdersRef, creating the collection
		''' first when the caller passes Nothing.
		''' </summary>
		Friend Function GetOrders(ByVal DeferredPaymentId As Integer, ByRef OrdersRef As SOLTAVIK.Helm.Core.Billing.OrderCollection) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			Dim dr As IDataReader = Nothing
			Dim item As Order = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", "Attempting to retrieve Deferred Payment Orders from the database.")

			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				' Because OrdersRef is ByRef, a collection created here is the one the caller sees
				' after the method returns.
				If (OrdersRef Is Nothing) Then
					OrdersRef = New OrderCollection
				End If

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", String.Format("Executing stored procedure Billing_DeferredPayments_OrdersGet with parameters (@DeferredPaymentId: {0}).", DeferredPaymentId))

				' The log line above names Billing_DeferredPayments_OrdersGet, while the wrapper
				' called is Billing_DeferredPayment_OrdersGet; search logs by both when tracing
				' this call.
				ReturnValue = BillingDB.Billing_DeferredPayment_OrdersGet(conn, DeferredPaymentId, dr)
				If (ReturnValue = 0) Then

					While dr.Read()
						Dim OrderId As Integer = CType(dr("OrderId"), Integer)
						Dim ResellerId As Integer = CType(dr("ResellerId"), Integer)
						Dim AccountId As Integer = CType(dr("AccountId"), Integer)
						Dim FriendlyName As String = CType(dr("FriendlyName"), String)
						' Status is read as a Byte, so the column must hold a value that converts
						' to 0 through 255.
						Dim Status As Byte = CType(dr("Status"), Byte)
						Dim NetAmount As Decimal = CType(dr("NetAmount"), Decimal)
						Dim DiscountAmount As Decimal = CType(dr("DiscountAmount"), Decimal)
						Dim DiscountPercentage As Decimal = CType(dr("DiscountPercentage"), Decimal)
						Dim PromotionCode As String = CType(dr("PromotionCode"), String)
						Dim PromotionAmount As Decimal = CType(dr("PromotionAmount"), Decimal)
						Dim PromotionPercentage As Decimal = CType(dr("PromotionPercentage"), Decimal)
						Dim TaxBandName As String = CType(dr("TaxBandName"), String)
						Dim TaxRate As Decimal = CType(dr("TaxRate"), Decimal)
						Dim TaxAmount As Decimal = CType(dr("TaxAmount"), Decimal)
						Dim GrossAmount As Decimal = CType(dr("GrossAmount"), Decimal)
						Dim CreationDateUTC As DateTime = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
						Dim LastModifiedDateUTC As DateTime = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)

						item = New Order(OrderId, ResellerId, AccountId, FriendlyName, Status, NetAmount, DiscountAmount, DiscountPercentage, PromotionCode, PromotionAmount, PromotionPercentage, TaxBandName, TaxRate, TaxAmount, GrossAmount, CreationDateUTC, LastModifiedDateUTC)
						OrdersRef.Add(item)
					End While
					' Closing here, inside the success branch, happens only when rows were read;
					' on other paths the Finally block disposes the reader.
					dr.Close()

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", "The stored procedure Billing_DeferredPayment_OrdersGet executed successfully.")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_OrdersGet")
				End If

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", "The stored procedure Billing_DeferredPayment_OrdersGet failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPayment_OrdersGet")

				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Deferred Payment Orders for Deferred Payment Id: {0}: {1}", DeferredPaymentId, ex.StackTrace)

			Finally
				If (Not (dr) Is Nothing) Then
					dr.Dispose()
				End If

				If (conn.State = ConnectionState.Open) Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			Return (msg)
		End Function 'GetOrders


		''' <summary>
		''' Builds a new DeferredPayment in memory and persists it through the object's own Save
		''' method. Identity -1 and empty Description and StatusDescription are placeholders
		''' supplied here, and both dates start as the same UTC instant.
		''' </summary>
		Friend Function Create(ByVal AccountId As Integer, ByVal DeferredPaymentTypeId As Integer, ByVal DeferredPaymentStatusId As Integer, ByVal Amount As Decimal, ByVal Paid As Boolean, ByVal PaymentRef As String, ByVal Notes As String, ByRef DeferredPaymentRef As SOLTAVIK.Helm.Core.Billing.DeferredPayment) As SOLTAVIK.Helm.Response.Result
			Dim CreationDateUTC As DateTime
			Dim msg As SOLTAVIK.Helm.Response.Result = Nothing
			' One clock reading is used for both creation and last-modified dates, so a new record
			' starts with the two equal.
			CreationDateUTC = DateTime.UtcNow

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Deferred Payment Type.")

			Try

				' DeferredPaymentRef is replaced even if Save later fails, so the caller always
				' receives the new unsaved object.
				DeferredPaymentRef = New SOLTAVIK.Helm.Core.Billing.DeferredPayment(-1, AccountId, DeferredPaymentTypeId, DeferredPaymentStatusId, "", "", Amount, Paid, PaymentRef, Notes, CreationDateUTC, CreationDateUTC)
				' msg is whatever the object's Save returns, so its status and code come from that
				' call rather than from this method.
				msg = DeferredPaymentRef.Save()
				' Both branches only log; the Result from Save is returned unchanged either way.
				If (msg.Status = ResponseStatus.Success) Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Deferred Payment Type (Identity: {0}, Friendly Name: {1}) for Account Id {2}.", DeferredPaymentRef.DeferredPaymentId, DeferredPaymentRef.Amount.ToString, DeferredPaymentRef.AccountId))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Deferred Payment Type {0} for Account Id {1}.", Amount, AccountId))
				End If
			Catch e As Exception
				' Unlike the other methods, this catches every exception type, not just
				' SqlException.
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Deferred Payment Type.", e.Message))

				msg = New SOLTAVIK.Helm.Response.Result
				' Failure here uses code 1 and no procedure name, which tells it apart from the
				' code-3 failures raised by the stored-procedure methods.
				msg.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				msg.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Deferred Payment Type: {0}.", e.StackTrace)
			End Try

			Return (msg)
		End Function 'Create


		''' <summary>
		''' Loads one deferred payment by id into DeferredPaymentRef.
		''' </summary>
		Friend Function GetDeferredPayment(ByVal DeferredPaymentId As Integer, ByRef DeferredPaymentRef As SOLTAVIK.Helm.Core.Billing.DeferredPayment) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			Dim dr As IDataReader = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayment", "Attempting to retrieve a Deferred Payment Type from the database.")

			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayment", String.Format("Executing stored procedure Billing_DeferredPaymentGet with parameters (@DeferredPaymentId: {0}).", DeferredPaymentId))

				' The reader comes back through dr; if the procedure returns non-zero the reader
				' is not touched and the Result stays unset.
				ReturnValue = BillingDB.Billing_DeferredPaymentGet(conn, DeferredPaymentId, dr)
				If (ReturnValue = 0) Then

					' Only the first row is used; any further rows are ignored.
					If (dr.Read()) Then
						Dim DeferredPaymentId2 As Integer = CType(dr("DeferredPaymentId"), Integer)
						Dim AccountId As Integer = CType(dr("AccountId"), Integer)
						Dim DeferredPaymentTypeId As Integer = CType(dr("DeferredPaymentTypeId"), Integer)
						Dim DeferredPaymentStatusId As Integer = CType(dr("DeferredPaymentStatusId"), Integer)
						Dim Description As String = CType(dr("Description"), String)
						Dim StatusDescription As String = CType(dr("StatusDescription"), String)
						Dim Amount As Decimal = CType(dr("Amount"), Decimal)
						Dim Paid As Boolean = CType(dr("Paid"), Boolean)
						Dim PaymentRef As String = CType(dr("PaymentRef"), String)
						Dim Notes As String = CType(dr("Notes"), String)
						Dim CreationDateUTC As DateTime = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
						Dim LastModifiedDateUTC As DateTime = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)

						' When no row matches, DeferredPaymentRef keeps whatever value the caller
						' passed in, yet the method still reports Success below, so callers must
						' check the reference rather than the status.
						DeferredPaymentRef = New SOLTAVIK.Helm.Core.Billing.DeferredPayment(DeferredPaymentId2, AccountId, DeferredPaymentTypeId, DeferredPaymentStatusId, Description, StatusDescription, Amount, Paid, PaymentRef, Notes, CreationDateUTC, LastModifiedDateUTC)
					End If
					dr.Close()

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayment", "The stored procedure Billing_DeferredPaymentGet executed successfully.")
					' Success means the procedure ran, not that a record was found.
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentGet")
				End If

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayment", "The stored procedure Billing_DeferredPaymentGet failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentGet")

				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayment", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Deferred Payment Type Id: {0}: {1}", DeferredPaymentId, ex.StackTrace)

			Finally
				If (Not (dr) Is Nothing) Then
					dr.Dispose()
				End If

				If (conn.State = ConnectionState.Open) Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			Return (msg)
		End Function 'GetDeferredPayment


		''' <summary>
		''' Appends the account's deferred payments to DeferredPaymentsRef, creating the collection
		''' when Nothing is passed.
		''' </summary>
		Friend Function GetDeferredPayments(ByVal AccountId As Integer, ByVal GetChildren As Boolean, ByRef DeferredPaymentsRef As SOLTAVIK.Helm.Core.Billing.DeferredPaymentCollection) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			Dim dr As IDataReader = Nothing
			Dim item As DeferredPayment = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayments", "Attempting to retrieve Deferred Payment Types from the database.")

			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				' ByRef lets a collection created here reach the caller.
				If (DeferredPaymentsRef Is Nothing) Then
					DeferredPaymentsRef = New DeferredPaymentCollection
				End If

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayments", String.Format("Executing stored procedure Billing_DeferredPaymentsGet with parameters (@AccountId: {0}).", AccountId))

				' GetChildren is passed straight to the procedure; the log line above records only
				' AccountId, not this flag.
				ReturnValue = BillingDB.Billing_DeferredPaymentsGet(conn, AccountId, GetChildren, dr)
				If (ReturnValue = 0) Then

					' Each row must have non-null values in every column read below, since CType
					' on DBNull throws InvalidCastException and that exception is not caught here.
					While dr.Read()
						Dim DeferredPaymentId As Integer = CType(dr("DeferredPaymentId"), Integer)
						Dim AccountId2 As Integer = CType(dr("AccountId"), Integer)
						Dim DeferredPaymentTypeId As Integer = CType(dr("DeferredPaymentTypeId"), Integer)
						Dim DeferredPaymentStatusId As Integer = CType(dr("DeferredPaymentStatusId"), Integer)
						Dim Description As String = CType(dr("Description"), String)
						Dim StatusDescription As String = CType(dr("StatusDescription"), String)
						Dim Amount As Decimal = CType(dr("Amount"), Decimal)
						Dim Paid As Boolean = CType(dr("Paid"), Boolean)
						Dim PaymentRef As String = CType(dr("PaymentRef"), String)
						Dim Notes As String = CType(dr("Notes"), String)
						Dim CreationDateUTC As DateTime = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
						Dim LastModifiedDateUTC As DateTime = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)

						' Objects built from rows carry the stored Description and
						' StatusDescription, unlike the placeholders used by Create.
						item = New SOLTAVIK.Helm.Core.Billing.DeferredPayment(DeferredPaymentId, AccountId2, DeferredPaymentTypeId, DeferredPaymentStatusId, Description, StatusDescription, Amount, Paid, PaymentRef, Notes, CreationDateUTC, LastModifiedDateUTC)
						DeferredPaymentsRef.Add(item)
					End While
					dr.Close()

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayments", "The stored procedure Billing_DeferredPaymentsGet executed successfully.")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentsGet")
				End If

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayments", "The stored procedure Billing_DeferredPaymentsGet failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentsGet")

				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPayments", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Deferred Payment Type's for Account Id: {0}: {1}", AccountId, ex.StackTrace)

			Finally
				If (Not (dr) Is Nothing) Then
					dr.Dispose()
				End If

				If (conn.State = ConnectionState.Open) Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			Return (msg)
		End Function 'GetDeferredPayments


		''' <summary>
		''' Inserts a new record when IsNew is set, updates an existing one when IsDirty is set, and
		''' otherwise does nothing and returns an unset Result. On success both flags are cleared so
		''' a second Save call makes no database call.
		''' </summary>
		Friend Function Save(ByRef DeferredPaymentRef As SOLTAVIK.Helm.Core.Billing.DeferredPayment) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim DeferredPaymentId As Integer
			Dim d As Integer
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection
			Dim sql As New StringBuilder

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Deferred Payment Type data to the database.")

			' The IsNew branch takes priority: IsDirty is not consulted for a new object.
			If (DeferredPaymentRef.IsNew) Then

				conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
				Try

					' Log text only; PaymentRef, Notes and Paid are sent to the procedure but not
					' included in this string.
					sql.AppendFormat("(@AccountId: {0}, @DeferredPaymentTypeId: {1}, ", DeferredPaymentRef.AccountId, DeferredPaymentRef.DeferredPaymentTypeId)
					sql.AppendFormat("@DeferredPaymentStatusId: {0}, Amount: {1} ", DeferredPaymentRef.DeferredPaymentStatusId, DeferredPaymentRef.Amount)
					sql.AppendFormat("@CreationDate: {0})", DeferredPaymentRef.CreationDateUTC.Ticks)

					conn.Open()
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_DeferredPaymentAdd with parameters {0}.", sql.ToString))


					' The new identity comes back through the DeferredPaymentId local as an output
					' argument, and the creation date is sent as ticks.
					ReturnValue = BillingDB.Billing_DeferredPaymentAdd(conn, DeferredPaymentRef.AccountId, DeferredPaymentRef.DeferredPaymentTypeId, DeferredPaymentRef.DeferredPaymentStatusId, DeferredPaymentRef.Amount, DeferredPaymentRef.PaymentRef, DeferredPaymentRef.Notes, DeferredPaymentRef.Paid, DeferredPaymentRef.CreationDateUTC.Ticks, DeferredPaymentId, d)

					If (ReturnValue = 0) Then

						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DeferredPaymentAdd executed successfully.")
						msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentAdd")
						' The new identity is passed back only through the Result;
						' DeferredPaymentRef.DeferredPaymentId is not assigned here.
						msg.SetInteger(DeferredPaymentId)
						' Clearing both flags after the insert means the next Save on this object
						' goes to the update branch only once something marks it dirty again.
						DeferredPaymentRef.IsNew = False
						DeferredPaymentRef.IsDirty = False
					End If

				Catch ex As SqlException
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DeferredPaymentAdd failed with the following exceptions...")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentAdd")

					For Each se In ex.Errors
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
					Next
					msg.AdvancedErrors = String.Format("An exception occurred while attempting to add a Deferred Payment Type: {0}:- {1}", ex.Message, ex.StackTrace)

				Finally

					If conn.State() = ConnectionState.Open Then
						conn.Close()
						conn.Dispose()
					End If
				End Try
			Else

				' An existing object that is not dirty skips the database entirely, leaving msg as
				' constructed.
				If DeferredPaymentRef.IsDirty Then

					conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
					Try

						' Log text only; the update sends PaymentRef, Notes and Paid as well,
						' which this string leaves out.
						sql.AppendFormat("(@DeferredPaymentId: {0}, @AccountId: {1}, ", DeferredPaymentRef.DeferredPaymentId, DeferredPaymentRef.AccountId)
						sql.AppendFormat("@DeferredPaymentTypeId: {0}, @DeferredPaymentStatusId: {1}, Amount: {2},  ", DeferredPaymentRef.DeferredPaymentTypeId, DeferredPaymentRef.DeferredPaymentStatusId, DeferredPaymentRef.Amount)
						sql.AppendFormat("@LastModifiedDate: {0})", DeferredPaymentRef.LastModifiedDateUTC.Ticks)

						conn.Open()
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_DeferredPaymentUpdate with parameters {0}.", sql.ToString))

						' LastModifiedDateUTC is sent as held by the object; this method does not
						' refresh it to the current time before updating.
						ReturnValue = BillingDB.Billing_DeferredPaymentUpdate(conn, DeferredPaymentRef.DeferredPaymentId, DeferredPaymentRef.AccountId, DeferredPaymentRef.DeferredPaymentTypeId, DeferredPaymentRef.DeferredPaymentStatusId, DeferredPaymentRef.Amount, DeferredPaymentRef.PaymentRef, DeferredPaymentRef.Notes, DeferredPaymentRef.Paid, DeferredPaymentRef.LastModifiedDateUTC.Ticks, d)

						If (ReturnValue = 0) Then

							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DeferredPaymentUpdate executed successfully.")
							msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentUpdate")
							' The existing identity is echoed back through the Result so callers
							' read the id the same way after an insert or an update.
							msg.SetInteger(DeferredPaymentRef.DeferredPaymentId)
							DeferredPaymentRef.IsNew = False
							DeferredPaymentRef.IsDirty = False
						End If

					Catch ex As SqlException
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DeferredPaymentUpdate failed with the following exceptions...")
						msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentUpdate")

						For Each se In ex.Errors
							Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
						Next
						msg.AdvancedErrors = String.Format("An exception occurred while attempting to update a Deferred Payment Type: {0}:- {1}", ex.Message, ex.StackTrace)

					Finally

						If conn.State = ConnectionState.Open Then
							conn.Close()
							conn.Dispose()
						End If
					End Try
				End If
			End If

			' Returns an unset Result when the object was neither new nor dirty or when either
			' procedure returned non-zero.
			Return msg
		End Function 'Save


		''' <summary>
		''' Deletes the record with DeferredPaymentRef.DeferredPaymentId; the object itself and its
		''' IsNew and IsDirty flags are left as they were.
		''' </summary>
		Friend Function Delete(ByRef DeferredPaymentRef As SOLTAVIK.Helm.Core.Billing.DeferredPayment) As SOLTAVIK.Helm.Response.Result
			Dim msg As New SOLTAVIK.Helm.Response.Result
			Dim d As Integer
			Dim ReturnValue As Integer
			Dim se As SqlError
			Dim conn As New SqlConnection

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Deferred Payment Type from the database.")

			conn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
			Try

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_DeferredPaymentDelete with parameters (@DeferredPaymentId: {0}).", DeferredPaymentRef.DeferredPaymentId))

				' Only the identity is sent; no check is made here for linked invoices or orders
				' before the delete.
				ReturnValue = BillingDB.Billing_DeferredPaymentDelete(conn, DeferredPaymentRef.DeferredPaymentId, d)

				If (ReturnValue = 0) Then

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_DeferredPaymentDelete executed successfully.")
					msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentDelete")
				End If

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_DeferredPaymentDelete failed with the following exceptions...")
				msg.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentDelete")

				For Each se In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
				Next
				' Only the stack trace is kept here, not the exception message.
				msg.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Deferred Payment Type: {0}", ex.StackTrace)

			Finally

				If (conn.State = ConnectionState.Open) Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			' Success is reported whenever the procedure returns 0; nothing here distinguishes
			' deleting an existing record from an id that matched nothing.
			Return msg
		End Function 'Delete


	End Class 'DeferredPaymentEngine
End Namespace 'soltavik.helm.core
