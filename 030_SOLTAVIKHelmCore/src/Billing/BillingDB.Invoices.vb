' Wraps billing stored procedures for payment-gateway transactions and settings, invoices and
' their debit and voucher lists, and orders. Each method does the same steps: it names one
' procedure, adds typed parameters, adds a ReturnValue slot named @return, executes, copies any
' InputOutput values back into the caller's ByRef arguments, returns the procedure's RETURN code
' as the function result, then clears and disposes the command. Methods that fetch rows hand the
' reader from ExecuteReader to Helm4DB.BufferReader and return the result through dr. Methods that
' change data call ExecuteNonQuery and report its row count through RecordsAffected.
Namespace Billing

    Partial Friend NotInheritable Class BillingDB

        ''' <summary>
        ''' Every member of this class is Shared and keeps no state between calls. Each call builds
        ''' its own command on the caller's connection, which must already be open. The connection
        ''' is passed ByRef but is never reassigned or closed here. Reader methods return with dr
        ''' still open, and the caller must close it. Because CommandBehavior.Default is used,
        ''' closing the reader leaves the connection open.
        ''' </summary>
        Friend Shared Function Billing_FormBasedPaymentGatewayTransactionsGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal AccountId_param As Int32, _
            ByRef dr As IDataReader _
            ) As Int32
            ' The command gets no Transaction and no CommandTimeout. It runs with the 30-second
            ' SqlCommand default. SqlClient throws InvalidOperationException if the connection has
            ' a pending local transaction that the command is not enlisted in.
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_FormBasedPaymentGatewayTransactionsGet"
            comm.CommandType = CommandType.StoredProcedure
            ' CommandType.StoredProcedure sends parameters by name, so each name added here must
            ' match a parameter the procedure declares. A name the procedure does not declare
            ' fails at execution, whatever order the parameters are added in.
            comm.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            comm.Parameters("@AccountId").Direction = ParameterDirection.Input
            ' The ReturnValue parameter gets no Value before execution, so it holds Nothing until
            ' SqlClient fills it with the integer from the procedure's RETURN statement.
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            ' If ExecuteReader throws, the exception goes to the caller. dr keeps whatever it held
            ' before, no return code is produced, and the Clear and Dispose steps below do not
            ' run.
            dr = Helm4DB.BufferReader(comm.ExecuteReader(CommandBehavior.Default))
            ' SqlClient fills ReturnValue and output parameters only once the underlying reader
            ' has been closed. If the reader is still open at this point, Value is still Nothing,
            ' and VB converts Nothing to 0. In that case the function returns 0 whatever the
            ' procedure returned, so the code is only meaningful once BufferReader has finished
            ' with the reader.
            Billing_FormBasedPaymentGatewayTransactionsGet = comm.Parameters("@return").Value
            ' Clearing must come after every output has been read, because looking up a parameter
            ' by name in an emptied collection throws IndexOutOfRangeException.
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Updates one gateway transaction's description and modified date. It sends no reader
        ''' back, so both the return code and the row count are ready as soon as ExecuteNonQuery
        ''' returns.
        ''' </summary>
        Friend Shared Function Billing_FormBasedPaymentGatewayTransactionUpdate( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal TransactionId_param As Int32, _
            ByVal TransactionDescription_param As String, _
            ByVal LastModifiedDate_param As Int64, _
            ByRef RecordsAffected As Int32 _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_FormBasedPaymentGatewayTransactionUpdate"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            comm.Parameters("@TransactionId").Direction = ParameterDirection.Input
            ' NVarChar is added with no Size, so SqlClient takes the length from the string. If
            ' the string is Nothing, the parameter Value stays Nothing and SqlClient does not send
            ' the parameter at all. The procedure then uses its own default, or fails with a
            ' missing-parameter error if it has none.
            comm.Parameters.Add("@TransactionDescription", SqlDbType.NVarChar).Value = TransactionDescription_param
            comm.Parameters("@TransactionDescription").Direction = ParameterDirection.Input
            ' Int64 maps directly to BigInt, so any Int64 the caller passes arrives unchanged.
            comm.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            comm.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            ' ExecuteNonQuery returns the total rows changed by the procedure's statements. It
            ' returns -1 when the procedure runs with SET NOCOUNT ON. The count is separate from
            ' the RETURN code read next.
            RecordsAffected = comm.ExecuteNonQuery()
            ' SQL Server gives a procedure that ends without an explicit RETURN a return code of
            ' 0. This ReturnValue is therefore never NULL, and the conversion to Int32 cannot fail
            ' here.
            Billing_FormBasedPaymentGatewayTransactionUpdate = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Rewrites one form-based gateway's settings in a single call. Every column the procedure
        ''' takes is supplied each time, so callers must pass current values for fields they do not
        ''' mean to change.
        ''' </summary>
        Friend Shared Function Billing_FormBasedPaymentGatewayUpdate( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal FormBasedPaymentGatewayId_param As Int32, _
            ByVal GatewayName_param As String, _
            ByVal TransactionCodeField_param As String, _
            ByVal GatewayURL_param As String, _
            ByVal GatewayTestURL_param As String, _
            ByVal SuccessField_param As String, _
            ByVal SuccessValue_param As String, _
            ByVal DllRequired_param As Boolean, _
            ByVal ReturnedPaymentRefField_param As String, _
            ByVal LastModifiedDate_param As Int64, _
            ByRef RecordsAffected As Int32 _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_FormBasedPaymentGatewayUpdate"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            comm.Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            ' Only the gateway name goes as Unicode NVarChar. The field names, URLs and success
            ' value below go as VarChar, so SqlClient converts them to the database's code page,
            ' and characters that page cannot hold may be replaced.
            comm.Parameters.Add("@GatewayName", SqlDbType.NVarChar).Value = GatewayName_param
            comm.Parameters("@GatewayName").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TransactionCodeField", SqlDbType.VarChar).Value = TransactionCodeField_param
            comm.Parameters("@TransactionCodeField").Direction = ParameterDirection.Input
            comm.Parameters.Add("@GatewayURL", SqlDbType.VarChar).Value = GatewayURL_param
            comm.Parameters("@GatewayURL").Direction = ParameterDirection.Input
            comm.Parameters.Add("@GatewayTestURL", SqlDbType.VarChar).Value = GatewayTestURL_param
            comm.Parameters("@GatewayTestURL").Direction = ParameterDirection.Input
            comm.Parameters.Add("@SuccessField", SqlDbType.VarChar).Value = SuccessField_param
            comm.Parameters("@SuccessField").Direction = ParameterDirection.Input
            comm.Parameters.Add("@SuccessValue", SqlDbType.VarChar).Value = SuccessValue_param
            comm.Parameters("@SuccessValue").Direction = ParameterDirection.Input
            ' A Boolean bound to Bit is sent as 1 for True and 0 for False.
            comm.Parameters.Add("@DllRequired", SqlDbType.Bit).Value = DllRequired_param
            comm.Parameters("@DllRequired").Direction = ParameterDirection.Input
            comm.Parameters.Add("@ReturnedPaymentRefField", SqlDbType.VarChar).Value = ReturnedPaymentRefField_param
            comm.Parameters("@ReturnedPaymentRefField").Direction = ParameterDirection.Input
            comm.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            comm.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            ' A zero here, when row counts are reported, means no row matched the given gateway
            ' id.
            RecordsAffected = comm.ExecuteNonQuery()
            Billing_FormBasedPaymentGatewayUpdate = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Creates an invoice from its amounts, promotion and tax details. InvoiceId_param and
        ''' InvoiceReferenceNumber_param are ByRef because the procedure passes the new values back
        ''' through them.
        ''' </summary>
        Friend Shared Function Billing_InvoiceAdd( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal AccountId_param As Int32, _
            ByVal DueDate_param As Int64, _
            ByVal NetAmount_param As Decimal, _
            ByVal TaxAmount_param As Decimal, _
            ByVal DiscountAmount_param As Decimal, _
            ByVal GrossAmount_param As Decimal, _
            ByVal DiscountPercentage_param As Decimal, _
            ByVal PromotionCode_param As String, _
            ByVal PromotionAccountId_param As Int32, _
            ByVal IsPaid_param As Boolean, _
            ByVal LastPaymentReminderDate_param As Int64, _
            ByVal InvoiceReferenceText_param As String, _
            ByVal CreationDate_param As Int64, _
            ByRef InvoiceId_param As Int32, _
            ByRef InvoiceReferenceNumber_param As Int32, _
            ByVal PromotionAmount_param As Decimal, _
            ByVal PromotionPercentage_param As Decimal, _
            ByVal TaxApplies_param As Boolean, _
            ByVal TaxBandName_param As String, _
            ByVal TaxRate_param As Decimal, _
            ByRef RecordsAffected As Int32 _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoiceAdd"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            comm.Parameters("@AccountId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@DueDate", SqlDbType.BigInt).Value = DueDate_param
            comm.Parameters("@DueDate").Direction = ParameterDirection.Input
            ' Money keeps four decimal places and a fixed range of about plus or minus 922
            ' trillion. A Decimal outside that range fails when the command executes.
            comm.Parameters.Add("@NetAmount", SqlDbType.Money).Value = NetAmount_param
            comm.Parameters("@NetAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TaxAmount", SqlDbType.Money).Value = TaxAmount_param
            comm.Parameters("@TaxAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@DiscountAmount", SqlDbType.Money).Value = DiscountAmount_param
            comm.Parameters("@DiscountAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@GrossAmount", SqlDbType.Money).Value = GrossAmount_param
            comm.Parameters("@GrossAmount").Direction = ParameterDirection.Input
            ' No Precision or Scale is set on Decimal parameters, so SqlClient derives them from
            ' each value. For example, 17.5 is sent with precision 3 and scale 1, and the
            ' procedure's declared type then decides any rounding.
            comm.Parameters.Add("@DiscountPercentage", SqlDbType.Decimal).Value = DiscountPercentage_param
            comm.Parameters("@DiscountPercentage").Direction = ParameterDirection.Input
            comm.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            comm.Parameters("@PromotionCode").Direction = ParameterDirection.Input
            comm.Parameters.Add("@PromotionAccountId", SqlDbType.Int).Value = PromotionAccountId_param
            comm.Parameters("@PromotionAccountId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@IsPaid", SqlDbType.Bit).Value = IsPaid_param
            comm.Parameters("@IsPaid").Direction = ParameterDirection.Input
            comm.Parameters.Add("@LastPaymentReminderDate", SqlDbType.BigInt).Value = LastPaymentReminderDate_param
            comm.Parameters("@LastPaymentReminderDate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@InvoiceReferenceText", SqlDbType.NVarChar).Value = InvoiceReferenceText_param
            comm.Parameters("@InvoiceReferenceText").Direction = ParameterDirection.Input
            comm.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            comm.Parameters("@CreationDate").Direction = ParameterDirection.Input
            ' As InputOutput, the caller's current InvoiceId is sent in, and after execution the
            ' parameter holds whatever the procedure left in it. If that is NULL, the copy back
            ' below throws InvalidCastException, because DBNull cannot convert to Int32.
            comm.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            comm.Parameters("@InvoiceId").Direction = ParameterDirection.InputOutput
            ' The reference number uses the same in-and-out round trip as the id, with the same
            ' failure if the procedure leaves it NULL.
            comm.Parameters.Add("@InvoiceReferenceNumber", SqlDbType.Int).Value = InvoiceReferenceNumber_param
            comm.Parameters("@InvoiceReferenceNumber").Direction = ParameterDirection.InputOutput
            comm.Parameters.Add("@PromotionAmount", SqlDbType.Money).Value = PromotionAmount_param
            comm.Parameters("@PromotionAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@PromotionPercentage", SqlDbType.Decimal).Value = PromotionPercentage_param
            comm.Parameters("@PromotionPercentage").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TaxApplies", SqlDbType.Bit).Value = TaxApplies_param
            comm.Parameters("@TaxApplies").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TaxBandName", SqlDbType.VarChar).Value = TaxBandName_param
            comm.Parameters("@TaxBandName").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TaxRate", SqlDbType.Decimal).Value = TaxRate_param
            comm.Parameters("@TaxRate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            RecordsAffected = comm.ExecuteNonQuery()
            ' With ExecuteNonQuery, all output and return values are already in place, so the
            ' order of these three reads does not matter. For example, if the caller passes 0 and
            ' the procedure sets 5012, InvoiceId_param holds 5012 on return.
            InvoiceId_param = comm.Parameters("@InvoiceId").Value
            InvoiceReferenceNumber_param = comm.Parameters("@InvoiceReferenceNumber").Value
            Billing_InvoiceAdd = comm.Parameters("@return").Value
            ' Cleanup runs only after both ByRef outputs are copied. If either conversion above
            ' throws, it is skipped, and RecordsAffected holds the count while the ids keep the
            ' values the caller passed in.
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Deletes by invoice id alone. The RETURN code and RecordsAffected are the only signs of
        ''' whether anything was removed.
        ''' </summary>
        Friend Shared Function Billing_InvoiceDelete( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal InvoiceId_param As Int32, _
            ByRef RecordsAffected As Int32 _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoiceDelete"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            comm.Parameters("@InvoiceId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            ' When row counts are reported, a count of 0 means no invoice had the given id. The
            ' procedure's own RETURN code may carry a separate status.
            RecordsAffected = comm.ExecuteNonQuery()
            Billing_InvoiceDelete = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Fetches the domain-registration debit rows linked to one invoice. The columns and row
        ''' order of the result come from the procedure, not from this method.
        ''' </summary>
        Friend Shared Function Billing_InvoiceDomainRegistrationTransactionDebitsGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal InvoiceId_param As Int32, _
            ByRef dr As IDataReader _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoiceDomainRegistrationTransactionDebitsGet"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            comm.Parameters("@InvoiceId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            ' The reader rules described for the first reader method apply here too: the return
            ' code depends on the reader having been closed by the time @return is read.
            dr = Helm4DB.BufferReader(comm.ExecuteReader(CommandBehavior.Default))
            Billing_InvoiceDomainRegistrationTransactionDebitsGet = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Same shape as the domain-registration call, but for extra-feature debits. Only the
        ''' procedure name differs, so both can be read with the same handling of dr.
        ''' </summary>
        Friend Shared Function Billing_InvoiceExtraFeatureTransactionDebitsGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal InvoiceId_param As Int32, _
            ByRef dr As IDataReader _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoiceExtraFeatureTransactionDebitsGet"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            comm.Parameters("@InvoiceId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            dr = Helm4DB.BufferReader(comm.ExecuteReader(CommandBehavior.Default))
            Billing_InvoiceExtraFeatureTransactionDebitsGet = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Fetches one invoice by id. An id that matches nothing yields a reader with no rows
        ''' rather than an exception, unless the procedure itself raises an error.
        ''' </summary>
        Friend Shared Function Billing_InvoiceGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal InvoiceId_param As Int32, _
            ByRef dr As IDataReader _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoiceGet"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            comm.Parameters("@InvoiceId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            dr = Helm4DB.BufferReader(comm.ExecuteReader(CommandBehavior.Default))
            Billing_InvoiceGet = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' The plan-debit counterpart of the two debit readers above, taking the same single
        ''' invoice id.
        ''' </summary>
        Friend Shared Function Billing_InvoicePlanTransactionDebitsGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal InvoiceId_param As Int32, _
            ByRef dr As IDataReader _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoicePlanTransactionDebitsGet"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            comm.Parameters("@InvoiceId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            dr = Helm4DB.BufferReader(comm.ExecuteReader(CommandBehavior.Default))
            Billing_InvoicePlanTransactionDebitsGet = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Lists an account's invoices. SortOrder goes to TinyInt, whose 0 to 255 range matches
        ''' Byte exactly. How SortOrder and DueDate filter or order the rows is decided inside the
        ''' procedure.
        ''' </summary>
        Friend Shared Function Billing_InvoicesGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal AccountId_param As Int32, _
            ByVal SortOrder_param As Byte, _
            ByVal DueDate_param As Int64, _
            ByRef dr As IDataReader _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoicesGet"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            comm.Parameters("@AccountId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@SortOrder", SqlDbType.TinyInt).Value = SortOrder_param
            comm.Parameters("@SortOrder").Direction = ParameterDirection.Input
            comm.Parameters.Add("@DueDate", SqlDbType.BigInt).Value = DueDate_param
            comm.Parameters("@DueDate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            ' dr replaces any reader the caller passed in. A reader the caller still had open in
            ' that variable is not closed here.
            dr = Helm4DB.BufferReader(comm.ExecuteReader(CommandBehavior.Default))
            Billing_InvoicesGet = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Takes the same three inputs as Billing_InvoicesGet and differs only in the procedure
        ''' called, so a caller can switch between all invoices and unpaid invoices without changing
        ''' arguments.
        ''' </summary>
        Friend Shared Function Billing_InvoicesUnpaidGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal AccountId_param As Int32, _
            ByVal SortOrder_param As Byte, _
            ByVal DueDate_param As Int64, _
            ByRef dr As IDataReader _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoicesUnpaidGet"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            comm.Parameters("@AccountId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@SortOrder", SqlDbType.TinyInt).Value = SortOrder_param
            comm.Parameters("@SortOrder").Direction = ParameterDirection.Input
            comm.Parameters.Add("@DueDate", SqlDbType.BigInt).Value = DueDate_param
            comm.Parameters("@DueDate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            dr = Helm4DB.BufferReader(comm.ExecuteReader(CommandBehavior.Default))
            Billing_InvoicesUnpaidGet = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Rewrites an existing invoice. It carries the same amount, promotion and tax fields as
        ''' Billing_InvoiceAdd plus LastModifiedDate, but sends no CreationDate,
        ''' InvoiceReferenceText or reference number, so this call cannot change those values.
        ''' </summary>
        Friend Shared Function Billing_InvoiceUpdate( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal InvoiceId_param As Int32, _
            ByVal AccountId_param As Int32, _
            ByVal DueDate_param As Int64, _
            ByVal NetAmount_param As Decimal, _
            ByVal TaxAmount_param As Decimal, _
            ByVal DiscountAmount_param As Decimal, _
            ByVal GrossAmount_param As Decimal, _
            ByVal DiscountPercentage_param As Decimal, _
            ByVal PromotionCode_param As String, _
            ByVal PromotionAccountId_param As Int32, _
            ByVal IsPaid_param As Boolean, _
            ByVal LastPaymentReminderDate_param As Int64, _
            ByVal LastModifiedDate_param As Int64, _
            ByVal PromotionAmount_param As Decimal, _
            ByVal PromotionPercentage_param As Decimal, _
            ByVal TaxApplies_param As Boolean, _
            ByVal TaxBandName_param As String, _
            ByVal TaxRate_param As Decimal, _
            ByRef RecordsAffected As Int32 _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoiceUpdate"
            comm.CommandType = CommandType.StoredProcedure
            ' Unlike in Billing_InvoiceAdd, the id here is input only, so the caller's InvoiceId
            ' is never written back.
            comm.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            comm.Parameters("@InvoiceId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            comm.Parameters("@AccountId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@DueDate", SqlDbType.BigInt).Value = DueDate_param
            comm.Parameters("@DueDate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@NetAmount", SqlDbType.Money).Value = NetAmount_param
            comm.Parameters("@NetAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TaxAmount", SqlDbType.Money).Value = TaxAmount_param
            comm.Parameters("@TaxAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@DiscountAmount", SqlDbType.Money).Value = DiscountAmount_param
            comm.Parameters("@DiscountAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@GrossAmount", SqlDbType.Money).Value = GrossAmount_param
            comm.Parameters("@GrossAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@DiscountPercentage", SqlDbType.Decimal).Value = DiscountPercentage_param
            comm.Parameters("@DiscountPercentage").Direction = ParameterDirection.Input
            comm.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            comm.Parameters("@PromotionCode").Direction = ParameterDirection.Input
            comm.Parameters.Add("@PromotionAccountId", SqlDbType.Int).Value = PromotionAccountId_param
            comm.Parameters("@PromotionAccountId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@IsPaid", SqlDbType.Bit).Value = IsPaid_param
            comm.Parameters("@IsPaid").Direction = ParameterDirection.Input
            comm.Parameters.Add("@LastPaymentReminderDate", SqlDbType.BigInt).Value = LastPaymentReminderDate_param
            comm.Parameters("@LastPaymentReminderDate").Direction = ParameterDirection.Input
            ' The modified date travels as a plain BigInt. Any comparison with the stored value
            ' happens inside the procedure.
            comm.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            comm.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@PromotionAmount", SqlDbType.Money).Value = PromotionAmount_param
            comm.Parameters("@PromotionAmount").Direction = ParameterDirection.Input
            comm.Parameters.Add("@PromotionPercentage", SqlDbType.Decimal).Value = PromotionPercentage_param
            comm.Parameters("@PromotionPercentage").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TaxApplies", SqlDbType.Bit).Value = TaxApplies_param
            comm.Parameters("@TaxApplies").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TaxBandName", SqlDbType.VarChar).Value = TaxBandName_param
            comm.Parameters("@TaxBandName").Direction = ParameterDirection.Input
            comm.Parameters.Add("@TaxRate", SqlDbType.Decimal).Value = TaxRate_param
            comm.Parameters("@TaxRate").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            ' RecordsAffected of 0, when counts are reported, means no invoice row was changed for
            ' this id.
            RecordsAffected = comm.ExecuteNonQuery()
            Billing_InvoiceUpdate = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Lists the vouchers attached to one invoice, using the same single-id, buffered-reader
        ''' pattern as the other invoice readers.
        ''' </summary>
        Friend Shared Function Billing_InvoiceVouchersGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal InvoiceId_param As Int32, _
            ByRef dr As IDataReader _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_InvoiceVouchersGet"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            comm.Parameters("@InvoiceId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            dr = Helm4DB.BufferReader(comm.ExecuteReader(CommandBehavior.Default))
            Billing_InvoiceVouchersGet = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Creates an order. OrderId_param is ByRef so the procedure's new id can be handed back to
        ''' the caller.
        ''' </summary>
        Friend Shared Function Billing_OrderAdd( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal ResellerId_param As Int32, _
            ByVal AccountId_param As Int32, _
            ByVal FriendlyName_param As String, _
            ByVal Status_param As Byte, _
            ByVal PromotionCode_param As String, _
            ByVal CreationDate_param As Int64, _
            ByRef OrderId_param As Int32, _
            ByRef RecordsAffected As Int32 _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_OrderAdd"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@ResellerId", SqlDbType.Int).Value = ResellerId_param
            comm.Parameters("@ResellerId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            comm.Parameters("@AccountId").Direction = ParameterDirection.Input
            comm.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
            comm.Parameters("@FriendlyName").Direction = ParameterDirection.Input
            ' Status is a Byte sent as TinyInt. The meaning of each value is set by the procedure
            ' and its callers, not here.
            comm.Parameters.Add("@Status", SqlDbType.TinyInt).Value = Status_param
            comm.Parameters("@Status").Direction = ParameterDirection.Input
            comm.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            comm.Parameters("@PromotionCode").Direction = ParameterDirection.Input
            comm.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            comm.Parameters("@CreationDate").Direction = ParameterDirection.Input
            ' Sent as InputOutput, so the caller's current OrderId goes in and is replaced by the
            ' procedure's output value.
            comm.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            comm.Parameters("@OrderId").Direction = ParameterDirection.InputOutput
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            RecordsAffected = comm.ExecuteNonQuery()
            ' If the procedure leaves @OrderId NULL, this conversion throws InvalidCastException.
            ' RecordsAffected is already set, and the command is not cleared or disposed.
            OrderId_param = comm.Parameters("@OrderId").Value
            Billing_OrderAdd = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

        ''' <summary>
        ''' Although named as a getter, this runs ExecuteNonQuery and returns no rows. Its answer
        ''' comes back only through the HasOrders output flag for the given plan cost id.
        ''' </summary>
        Friend Shared Function Billing_OrderCostsGet( _
            ByRef Connection As SqlClient.SqlConnection, _
            ByVal PlanCostId_param As Int32, _
            ByRef HasOrders_param As Boolean, _
            ByRef RecordsAffected As Int32 _
            ) As Int32
            Dim comm As New SqlClient.SqlCommand
            comm.Connection = Connection
            comm.CommandText = "Billing_OrderCostsGet"
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
            comm.Parameters("@PlanCostId").Direction = ParameterDirection.Input
            ' The caller's current HasOrders value is sent in and then overwritten by the
            ' procedure's output.
            comm.Parameters.Add("@HasOrders", SqlDbType.Bit).Value = HasOrders_param
            comm.Parameters("@HasOrders").Direction = ParameterDirection.InputOutput
            comm.Parameters.Add("@return", SqlDbType.Int)
            comm.Parameters("@return").Direction = ParameterDirection.ReturnValue
            ' The row count matters little here, since the real answer is the flag copied back
            ' next.
            RecordsAffected = comm.ExecuteNonQuery()
            ' Bit 1 becomes True and 0 becomes False. A NULL left by the procedure cannot convert
            ' to Boolean, so it throws InvalidCastException before the return code is read.
            HasOrders_param = comm.Parameters("@HasOrders").Value
            Billing_OrderCostsGet = comm.Parameters("@return").Value
            If Not comm Is Nothing Then
                comm.Parameters.Clear()
                comm.Dispose()
            End If
        End Function

    End Class

End Namespace
