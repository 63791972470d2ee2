' Wraps the billing stored procedures for transaction debits and vouchers in shared helpers of the
' partial BillingDB class. Each helper builds a SqlCommand on a connection the caller supplies,
' binds its arguments as typed parameters under the procedure's own name, runs it, and returns the
' procedure's integer RETURN status. Write calls report the row count through RecordsAffected, and
' the debit insert also hands back the new key through DebitId_param. Read calls hand back a
' reader passed through Helm4DB.BufferReader. No method opens, closes or enlists the connection,
' so the caller must open it first and keep it open until any returned reader is closed.
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports SOLTAVIK.Language
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Base
Namespace Billing
    Partial Friend NotInheritable Class BillingDB

        '=== Begin Billing_TransactionDebitAdd ========================================================
        Friend Shared Function Billing_TransactionDebitAdd(ByRef Connection As SqlConnection, ByVal InvoiceId_param As Integer, ByVal Description_param As String, ByVal Status_param As Byte, ByVal NetAmount_param As Decimal, ByVal TaxAmount_param As Decimal, ByVal PromotionAmount_param As Decimal, ByVal GrossAmount_param As Decimal, ByVal TaxPercentage_param As Decimal, ByVal PromotionPercentage_param As Decimal, ByVal PromotionCode_param As String, ByVal AccountId_param As Integer, ByVal Quantity_param As Integer, ByVal CostId_param As Integer, ByVal CreationDate_param As Long, ByRef DebitId_param As Integer, ByRef RecordsAffected As Integer) As Integer
            ' The connection is used as given, so it must already be open. No Transaction is
            ' assigned to the command, so a call on a connection with a pending local
            ' SqlTransaction fails when the command executes.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_TransactionDebitAdd"
            ' With CommandType.StoredProcedure, CommandText is a procedure name. The parameter
            ' names below are bound by name, not by position, so each must match a parameter of
            ' that procedure exactly.
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            command.Parameters("@InvoiceId").Direction = ParameterDirection.Input

            ' No Size is set, so the NVarChar length comes from the string. A Nothing string
            ' leaves the value null, which SqlClient treats as not supplied, so the procedure then
            ' needs a default for it or the call fails.
            command.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
            command.Parameters("@Description").Direction = ParameterDirection.Input

            ' Byte matches TinyInt's 0 to 255 range exactly, so any Status value fits without a
            ' range check.
            command.Parameters.Add("@Status", SqlDbType.TinyInt).Value = Status_param
            command.Parameters("@Status").Direction = ParameterDirection.Input

            ' Money holds four decimal places within a range of about plus or minus 922 trillion.
            ' All four amount fields share this type, so amounts are expected to fit that scale.
            command.Parameters.Add("@NetAmount", SqlDbType.Money).Value = NetAmount_param
            command.Parameters("@NetAmount").Direction = ParameterDirection.Input

            command.Parameters.Add("@TaxAmount", SqlDbType.Money).Value = TaxAmount_param
            command.Parameters("@TaxAmount").Direction = ParameterDirection.Input

            command.Parameters.Add("@PromotionAmount", SqlDbType.Money).Value = PromotionAmount_param
            command.Parameters("@PromotionAmount").Direction = ParameterDirection.Input

            command.Parameters.Add("@GrossAmount", SqlDbType.Money).Value = GrossAmount_param
            command.Parameters("@GrossAmount").Direction = ParameterDirection.Input

            ' No Precision or Scale is set, so they are taken from the Decimal value itself. For
            ' example, 19.5 goes out with precision 3 and scale 1.
            command.Parameters.Add("@TaxPercentage", SqlDbType.Decimal).Value = TaxPercentage_param
            command.Parameters("@TaxPercentage").Direction = ParameterDirection.Input

            command.Parameters.Add("@PromotionPercentage", SqlDbType.Decimal).Value = PromotionPercentage_param
            command.Parameters("@PromotionPercentage").Direction = ParameterDirection.Input

            ' PromotionCode follows the same rules as Description: its length comes from the
            ' string, and Nothing counts as not supplied.
            command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@Quantity", SqlDbType.Int).Value = Quantity_param
            command.Parameters("@Quantity").Direction = ParameterDirection.Input

            command.Parameters.Add("@CostId", SqlDbType.Int).Value = CostId_param
            command.Parameters("@CostId").Direction = ParameterDirection.Input

            ' The Long is sent unchanged as BigInt. This method does no conversion, so the caller
            ' decides what unit the number is in.
            command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            command.Parameters("@CreationDate").Direction = ParameterDirection.Input

            ' InputOutput sends the caller's current DebitId_param and lets the procedure
            ' overwrite it. That is why the argument is ByRef and is read back after execution.
            command.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            command.Parameters("@DebitId").Direction = ParameterDirection.InputOutput

            ' The ReturnValue parameter receives the integer from the procedure's RETURN
            ' statement, or 0 if the procedure ends without one. Its name does not need to match
            ' anything in the procedure.
            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue


            ' ExecuteNonQuery gives the number of rows changed, or -1 when SET NOCOUNT ON
            ' suppresses the counts, so callers should not rely on RecordsAffected alone.
            RecordsAffected = command.ExecuteNonQuery()

            ' Output values exist only after execution. If the procedure leaves @DebitId NULL,
            ' Value is DBNull and CInt throws InvalidCastException, so the caller gets an
            ' exception instead of an id.
            DebitId_param = CInt(command.Parameters("@DebitId").Value)


            ' Both named lookups must happen before Parameters.Clear. After clearing, the named
            ' indexer no longer finds "@DebitId" or "@return" and throws.
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)
            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            ' The status goes back unchanged, so deciding what a nonzero code means is left to the
            ' caller.
            Return returnValue
        End Function
        '=== End Billing_TransactionDebitAdd ==============================================================

        '=== Begin Billing_TransactionDebitDelete =====================================================
        Friend Shared Function Billing_TransactionDebitDelete(ByRef Connection As SqlConnection, ByVal DebitId_param As Integer, ByRef RecordsAffected As Integer) As Integer
            ' Deletes a debit by its key alone. When counts are on, RecordsAffected shows whether
            ' a row matched, for example 1 for an existing id and 0 for a missing one.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_TransactionDebitDelete"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            command.Parameters("@DebitId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A count of 0 is returned like any other value and raises no exception here.
            RecordsAffected = command.ExecuteNonQuery()

            ' As in the insert, @return is read before Parameters.Clear, because the named lookup
            ' fails once the collection is empty.
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)
            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            Return returnValue
        End Function
        '=== End Billing_TransactionDebitDelete ==============================================================

        '=== Begin Billing_TransactionDebitGet =======================================================
        Friend Shared Function Billing_TransactionDebitGet(ByRef Connection As SqlConnection, ByVal DebitId_param As Integer, ByRef dr As IDataReader) As Integer
            ' Reads one debit by id. The status and the data are separate results: the Integer
            ' returned is the RETURN code, while the rows arrive only through dr.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_TransactionDebitGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            command.Parameters("@DebitId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The reader is handed to the caller, who must close it. CommandBehavior.Default leaves
            ' the connection open after the reader closes.
            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            ' A stored procedure's RETURN value reaches this parameter only after its rows have
            ' been read and the SqlDataReader closed. This read therefore relies on BufferReader
            ' having consumed the reader first; otherwise Value is still Nothing and CInt turns it
            ' into 0.
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)
            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            Return returnValue
        End Function
        '=== End Billing_TransactionDebitGet ==============================================================

        '=== Begin Billing_TransactionDebitsGet =======================================================
        Friend Shared Function Billing_TransactionDebitsGet(ByRef Connection As SqlConnection, ByVal InvoiceId_param As Integer, ByRef dr As IDataReader) As Integer
            ' Lists the debits of one invoice, with InvoiceId_param as the only argument, so which
            ' rows come back and in what order is decided entirely by the procedure.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_TransactionDebitsGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            command.Parameters("@InvoiceId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' Ownership works as in Billing_TransactionDebitGet: the caller must close the
            ' returned reader.
            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            ' The same ordering rule as the single-debit read applies: @return is read only after
            ' BufferReader has returned.
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)
            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            Return returnValue
        End Function
        '=== End Billing_TransactionDebitsGet ==============================================================

        '=== Begin Billing_TransactionDebitUpdate =====================================================
        Friend Shared Function Billing_TransactionDebitUpdate(ByRef Connection As SqlConnection, ByVal DebitId_param As Integer, ByVal InvoiceId_param As Integer, ByVal Description_param As String, ByVal Status_param As Byte, ByVal NetAmount_param As Decimal, ByVal TaxAmount_param As Decimal, ByVal PromotionAmount_param As Decimal, ByVal GrossAmount_param As Decimal, ByVal TaxPercentage_param As Decimal, ByVal PromotionPercentage_param As Decimal, ByVal PromotionCode_param As String, ByVal AccountId_param As Integer, ByVal Quantity_param As Integer, ByVal CostId_param As Integer, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
            ' Rewrites a debit with every field sent on each call. Unlike the insert, it passes
            ' LastModifiedDate instead of CreationDate and has no output parameter, because the
            ' key arrives through DebitId_param.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_TransactionDebitUpdate"
            command.CommandType = CommandType.StoredProcedure

            ' @DebitId is plain Input here because it identifies an existing row, whereas the
            ' insert marks it InputOutput to receive a new key.
            command.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            command.Parameters("@DebitId").Direction = ParameterDirection.Input

            command.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            command.Parameters("@InvoiceId").Direction = ParameterDirection.Input

            ' Description and PromotionCode follow the insert's rule: a Nothing value counts as
            ' not supplied.
            command.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
            command.Parameters("@Description").Direction = ParameterDirection.Input

            command.Parameters.Add("@Status", SqlDbType.TinyInt).Value = Status_param
            command.Parameters("@Status").Direction = ParameterDirection.Input

            command.Parameters.Add("@NetAmount", SqlDbType.Money).Value = NetAmount_param
            command.Parameters("@NetAmount").Direction = ParameterDirection.Input

            command.Parameters.Add("@TaxAmount", SqlDbType.Money).Value = TaxAmount_param
            command.Parameters("@TaxAmount").Direction = ParameterDirection.Input

            command.Parameters.Add("@PromotionAmount", SqlDbType.Money).Value = PromotionAmount_param
            command.Parameters("@PromotionAmount").Direction = ParameterDirection.Input

            command.Parameters.Add("@GrossAmount", SqlDbType.Money).Value = GrossAmount_param
            command.Parameters("@GrossAmount").Direction = ParameterDirection.Input

            command.Parameters.Add("@TaxPercentage", SqlDbType.Decimal).Value = TaxPercentage_param
            command.Parameters("@TaxPercentage").Direction = ParameterDirection.Input

            command.Parameters.Add("@PromotionPercentage", SqlDbType.Decimal).Value = PromotionPercentage_param
            command.Parameters("@PromotionPercentage").Direction = ParameterDirection.Input

            command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@Quantity", SqlDbType.Int).Value = Quantity_param
            command.Parameters("@Quantity").Direction = ParameterDirection.Input

            command.Parameters.Add("@CostId", SqlDbType.Int).Value = CostId_param
            command.Parameters("@CostId").Direction = ParameterDirection.Input

            ' LastModifiedDate is sent unchanged as BigInt, just like CreationDate in the insert.
            command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue


            ' When counts are on, 0 means no debit matched DebitId_param. The method passes that
            ' count on rather than treating it as an error.
            RecordsAffected = command.ExecuteNonQuery()

            ' @return must be read before the Clear call below, for the same reason as in the
            ' other methods.
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)

            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            Return returnValue
        End Function
        '=== End Billing_TransactionDebitUpdate ==============================================================

        '=== Begin Billing_VoucherAdd =======================================================================
        Friend Shared Function Billing_VoucherAdd(ByRef Connection As SqlConnection, ByVal VoucherCode_param As String, ByVal AccountId_param As Integer, ByVal Description_param As String, ByVal MoneyWorth_param As Decimal, ByVal PercentageWorth_param As Decimal, ByVal IsEnabled_param As Boolean, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByVal InvoiceIdUsed_param As Integer, ByVal VoucherUsedTransactionCreditId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
            ' Inserts a voucher. Unlike the debit insert there is no output key, because the
            ' delete, get and update calls all find a voucher by VoucherCode_param together with
            ' AccountId_param.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_VoucherAdd"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@VoucherCode", SqlDbType.NVarChar).Value = VoucherCode_param
            command.Parameters("@VoucherCode").Direction = ParameterDirection.Input

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
            command.Parameters("@Description").Direction = ParameterDirection.Input

            ' MoneyWorth uses the Money scale, while PercentageWorth below is a Decimal whose
            ' precision and scale come from the value.
            command.Parameters.Add("@MoneyWorth", SqlDbType.Money).Value = MoneyWorth_param
            command.Parameters("@MoneyWorth").Direction = ParameterDirection.Input

            command.Parameters.Add("@PercentageWorth", SqlDbType.Decimal).Value = PercentageWorth_param
            command.Parameters("@PercentageWorth").Direction = ParameterDirection.Input

            ' Boolean maps onto Bit, with True sent as 1 and False as 0.
            command.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = IsEnabled_param
            command.Parameters("@IsEnabled").Direction = ParameterDirection.Input

            ' The start and end values are sent as given. This method does not check that the
            ' start comes before the end.
            command.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
            command.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
            command.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input

            ' Both "used" fields are non-nullable Integers, so a voucher must always be given some
            ' integer for each; this method cannot send SQL NULL for them.
            command.Parameters.Add("@InvoiceIdUsed", SqlDbType.Int).Value = InvoiceIdUsed_param
            command.Parameters("@InvoiceIdUsed").Direction = ParameterDirection.Input

            command.Parameters.Add("@VoucherUsedTransactionCreditId", SqlDbType.Int).Value = VoucherUsedTransactionCreditId_param
            command.Parameters("@VoucherUsedTransactionCreditId").Direction = ParameterDirection.Input

            command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            command.Parameters("@CreationDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' RecordsAffected follows the same rule as the other writes: it is -1 when SET NOCOUNT
            ' ON suppresses the count.
            RecordsAffected = command.ExecuteNonQuery()
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)
            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            Return returnValue
        End Function
        '=== End Billing_VoucherAdd ==============================================================

        '=== Begin Billing_VoucherDelete =====================================================
        Friend Shared Function Billing_VoucherDelete(ByRef Connection As SqlConnection, ByVal VoucherCode_param As String, ByVal AccountId_param As Integer, ByRef RecordsAffected As Integer) As Integer
            ' Both the code and the account id are sent, so the procedure can match a voucher on
            ' the pair rather than on the code alone.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_VoucherDelete"
            command.CommandType = CommandType.StoredProcedure

            ' A Nothing code counts as not supplied, so the procedure must then have a default for
            ' it or the call fails.
            command.Parameters.Add("@VoucherCode", SqlDbType.NVarChar).Value = VoucherCode_param
            command.Parameters("@VoucherCode").Direction = ParameterDirection.Input

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' When counts are on, 0 rows means no voucher matched the pair. That count is passed
            ' back, not raised as an error.
            RecordsAffected = command.ExecuteNonQuery()

            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)
            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            Return returnValue
        End Function
        '=== End Billing_VoucherDelete ==============================================================

        '=== Begin Billing_VoucherGet =======================================================
        Friend Shared Function Billing_VoucherGet(ByRef Connection As SqlConnection, ByVal VoucherCode_param As String, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
            ' Fetches one voucher by code and account through dr. The Integer returned is only the
            ' procedure's status.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_VoucherGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@VoucherCode", SqlDbType.NVarChar).Value = VoucherCode_param
            command.Parameters("@VoucherCode").Direction = ParameterDirection.Input

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The caller owns the returned reader and must close it.
            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            ' This read depends on the reader having been consumed by BufferReader first, because
            ' a RETURN value is filled in only once its rows are done.
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)
            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            Return returnValue
        End Function
        '=== End Billing_VoucherGet ==============================================================

        '=== Begin Billing_VouchersGet =======================================================
        Friend Shared Function Billing_VouchersGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
            ' Returns every voucher row the procedure yields for one account, with AccountId_param
            ' as the only argument.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_VouchersGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The caller owns the returned reader and must close it.
            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            ' As in the other read methods, @return is read after BufferReader, and before the
            ' parameters are cleared.
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)
            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            Return returnValue
        End Function
        '=== End Billing_VouchersGet ==============================================================

        '=== Begin Billing_VoucherUpdate ==============================================================================
        Friend Shared Function Billing_VoucherUpdate(ByRef Connection As SqlConnection, ByVal VoucherCode_param As String, ByVal AccountId_param As Integer, ByVal Description_param As String, ByVal MoneyWorth_param As Decimal, ByVal PercentageWorth_param As Decimal, ByVal IsEnabled_param As Boolean, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByVal InvoiceIdUsed_param As Integer, ByVal VoucherUsedTransactionCreditId_param As Integer, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
            ' The code and account id come first and form the same lookup key that the delete and
            ' get calls use. Every other field is resent in full, and LastModifiedDate takes the
            ' place of CreationDate.
            Dim command As New SqlCommand()
            command.Connection = Connection
            command.CommandText = "Billing_VoucherUpdate"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@VoucherCode", SqlDbType.NVarChar).Value = VoucherCode_param
            command.Parameters("@VoucherCode").Direction = ParameterDirection.Input

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
            command.Parameters("@Description").Direction = ParameterDirection.Input

            command.Parameters.Add("@MoneyWorth", SqlDbType.Money).Value = MoneyWorth_param
            command.Parameters("@MoneyWorth").Direction = ParameterDirection.Input

            command.Parameters.Add("@PercentageWorth", SqlDbType.Decimal).Value = PercentageWorth_param
            command.Parameters("@PercentageWorth").Direction = ParameterDirection.Input

            command.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = IsEnabled_param
            command.Parameters("@IsEnabled").Direction = ParameterDirection.Input

            command.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
            command.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
            command.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input

            ' As in the insert, the two "used" fields must carry an integer on every update,
            ' because SQL NULL cannot be passed through them.
            command.Parameters.Add("@InvoiceIdUsed", SqlDbType.Int).Value = InvoiceIdUsed_param
            command.Parameters("@InvoiceIdUsed").Direction = ParameterDirection.Input

            command.Parameters.Add("@VoucherUsedTransactionCreditId", SqlDbType.Int).Value = VoucherUsedTransactionCreditId_param
            command.Parameters("@VoucherUsedTransactionCreditId").Direction = ParameterDirection.Input

            command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue


            ' When counts are on, 0 means no voucher matched the code and account pair.
            RecordsAffected = command.ExecuteNonQuery()

            ' @return is read before Parameters.Clear, because the named lookup fails once the
            ' collection is empty.
            Dim returnValue As Integer = CInt(command.Parameters("@return").Value)

            If Not command Is Nothing Then
                command.Parameters.Clear()
                command.Dispose()
            End If
            ' The procedure's status is returned unchanged for the caller to interpret.
            Return returnValue
        End Function
        '=== End Billing_VoucherUpdate ==============================================================

    End Class
End Namespace
