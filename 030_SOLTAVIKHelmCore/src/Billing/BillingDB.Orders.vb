' Wraps the billing stored procedures for order plan costs, orders, payment reminders and plan
' costs as shared functions of the BillingDB partial class, with one function per procedure. Every
' function follows the same path. It builds a SqlCommand on the caller's connection, adds typed
' parameters and a @return return-value parameter, and executes. It then copies any output back
' through ByRef arguments, clears and disposes the command, and returns the procedure's return
' code. Write functions report the server's row count through RecordsAffected. Read functions pass
' back, through dr, whatever Helm4DB.BufferReader makes of the executed reader. The caller opens,
' shares and closes the connection, so it must be open before any call.
Imports System.Data.SqlClient

Namespace Billing

	Partial Friend NotInheritable Class BillingDB

		#Region " Order Plan Cost "

		''' <summary>
		''' Inserts an order plan cost and returns its key through OrderPlanCostId_param. That
		''' argument is sent as InputOutput, so the caller's current value goes in and is
		''' overwritten by the value the procedure sets. For example, a caller passing 0 to a
		''' procedure that assigns 57 ends with OrderPlanCostId_param = 57. Only the order and plan
		''' cost links, the two names and the service type code are sent here. Recurrence, fees,
		''' tax, package and promotion code are sent only by Billing_OrderPlanCostUpdate.
		''' </summary>
		Friend Shared Function Billing_OrderPlanCostAdd( _
			ByRef Connection As SqlConnection, _
			ByVal OrderId_param As Integer, _
			ByVal PlanCostId_param As Integer, _
			ByVal Name_param As String, _
			ByVal ItemName_param As String, _
			ByVal OnlineServiceTypeCode_param As Integer, _
			ByRef OrderPlanCostId_param As Integer, _
			ByRef RecordsAffected As Integer _
		) As Integer

			' A new command is made on every call, so no command or parameter state carries from
			' one call to the next.
			Dim cmd As New SqlCommand

            ' The connection is only read, never opened or closed here. ADO.NET raises
            ' InvalidOperationException at execution if it is not open.
            cmd.Connection = Connection
			cmd.CommandText = "Billing_OrderPlanCostAdd"
			' With StoredProcedure, the command text is just the procedure name and parameters
			' bind by name. Each "@..." string below must therefore match the procedure's
			' parameter name exactly, or the server rejects the call.
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
			cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
			cmd.Parameters("@PlanCostId").Direction = ParameterDirection.Input

			' NVarChar with no size set takes its size from the string sent. If the String
			' argument is Nothing, Value stays Nothing, which SqlClient treats as not supplied
			' rather than NULL. The procedure then uses its default or fails.
			cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
			cmd.Parameters("@Name").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@ItemName", SqlDbType.NVarChar).Value = ItemName_param
			cmd.Parameters("@ItemName").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
			cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@OrderPlanCostId", SqlDbType.Int).Value = OrderPlanCostId_param
			' InputOutput rather than Output, so the caller's value is sent as well as received.
			cmd.Parameters("@OrderPlanCostId").Direction = ParameterDirection.InputOutput

			' @return carries the procedure's RETURN status rather than a result row. A procedure
			' that ends with no explicit RETURN gives 0.
			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' ExecuteNonQuery returns the row count the server reports. It returns -1 when the
			' procedure reports none, for example under SET NOCOUNT ON.
			RecordsAffected = cmd.ExecuteNonQuery()

			' Output values are read only after execution has finished. CInt throws
			' InvalidCastException if the procedure leaves the parameter NULL, because DBNull does
			' not convert to Integer.
			OrderPlanCostId_param = CInt(cmd.Parameters("@OrderPlanCostId").Value)
			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				' Emptying the collection detaches the parameter objects before disposal; the
				' caller's connection is not touched.
				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			Return ReturnValue

		End Function

		''' <summary>
		''' Deletes one order plan cost by key. This method does not inspect RecordsAffected or the
		''' return code, so deciding what a missing key means is left to the caller.
		''' </summary>
		Friend Shared Function Billing_OrderPlanCostDelete( _
			ByRef Connection As SqlConnection, _
			ByVal OrderPlanCostId_param As Integer, _
			ByRef RecordsAffected As Integer _
		) As Integer

			Dim cmd As New SqlCommand

            cmd.Connection = Connection
			cmd.CommandText = "Billing_OrderPlanCostDelete"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@OrderPlanCostId", SqlDbType.Int).Value = OrderPlanCostId_param
			cmd.Parameters("@OrderPlanCostId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' RecordsAffected of 0 here means the procedure reported no rows changed, as opposed
			' to -1, which means it reported no count at all.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			Return ReturnValue

		End Function

		''' <summary>
		''' Opens a reader over one order plan cost. The caller owns dr and must close it.
		''' </summary>
		Friend Shared Function Billing_OrderPlanCostGet( _
			ByRef Connection As SqlConnection, _
			ByVal OrderPlanCostId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

			' The same command pattern as the write functions, except that dr is the result and
			' there is no row count.
			Dim cmd As New SqlCommand

            cmd.Connection = Connection
			cmd.CommandText = "Billing_OrderPlanCostGet"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@OrderPlanCostId", SqlDbType.Int).Value = OrderPlanCostId_param
			cmd.Parameters("@OrderPlanCostId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' ExecuteReader runs the procedure with default behaviour, so closing a reader does
			' not close the shared connection. dr receives what Helm4DB.BufferReader returns, not
			' the live SqlDataReader itself.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			' This read comes after the BufferReader call because SqlClient fills return and
			' output values only once a reader's results are finished and it is closed. Reading
			' @return before that point would not give the procedure's status.
			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			Return ReturnValue

		End Function

		Friend Shared Function Billing_OrderPlanCostsGet( _
			ByRef Connection As SqlConnection, _
			ByVal OrderId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

			Dim cmd As New SqlCommand

            cmd.Connection = Connection
			cmd.CommandText = "Billing_OrderPlanCostsGet"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
			cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' As in Billing_OrderPlanCostGet, the procedure's rows reach the caller only through
			' what BufferReader returns.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			Return ReturnValue

		End Function

		''' <summary>
		''' Overwrites an order plan cost with recurrence, fees, tax percentage, package, promotion
		''' code, names and service type in one call. Every parameter is sent each time, so a caller
		''' changing one field still supplies values for all the others. LastModifiedDate is a
		''' 64-bit number the caller supplies; nothing here computes it.
		''' </summary>
		Friend Shared Function Billing_OrderPlanCostUpdate( _
			ByRef Connection As SqlConnection, _
			ByVal OrderPlanCostId_param As Integer, _
			ByVal Name_param As String, _
			ByVal Recurrence_param As Integer, _
			ByVal RecurrenceType_param As Integer, _
			ByVal SetupFee_param As Decimal, _
			ByVal RecurringFee_param As Decimal, _
			ByVal TaxPercentage_param As Decimal, _
			ByVal PackageId_param As Integer, _
			ByVal PromotionCode_param As String, _
			ByVal ItemName_param As String, _
			ByVal OnlineServiceTypeCode_param As Integer, _
			ByVal LastModifiedDate_param As Long, _
			ByRef RecordsAffected As Integer _
		) As Integer

			Dim cmd As New SqlCommand

            cmd.Connection = Connection
			cmd.CommandText = "Billing_OrderPlanCostUpdate"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@OrderPlanCostId", SqlDbType.Int).Value = OrderPlanCostId_param
			cmd.Parameters("@OrderPlanCostId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
			cmd.Parameters("@Name").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
			cmd.Parameters("@Recurrence").Direction = ParameterDirection.Input

			' RecurrenceType goes as Int here but as TinyInt from a Byte in Billing_PlanCostAdd. A
			' value such as 300 can be passed to this call but cannot be expressed as a Byte for
			' that one.
			cmd.Parameters.Add("@RecurrenceType", SqlDbType.Int).Value = RecurrenceType_param
			cmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

			' SQL money keeps four decimal places, so a fee of 12.5 is held as 12.5000.
			cmd.Parameters.Add("@SetupFee", SqlDbType.Money).Value = SetupFee_param
			cmd.Parameters("@SetupFee").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
			cmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input

			' No Precision or Scale is set on Decimal parameters, so SqlClient derives them from
			' each value sent. For example, 17.5 goes with scale 1 and 8.125 with scale 3.
			cmd.Parameters.Add("@TaxPercentage", SqlDbType.Decimal).Value = TaxPercentage_param
			cmd.Parameters("@TaxPercentage").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
			cmd.Parameters("@PackageId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
			cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@ItemName", SqlDbType.NVarChar).Value = ItemName_param
			cmd.Parameters("@ItemName").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
			cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

			' A Long maps directly onto BigInt, so the full 64-bit range passes unchanged.
			cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
			cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' The row count is taken as reported; no check here makes an update of zero rows fail.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			Return ReturnValue

		End Function

		#End Region

        #Region " Orders "

        Friend Shared Function Billing_OrdersGet( _
           ByRef Connection As SqlConnection, _
           ByVal AccountId_param As Integer, _
           ByVal ResellerId_param As Integer, _
           ByRef dr As IDataReader _
        ) As Integer

            Dim cmd As New SqlCommand

            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrdersGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@ResellerId", SqlDbType.Int).Value = ResellerId_param
            cmd.Parameters("@ResellerId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The reader is buffered before @return is read below, keeping the order that
            ' SqlClient needs for return values.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

            If Not cmd Is Nothing Then

                cmd.Parameters.Clear()
                cmd.Dispose()

            End If

            Return ReturnValue

        End Function

        ''' <summary>
        ''' Overwrites an order's header: owner ids, name, status, promotion code, net, gross, tax,
        ''' discount and promotion amounts, and tax details. No amount is derived here, so the
        ''' caller must have already made gross, net, tax and discount agree. Every parameter is
        ''' sent on each call.
        ''' </summary>
        Friend Shared Function Billing_OrderUpdate( _
            ByRef Connection As SqlConnection, _
            ByVal OrderId_param As Integer, _
            ByVal ResellerId_param As Integer, _
            ByVal AccountId_param As Integer, _
            ByVal FriendlyName_param As String, _
            ByVal Status_param As Byte, _
            ByVal PromotionCode_param As String, _
            ByVal NetAmount_param As Decimal, _
            ByVal GrossAmount_param As Decimal, _
            ByVal TaxAmount_param As Decimal, _
            ByVal DiscountAmount_param As Decimal, _
            ByVal DiscountPercentage_param As Decimal, _
            ByVal PromotionAmount_param As Decimal, _
            ByVal PromotionPercentage_param As Decimal, _
            ByVal TaxApplies_param As Boolean, _
            ByVal TaxBandName_param As String, _
            ByVal TaxRate_param As Decimal, _
            ByVal LastModifiedDate_param As Long, _
            ByRef RecordsAffected As Integer _
        ) As Integer

            Dim cmd As New SqlCommand

            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderUpdate"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@ResellerId", SqlDbType.Int).Value = ResellerId_param
            cmd.Parameters("@ResellerId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
            cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input

            ' A Byte maps onto TinyInt, and both cover 0 to 255, so any Byte the caller passes is
            ' accepted by the parameter type.
            cmd.Parameters.Add("@Status", SqlDbType.TinyInt).Value = Status_param
            cmd.Parameters("@Status").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            ' Each amount goes as money with four decimal places. Percentages and the tax rate go
            ' as Decimal with scale taken from the value.
            cmd.Parameters.Add("@NetAmount", SqlDbType.Money).Value = NetAmount_param
            cmd.Parameters("@NetAmount").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@GrossAmount", SqlDbType.Money).Value = GrossAmount_param
            cmd.Parameters("@GrossAmount").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@TaxAmount", SqlDbType.Money).Value = TaxAmount_param
            cmd.Parameters("@TaxAmount").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DiscountAmount", SqlDbType.Money).Value = DiscountAmount_param
            cmd.Parameters("@DiscountAmount").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DiscountPercentage", SqlDbType.Decimal).Value = DiscountPercentage_param
            cmd.Parameters("@DiscountPercentage").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PromotionAmount", SqlDbType.Money).Value = PromotionAmount_param
            cmd.Parameters("@PromotionAmount").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PromotionPercentage", SqlDbType.Decimal).Value = PromotionPercentage_param
            cmd.Parameters("@PromotionPercentage").Direction = ParameterDirection.Input

            ' Boolean maps onto Bit: True is sent as 1 and False as 0.
            cmd.Parameters.Add("@TaxApplies", SqlDbType.Bit).Value = TaxApplies_param
            cmd.Parameters("@TaxApplies").Direction = ParameterDirection.Input

            ' TaxBandName is the only string parameter in this class sent as VarChar instead of
            ' NVarChar. Characters outside the server's code page for that parameter may not
            ' survive the trip.
            cmd.Parameters.Add("@TaxBandName", SqlDbType.VarChar).Value = TaxBandName_param
            cmd.Parameters("@TaxBandName").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@TaxRate", SqlDbType.Decimal).Value = TaxRate_param
            cmd.Parameters("@TaxRate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' RecordsAffected receives whatever count the procedure reports, including -1 when it
            ' reports none.
            RecordsAffected = cmd.ExecuteNonQuery()

            Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

            If Not cmd Is Nothing Then

                cmd.Parameters.Clear()
                cmd.Dispose()

            End If

            Return ReturnValue

        End Function

        #End Region

        #Region " Payment Reminder "

        ''' <summary>
        ''' Inserts a payment reminder for an account and returns its key through
        ''' PaymentReminderId_param, using the same InputOutput pattern as Billing_OrderPlanCostAdd.
        ''' CreationDate is a 64-bit number supplied by the caller, not computed here.
        ''' </summary>
        Friend Shared Function Billing_PaymentReminderAdd( _
            ByRef Connection As SqlConnection, _
            ByVal AccountId_param As Integer, _
            ByVal Period_param As Integer, _
            ByVal ChangeStatus_param As Boolean, _
            ByVal NewStatus_param As Integer, _
            ByVal Enabled_param As Boolean, _
            ByVal CreationDate_param As Long, _
            ByRef PaymentReminderId_param As Integer, _
            ByRef RecordsAffected As Integer _
        ) As Integer

            Dim cmd As New SqlCommand

            cmd.Connection = Connection
            cmd.CommandText = "Billing_PaymentReminderAdd"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Period", SqlDbType.Int).Value = Period_param
            cmd.Parameters("@Period").Direction = ParameterDirection.Input

            ' ChangeStatus and NewStatus are sent together. NewStatus goes even when ChangeStatus
            ' is False, and whether it is used is up to the procedure.
            cmd.Parameters.Add("@ChangeStatus", SqlDbType.Bit).Value = ChangeStatus_param
            cmd.Parameters("@ChangeStatus").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@NewStatus", SqlDbType.Int).Value = NewStatus_param
            cmd.Parameters("@NewStatus").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
            cmd.Parameters("@Enabled").Direction = ParameterDirection.Input

            ' CreationDate is sent only on add; Billing_PaymentReminderUpdate sends
            ' LastModifiedDate instead.
            cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PaymentReminderId", SqlDbType.Int).Value = PaymentReminderId_param
            cmd.Parameters("@PaymentReminderId").Direction = ParameterDirection.InputOutput

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()

            ' CInt throws InvalidCastException if the procedure returns NULL for the key, as for
            ' any output read in this class.
            PaymentReminderId_param = CInt(cmd.Parameters("@PaymentReminderId").Value)
            Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

            If Not cmd Is Nothing Then

                cmd.Parameters.Clear()
                cmd.Dispose()

            End If

            Return ReturnValue

        End Function

        ''' <summary>
        ''' Deletes one payment reminder by key and passes back the row count and return code
        ''' unchanged.
        ''' </summary>
        Friend Shared Function Billing_PaymentReminderDelete( _
            ByRef Connection As SqlConnection, _
            ByVal PaymentReminderId_param As Integer, _
            ByRef RecordsAffected As Integer _
        ) As Integer

            Dim cmd As New SqlCommand

            cmd.Connection = Connection
            cmd.CommandText = "Billing_PaymentReminderDelete"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@PaymentReminderId", SqlDbType.Int).Value = PaymentReminderId_param
            cmd.Parameters("@PaymentReminderId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()

            Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

            If Not cmd Is Nothing Then

                cmd.Parameters.Clear()
                cmd.Dispose()

            End If

            Return ReturnValue

        End Function

        ''' <summary>
        ''' Reader over one payment reminder. The caller must close dr.
        ''' </summary>
        Friend Shared Function Billing_PaymentReminderGet( _
            ByRef Connection As SqlConnection, _
            ByVal PaymentReminderId_param As Integer, _
            ByRef dr As IDataReader _
        ) As Integer

            ' The same reader pattern as Billing_OrderPlanCostGet, keyed on PaymentReminderId.
            Dim cmd As New SqlCommand

            cmd.Connection = Connection
            cmd.CommandText = "Billing_PaymentReminderGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@PaymentReminderId", SqlDbType.Int).Value = PaymentReminderId_param
            cmd.Parameters("@PaymentReminderId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The reader is buffered before @return is read, because SqlClient fills return values
            ' only after a reader's results are finished.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

            If Not cmd Is Nothing Then

                cmd.Parameters.Clear()
                cmd.Dispose()

            End If

            Return ReturnValue

        End Function

        ''' <summary>
        ''' Lists the payment reminders of one account, keyed on AccountId. The caller must close
        ''' dr, as with the other readers here.
        ''' </summary>
        Friend Shared Function Billing_PaymentRemindersGet( _
            ByRef Connection As SqlConnection, _
            ByVal AccountId_param As Integer, _
            ByRef dr As IDataReader _
        ) As Integer

            Dim cmd As New SqlCommand

            cmd.Connection = Connection
            cmd.CommandText = "Billing_PaymentRemindersGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

            If Not cmd Is Nothing Then

                cmd.Parameters.Clear()
                cmd.Dispose()

            End If

            Return ReturnValue

        End Function

        ''' <summary>
        ''' Overwrites one payment reminder, AccountId included, so a reminder can be moved to
        ''' another account by this call. Every parameter is sent each time, so a caller changing
        ''' one field must still pass current values for the rest.
        ''' </summary>
        Friend Shared Function Billing_PaymentReminderUpdate( _
            ByRef Connection As SqlConnection, _
            ByVal PaymentReminderId_param As Integer, _
            ByVal AccountId_param As Integer, _
            ByVal Period_param As Integer, _
            ByVal ChangeStatus_param As Boolean, _
            ByVal NewStatus_param As Integer, _
            ByVal Enabled_param As Boolean, _
            ByVal LastModifiedDate_param As Long, _
            ByRef RecordsAffected As Integer _
        ) As Integer

            Dim cmd As New SqlCommand

            cmd.Connection = Connection
            cmd.CommandText = "Billing_PaymentReminderUpdate"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@PaymentReminderId", SqlDbType.Int).Value = PaymentReminderId_param
            cmd.Parameters("@PaymentReminderId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Period", SqlDbType.Int).Value = Period_param
            cmd.Parameters("@Period").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@ChangeStatus", SqlDbType.Bit).Value = ChangeStatus_param
            cmd.Parameters("@ChangeStatus").Direction = ParameterDirection.Input

            ' NewStatus is Int here and in the add, so both calls accept the same range of values.
            cmd.Parameters.Add("@NewStatus", SqlDbType.Int).Value = NewStatus_param
            cmd.Parameters("@NewStatus").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
            cmd.Parameters("@Enabled").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The row count is reported as given; no check here makes an update of zero rows fail.
            RecordsAffected = cmd.ExecuteNonQuery()

            Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

            If Not cmd Is Nothing Then

                cmd.Parameters.Clear()
                cmd.Dispose()

            End If

            Return ReturnValue

        End Function

        #End Region

		#Region " Plan Cost "

		''' <summary>
		''' Adds a price option to a plan: recurrence, setup and recurring fees, availability flag
		''' and window, and creation date. The new key comes back through PlanCostId_param, sent as
		''' InputOutput as in the other add functions.
		''' </summary>
		Friend Shared Function Billing_PlanCostAdd( _
			ByRef Connection As SqlConnection, _
			ByVal PlanId_param As Integer, _
			ByVal Recurrence_param As Integer, _
			ByVal RecurrenceType_param As Byte, _
			ByVal SetupFee_param As Decimal, _
			ByVal RecurringFee_param As Decimal, _
			ByVal IsAvailable_param As Boolean, _
			ByVal AvailableStartDate_param As Long, _
			ByVal AvailableEndDate_param As Long, _
			ByVal CreationDate_param As Long, _
			ByRef PlanCostId_param As Integer, _
			ByRef RecordsAffected As Integer _
		) As Integer

			Dim cmd As New SqlCommand

            cmd.Connection = Connection
			cmd.CommandText = "Billing_PlanCostAdd"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
			cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
			cmd.Parameters("@Recurrence").Direction = ParameterDirection.Input

			' RecurrenceType is a Byte sent as TinyInt, so only 0 to 255 can be passed here.
			cmd.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
			cmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

			' Fees go as money, kept to four decimal places.
			cmd.Parameters.Add("@SetupFee", SqlDbType.Money).Value = SetupFee_param
			cmd.Parameters("@SetupFee").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
			cmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
			cmd.Parameters("@IsAvailable").Direction = ParameterDirection.Input

			' Both availability bounds are 64-bit numbers sent as given. Nothing here checks that
			' the start comes before the end or that IsAvailable agrees with the window.
			cmd.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
			cmd.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
			cmd.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
			cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
			cmd.Parameters("@PlanCostId").Direction = ParameterDirection.InputOutput

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			RecordsAffected = cmd.ExecuteNonQuery()

			' The key is read after execution. CInt throws InvalidCastException if the procedure
			' leaves the key NULL.
			PlanCostId_param = CInt(cmd.Parameters("@PlanCostId").Value)
			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			Return ReturnValue

		End Function

		''' <summary>
		''' Deletes one plan cost by key; the row count and return code go back to the caller
		''' unchanged.
		''' </summary>
		Friend Shared Function Billing_PlanCostDelete( _
			ByRef Connection As SqlConnection, _
			ByVal PlanCostId_param As Integer, _
			ByRef RecordsAffected As Integer _
		) As Integer

			Dim cmd As New SqlCommand

            cmd.Connection = Connection
			cmd.CommandText = "Billing_PlanCostDelete"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
			cmd.Parameters("@PlanCostId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' A count of 0 means the procedure reported no rows removed; -1 means it reported no
			' count at all.
			RecordsAffected = cmd.ExecuteNonQuery()

			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			Return ReturnValue

		End Function

		''' <summary>
		''' Reader over one plan cost. The caller must close dr.
		''' </summary>
		Friend Shared Function Billing_PlanCostGet( _
			ByRef Connection As SqlConnection, _
			ByVal PlanCostId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

			' The same reader pattern as Billing_OrderPlanCostGet, keyed on PlanCostId.
			Dim cmd As New SqlCommand

            cmd.Connection = Connection
			cmd.CommandText = "Billing_PlanCostGet"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
			cmd.Parameters("@PlanCostId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' The reader is buffered before @return is read, which keeps the order SqlClient needs
			' to fill return values.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			Return ReturnValue

		End Function

		Friend Shared Function Billing_PlanCostsGet( _
			ByRef Connection As SqlConnection, _
			ByVal PlanId_param As Integer, _
			ByRef dr As IDataReader _
		) As Integer

			Dim cmd As New SqlCommand

            cmd.Connection = Connection
			cmd.CommandText = "Billing_PlanCostsGet"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
			cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

			cmd.Parameters.Add("@return", SqlDbType.Int)
			cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

			' dr is whatever BufferReader returns for the executed reader; this function does not
			' read any rows itself.
			dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

			Dim ReturnValue As Integer = CInt(cmd.Parameters("@return").Value)

			If Not cmd Is Nothing Then

				cmd.Parameters.Clear()
				cmd.Dispose()

			End If

			' Returns the procedure's status code, which is separate from the rows in dr.
			Return ReturnValue

		End Function

		#End Region

	End Class

End Namespace
