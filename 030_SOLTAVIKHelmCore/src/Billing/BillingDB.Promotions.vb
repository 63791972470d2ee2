' Wraps stored procedures for promotions, recurring transactions and per-account name/value
' settings. Each shared function builds one SqlCommand on a connection the caller supplies, binds
' typed input parameters plus a "@return" slot for the procedure's return code, then executes.
' Write-style methods use ExecuteNonQuery, report the row count through RecordsAffected and copy
' any InputOutput values back into ByRef arguments. Read-style methods pass the reader from
' ExecuteReader through Helm4DB.BufferReader into dr. The functions share no state between calls,
' so they can be called in any order; the caller owns the connection and must open it before any
' call.
Imports System.Diagnostics.CodeAnalysis
Imports System.Data.SqlClient
Imports System.Data

Namespace Billing
Partial Friend NotInheritable Class BillingDB

#Region " Stored Procedures "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_PromotionAdd
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_PromotionAdd(ByRef Connection As SqlClient.SqlConnection, ByVal PromotionCode_param As String, ByVal AccountId_param As Integer, ByVal Description_param As String, ByVal MoneyWorth_param As Decimal, ByVal PercentageWorth_param As Decimal, ByVal IsEnabled_param As Boolean, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByVal MaximumUsagePerAccount_param As Integer, ByVal MaximumUsage_param As Integer, ByVal MinimumSpend_param As Decimal, ByVal CreationDate_param As Long, ByVal DurationType_param As Integer, ByVal Duration_param As Integer, ByVal Interval_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' The connection is only assigned to the command, never reassigned, so passing it ByRef
        ' does not change the caller's reference. It must already be open, or SqlClient throws
        ' InvalidOperationException at execute time. The command's Transaction is not set, so
        ' SqlClient rejects the execute if the connection has a pending local SqlTransaction.
        command.Connection = Connection

        ' With CommandType.StoredProcedure, SqlClient sends the parameters below by name, so each
        ' name added here must match a parameter declared by the procedure. Renaming one on either
        ' side breaks the call even if the order stays the same.
        command.CommandText = "Billing_PromotionAdd"
        command.CommandType = CommandType.StoredProcedure

        ' No Size is given, so SqlClient takes the length from the string value. A Nothing string
        ' is not sent as SQL NULL: a null Value counts as no value supplied, so the procedure's
        ' default applies, or the call fails if the procedure has none. Sending NULL needs
        ' DBNull.Value.
        command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
        command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

        ' The promotion is identified by the pair of code and account id, and the Delete, Get and
        ' Usage calls below take the same pair.
        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        command.Parameters("@Description").Direction = ParameterDirection.Input

        ' Money holds four decimal places with a range of about plus or minus 922 trillion. A
        ' Decimal outside that range makes the execute fail rather than clamp.
        command.Parameters.Add("@MoneyWorth", SqlDbType.Money).Value = MoneyWorth_param
        command.Parameters("@MoneyWorth").Direction = ParameterDirection.Input

        ' Precision and Scale are left unset, so SqlClient takes them from the value itself. For
        ' example, 12.5 goes out as precision 3, scale 1, and the procedure's declared type then
        ' decides how it is stored.
        command.Parameters.Add("@PercentageWorth", SqlDbType.Decimal).Value = PercentageWorth_param
        command.Parameters("@PercentageWorth").Direction = ParameterDirection.Input

        ' A Boolean maps to Bit as True to 1 and False to 0.
        command.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = IsEnabled_param
        command.Parameters("@IsEnabled").Direction = ParameterDirection.Input

        ' Dates travel as 64-bit integers, unchanged from the caller. Nothing here checks that the
        ' start comes before the end, so any such rule has to live in the caller or the procedure.
        command.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
        command.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
        command.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input

        ' The usage limits are passed through as given. Zero or negative values are not rejected
        ' here.
        command.Parameters.Add("@MaximumUsagePerAccount", SqlDbType.Int).Value = MaximumUsagePerAccount_param
        command.Parameters("@MaximumUsagePerAccount").Direction = ParameterDirection.Input

        command.Parameters.Add("@MaximumUsage", SqlDbType.Int).Value = MaximumUsage_param
        command.Parameters("@MaximumUsage").Direction = ParameterDirection.Input

        command.Parameters.Add("@MinimumSpend", SqlDbType.Money).Value = MinimumSpend_param
        command.Parameters("@MinimumSpend").Direction = ParameterDirection.Input

        ' The creation timestamp comes from the caller and is not generated in this method.
        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' The duration type, duration and interval always travel together. The same three values
        ' reappear as the Promotion* parameters of the recurring-transaction calls.
        command.Parameters.Add("@DurationType", SqlDbType.Int).Value = DurationType_param
        command.Parameters("@DurationType").Direction = ParameterDirection.Input

        command.Parameters.Add("@Duration", SqlDbType.Int).Value = Duration_param
        command.Parameters("@Duration").Direction = ParameterDirection.Input

        command.Parameters.Add("@Interval", SqlDbType.Int).Value = Interval_param
        command.Parameters("@Interval").Direction = ParameterDirection.Input

        ' No value is assigned, because a ReturnValue parameter only receives the integer from the
        ' procedure's RETURN statement. SQL Server gives 0 when the procedure returns without an
        ' explicit value.
        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the total number of rows changed by INSERT, UPDATE and DELETE
        ' statements in the procedure. If the procedure runs with SET NOCOUNT ON, it returns -1.
        ' For example, one inserted promotion row yields 1 with counting on and -1 with it off.
        RecordsAffected = command.ExecuteNonQuery()
        ' The return value is read only after the execute, because the Value of a ReturnValue
        ' parameter is filled in during execution. If the execute throws, this line and the
        ' cleanup below are not reached.
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        ' Clearing the parameters and disposing the command releases only the command. The
        ' connection stays open for the caller's next call.
        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The procedure's return code is returned separately from RecordsAffected. Callers that
        ' want both outcomes must check the return value and the ByRef count.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_PromotionDelete
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_PromotionDelete(ByRef Connection As SqlClient.SqlConnection, ByVal PromotionCode_param As String, ByVal AccountId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Needs the same open connection as the Add call, and the command is built in the same
        ' way.
        command.Connection = Connection

        command.CommandText = "Billing_PromotionDelete"
        command.CommandType = CommandType.StoredProcedure

        ' The same code-and-account pair as in Billing_PromotionAdd picks the promotion to delete.
        ' No other fields are sent.
        command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
        command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' When no promotion matches the pair and row counting is on, RecordsAffected comes back as
        ' 0. The result code then depends on the procedure's RETURN.
        RecordsAffected = command.ExecuteNonQuery()
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The procedure's return code is passed back as the function result.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_PromotionGet
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_PromotionGet(ByRef Connection As SqlClient.SqlConnection, ByVal PromotionCode_param As String, ByVal AccountId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Hands back an open reader through dr, and the caller owns it and must close it.
        command.Connection = Connection

        ' Same code-and-account lookup as the delete, but the result rows are returned through dr
        ' instead of a row count.
        command.CommandText = "Billing_PromotionGet"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
        command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' CommandBehavior.Default does not include CloseConnection, so closing the reader handed
        ' back in dr leaves the caller's connection open. The raw reader is wrapped by
        ' Helm4DB.BufferReader before it is assigned to dr.
        dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))
        ' The return code is read right after the reader is obtained, in the same sequence as the
        ' write methods.
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        ' The command is disposed before returning, and dr is the only handle the caller receives
        ' from this call.
        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_PromotionsGet
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_PromotionsGet(ByRef Connection As SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition as the single-promotion read.
        command.Connection = Connection

        command.CommandText = "Billing_PromotionsGet"
        command.CommandType = CommandType.StoredProcedure

        ' Only the account id is sent, so the procedure decides which of that account's promotions
        ' come back and in what order.
        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The reader is handed back through Helm4DB.BufferReader, as in Billing_PromotionGet.
        ' Closing it leaves the connection open because of CommandBehavior.Default.
        dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The return code from "@return" is the function result. The rows themselves come back
        ' only through dr.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_PromotionUpdate
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_PromotionUpdate(ByRef Connection As SqlClient.SqlConnection, ByVal PromotionCode_param As String, ByVal AccountId_param As Integer, ByVal Description_param As String, ByVal MoneyWorth_param As Decimal, ByVal PercentageWorth_param As Decimal, ByVal IsEnabled_param As Boolean, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByVal MaximumUsagePerAccount_param As Integer, ByVal MaximumUsage_param As Integer, ByVal MinimumSpend_param As Decimal, ByVal LastModifiedDate_param As Long, ByVal DurationType_param As Integer, ByVal Duration_param As Integer, ByVal Interval_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition and same command setup as Billing_PromotionAdd.
        command.Connection = Connection

        command.CommandText = "Billing_PromotionUpdate"
        command.CommandType = CommandType.StoredProcedure

        ' The code-and-account pair selects the row to update. Sending a pair that no row has
        ' changes nothing, and RecordsAffected shows 0 when counting is on.
        command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
        command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' Every field is sent on each update, so callers must pass the current values of fields
        ' they do not mean to change. Nothing here merges partial changes.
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

        command.Parameters.Add("@MaximumUsagePerAccount", SqlDbType.Int).Value = MaximumUsagePerAccount_param
        command.Parameters("@MaximumUsagePerAccount").Direction = ParameterDirection.Input

        command.Parameters.Add("@MaximumUsage", SqlDbType.Int).Value = MaximumUsage_param
        command.Parameters("@MaximumUsage").Direction = ParameterDirection.Input

        command.Parameters.Add("@MinimumSpend", SqlDbType.Money).Value = MinimumSpend_param
        command.Parameters("@MinimumSpend").Direction = ParameterDirection.Input

        ' LastModifiedDate takes the place of the Add call's CreationDate, so the creation
        ' timestamp is not sent on update.
        command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        ' The duration fields are passed through unchanged, as in Billing_PromotionAdd.
        command.Parameters.Add("@DurationType", SqlDbType.Int).Value = DurationType_param
        command.Parameters("@DurationType").Direction = ParameterDirection.Input

        command.Parameters.Add("@Duration", SqlDbType.Int).Value = Duration_param
        command.Parameters("@Duration").Direction = ParameterDirection.Input

        command.Parameters.Add("@Interval", SqlDbType.Int).Value = Interval_param
        command.Parameters("@Interval").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The row count and return code are gathered in the same order as in Billing_PromotionAdd.
        RecordsAffected = command.ExecuteNonQuery()
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The procedure's return code is the function result.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_PromotionUsageGet
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_PromotionUsageGet(ByRef Connection As SqlClient.SqlConnection, ByVal PromotionCode_param As String, ByVal AccountId_param As Integer, ByRef Usage_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition as the other promotion calls.
        command.Connection = Connection

        command.CommandText = "Billing_PromotionUsageGet"
        command.CommandType = CommandType.StoredProcedure

        ' The usage is looked up by the same code-and-account pair used by the other promotion
        ' calls.
        command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
        command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' InputOutput sends the caller's current Usage_param value in and later overwrites it with
        ' the value the procedure leaves in "@Usage". For example, passing 0 when the procedure
        ' sets 2 leaves Usage_param at 2.
        command.Parameters.Add("@Usage", SqlDbType.Int).Value = Usage_param
        command.Parameters("@Usage").Direction = ParameterDirection.InputOutput

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The count comes back through the parameter, not as rows. ExecuteNonQuery is used because
        ' no result set is read, and RecordsAffected is often -1 or 0 for a pure lookup.
        RecordsAffected = command.ExecuteNonQuery()
        ' If the procedure leaves "@Usage" NULL, Value is DBNull and CType throws
        ' InvalidCastException. Usage_param then keeps its old value, and the return code below is
        ' never read.
        Usage_param = CType(command.Parameters("@Usage").Value, Integer)
        ' The return code is read after the output value, and both are filled in during the same
        ' execute.
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The function result is the return code, kept separate from the usage count written to
        ' Usage_param.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_RecurringTransactionAdd
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_RecurringTransactionAdd(ByRef Connection As SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByVal Description_param As String, ByVal StartDate_param As Long, ByVal Recurrence_param As Integer, ByVal RecurrenceType_param As Byte, ByVal RecurringFee_param As Decimal, ByVal NextRecurrence_param As Long, ByVal PromotionCode_param As String, ByVal Quantity_param As Integer, ByVal CreationDate_param As Long, ByVal PromotionDurationType_param As Integer, ByVal PromotionDuration_param As Integer, ByVal PromotionInterval_param As Integer, ByVal PromotionMoneyWorth_param As Decimal, ByVal PromotionPercentageworth_param As Decimal, ByRef RecurringTransactionId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition as the promotion calls.
        command.Connection = Connection

        command.CommandText = "Billing_RecurringTransactionAdd"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        command.Parameters("@Description").Direction = ParameterDirection.Input

        ' StartDate and NextRecurrence are separate 64-bit values, and this method does not derive
        ' one from the other. The caller computes the first next-run value.
        command.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        command.Parameters("@StartDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
        command.Parameters("@Recurrence").Direction = ParameterDirection.Input

        ' A Byte maps directly to TinyInt, so both sides share the range 0 to 255.
        command.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
        command.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

        command.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
        command.Parameters("@RecurringFee").Direction = ParameterDirection.Input

        command.Parameters.Add("@NextRecurrence", SqlDbType.BigInt).Value = NextRecurrence_param
        command.Parameters("@NextRecurrence").Direction = ParameterDirection.Input

        ' The promotion code is stored with its duration, interval and worth values passed
        ' explicitly below. Those values are not looked up here from the promotion tables, so the
        ' caller copies them in at creation time.
        command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
        command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

        ' Quantity is passed as given, so zero or negative values reach the procedure unchecked.
        command.Parameters.Add("@Quantity", SqlDbType.Int).Value = Quantity_param
        command.Parameters("@Quantity").Direction = ParameterDirection.Input

        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionDurationType", SqlDbType.Int).Value = PromotionDurationType_param
        command.Parameters("@PromotionDurationType").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionDuration", SqlDbType.Int).Value = PromotionDuration_param
        command.Parameters("@PromotionDuration").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionInterval", SqlDbType.Int).Value = PromotionInterval_param
        command.Parameters("@PromotionInterval").Direction = ParameterDirection.Input

        ' The promotion's money and percentage worth are sent with the same SqlDbType mapping as
        ' in Billing_PromotionAdd, Money and Decimal.
        command.Parameters.Add("@PromotionMoneyWorth", SqlDbType.Money).Value = PromotionMoneyWorth_param
        command.Parameters("@PromotionMoneyWorth").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionPercentageworth", SqlDbType.Decimal).Value = PromotionPercentageworth_param
        command.Parameters("@PromotionPercentageworth").Direction = ParameterDirection.Input

        ' InputOutput sends whatever id the caller's variable holds and receives the id the
        ' procedure sets. The incoming value is sent but is not needed by this method.
        command.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
        command.Parameters("@RecurringTransactionId").Direction = ParameterDirection.InputOutput

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The row count, the new id and the return code are all filled in by this single execute.
        RecordsAffected = command.ExecuteNonQuery()
        ' The new id is copied back to the caller only after a successful execute. A NULL output
        ' throws InvalidCastException, and the caller's variable is not changed.
        RecurringTransactionId_param = CType(command.Parameters("@RecurringTransactionId").Value, Integer)
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The return code is the function result, and the new id is available only through
        ' RecurringTransactionId_param.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_RecurringTransactionDelete
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_RecurringTransactionDelete(ByRef Connection As SqlClient.SqlConnection, ByVal RecurringTransactionId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition as the other recurring-transaction calls.
        command.Connection = Connection

        command.CommandText = "Billing_RecurringTransactionDelete"
        command.CommandType = CommandType.StoredProcedure

        ' Only the transaction id is sent. Unlike the promotion delete, no account id narrows the
        ' match.
        command.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
        command.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected shows whether a row was removed: 1 or 0 with counting on, -1 with
        ' NOCOUNT.
        RecordsAffected = command.ExecuteNonQuery()
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The procedure's return code is the function result.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_RecurringTransactionGet
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_RecurringTransactionGet(ByRef Connection As SqlClient.SqlConnection, ByVal RecurringTransactionId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition as the other recurring-transaction calls.
        command.Connection = Connection

        command.CommandText = "Billing_RecurringTransactionGet"
        command.CommandType = CommandType.StoredProcedure

        ' The single transaction is selected by id alone, the same key used by the delete.
        command.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
        command.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The reader follows the same rules as the promotion reads: it is wrapped by
        ' Helm4DB.BufferReader, and closing it leaves the connection open.
        dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The return code is the function result, and the row data comes back only through dr.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_RecurringTransactionsGet
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_RecurringTransactionsGet(ByRef Connection As SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition as the other recurring-transaction calls.
        command.Connection = Connection

        command.CommandText = "Billing_RecurringTransactionsGet"
        command.CommandType = CommandType.StoredProcedure

        ' Filtering is by account only, so each recurring transaction for the account that the
        ' procedure selects comes back in one reader.
        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The reader is handed over as in Billing_RecurringTransactionGet.
        dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The function result is the procedure's return code.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_RecurringTransactionUpdate
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_RecurringTransactionUpdate(ByRef Connection As SqlClient.SqlConnection, ByVal RecurringTransactionId_param As Integer, ByVal AccountId_param As Integer, ByVal Description_param As String, ByVal StartDate_param As Long, ByVal Recurrence_param As Integer, ByVal RecurrenceType_param As Byte, ByVal RecurringFee_param As Decimal, ByVal NextRecurrence_param As Long, ByVal LastRecurrence_param As Long, ByVal PromotionCode_param As String, ByVal Quantity_param As Integer, ByVal LastModifiedDate_param As Long, ByVal PromotionDurationType_param As Integer, ByVal PromotionDuration_param As Integer, ByVal PromotionInterval_param As Integer, ByVal PromotionMoneyWorth_param As Decimal, ByVal PromotionPercentageWorth_param As Decimal, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition and command setup as Billing_RecurringTransactionAdd.
        command.Connection = Connection

        command.CommandText = "Billing_RecurringTransactionUpdate"
        command.CommandType = CommandType.StoredProcedure

        ' The id is an input here, unlike the InputOutput id in Billing_RecurringTransactionAdd,
        ' so an update cannot change which row it targets.
        command.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
        command.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

        ' The account id is sent as data alongside the id rather than as part of the key. Whether
        ' a changed account id is accepted is up to the procedure.
        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        command.Parameters("@Description").Direction = ParameterDirection.Input

        command.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        command.Parameters("@StartDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
        command.Parameters("@Recurrence").Direction = ParameterDirection.Input

        command.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
        command.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

        command.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
        command.Parameters("@RecurringFee").Direction = ParameterDirection.Input

        ' NextRecurrence and LastRecurrence are both caller-supplied. Advancing the schedule means
        ' computing both values before this call, because nothing here derives one from the other
        ' or from Recurrence.
        command.Parameters.Add("@NextRecurrence", SqlDbType.BigInt).Value = NextRecurrence_param
        command.Parameters("@NextRecurrence").Direction = ParameterDirection.Input

        ' LastRecurrence exists only on update, and the Add call does not send it, so its initial
        ' value is set by the procedure or table.
        command.Parameters.Add("@LastRecurrence", SqlDbType.BigInt).Value = LastRecurrence_param
        command.Parameters("@LastRecurrence").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
        command.Parameters("@PromotionCode").Direction = ParameterDirection.Input

        command.Parameters.Add("@Quantity", SqlDbType.Int).Value = Quantity_param
        command.Parameters("@Quantity").Direction = ParameterDirection.Input

        ' The modified timestamp comes from the caller, and the creation date is not sent on
        ' update.
        command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionDurationType", SqlDbType.Int).Value = PromotionDurationType_param
        command.Parameters("@PromotionDurationType").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionDuration", SqlDbType.Int).Value = PromotionDuration_param
        command.Parameters("@PromotionDuration").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionInterval", SqlDbType.Int).Value = PromotionInterval_param
        command.Parameters("@PromotionInterval").Direction = ParameterDirection.Input

        command.Parameters.Add("@PromotionMoneyWorth", SqlDbType.Money).Value = PromotionMoneyWorth_param
        command.Parameters("@PromotionMoneyWorth").Direction = ParameterDirection.Input

        ' This parameter is spelled with a capital W, "@PromotionPercentageWorth", while the Add
        ' call sends "@PromotionPercentageworth". Each must match its own procedure's declaration.
        command.Parameters.Add("@PromotionPercentageWorth", SqlDbType.Decimal).Value = PromotionPercentageWorth_param
        command.Parameters("@PromotionPercentageWorth").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected is 1 for a matched row and 0 for an unknown id when counting is on.
        RecordsAffected = command.ExecuteNonQuery()
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The procedure's return code is the function result.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_SettingAdd
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_SettingAdd(ByRef Connection As SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByVal Name_param As String, ByVal Value_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition as the other calls in this class.
        command.Connection = Connection

        command.CommandText = "Billing_SettingAdd"
        command.CommandType = CommandType.StoredProcedure

        ' A setting is keyed by account id plus name, and the same pair drives the delete and get
        ' calls below.
        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        command.Parameters("@Name").Direction = ParameterDirection.Input

        ' The value is always sent as a string, so any number, flag or date must be formatted by
        ' the caller and parsed again after reading it back.
        command.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
        command.Parameters("@Value").Direction = ParameterDirection.Input

        ' The creation timestamp comes from the caller, as in the other Add calls.
        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The row count follows the same NOCOUNT rules as the other write calls.
        RecordsAffected = command.ExecuteNonQuery()
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The procedure's return code is the function result.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_SettingDelete
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_SettingDelete(ByRef Connection As SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByVal Name_param As String, ByRef RecordsAffected As Integer) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same connection precondition as Billing_SettingAdd.
        command.Connection = Connection

        command.CommandText = "Billing_SettingDelete"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' A Nothing name is not sent as NULL but treated as missing, so the procedure's default
        ' applies or the call fails.
        command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        command.Parameters("@Name").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected is 0 when no setting has this account-and-name pair and counting is on.
        RecordsAffected = command.ExecuteNonQuery()
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The procedure's return code is the function result.
        Return output

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Calls the sproc Billing_SettingGet
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <SuppressMessage("Microsoft.Design", "CA1021")> _
    Friend Shared Function Billing_SettingGet(ByRef Connection As SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByVal Name_param As String, ByRef dr As System.Data.IDataReader) As Integer

        ' Create a SqlCommand object for this query
        Dim command As New SqlClient.SqlCommand()
        ' Same reader ownership rules as Billing_PromotionGet. The caller must close dr.
        command.Connection = Connection

        ' The lookup uses the same account-and-name pair as Billing_SettingDelete.
        command.CommandText = "Billing_SettingGet"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        command.Parameters("@Name").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The reader is wrapped by Helm4DB.BufferReader as in the other reads, and the setting's
        ' value comes back as the string stored by Billing_SettingAdd.
        dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))
        Dim output As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not command Is Nothing) Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The function result is the procedure's return code, and the setting itself is read only
        ' through dr.
        Return output

    End Function

#End Region

End Class

End Namespace
