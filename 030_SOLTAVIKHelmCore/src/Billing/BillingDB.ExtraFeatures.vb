' Runs SQL Server stored procedures for extra-feature billing data: feature costs, promotions,
' links to recurring transactions, transaction debits, and the link from a form-based gateway
' transaction to an invoice. Each function follows the same path. It builds a new SqlCommand on
' the caller's open connection and names a procedure with the same name as the function. It binds
' the inputs by name with fixed SQL types, adds a ReturnValue parameter, executes, and returns the
' procedure's integer RETURN code. Write functions also report a row count through
' RecordsAffected, and read functions pass back whatever Helm4DB.BufferReader returns through dr.
' These functions keep no state between calls; the connection and its lifetime belong to the
' caller.
Imports System.Data.SqlClient

Namespace Billing

    Partial Friend NotInheritable Class BillingDB

        ''' <summary>
        ''' Sends all ten fields of one cost record to the update procedure on every call, so a
        ''' caller changing one field still supplies values for the rest. The Integer result is the
        ''' procedure's RETURN code, kept apart from RecordsAffected. For example, a procedure that
        ''' updates one row, fires a trigger that writes one more row, and then returns 0 yields a
        ''' result of 0 and RecordsAffected 2.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureCostUpdate(ByRef Connection As SqlConnection, _
                                ByVal ExtraFeatureCostId_param As Integer, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByVal Recurrence_param As Integer, _
                                ByVal RecurrenceType_param As Byte, _
                                ByVal SetupFee_param As Decimal, _
                                ByVal RecurringFee_param As Decimal, _
                                ByVal IsAvailable_param As Boolean, _
                                ByVal AvailableStartDate_param As Long, _
                                ByVal AvailableEndDate_param As Long, _
                                ByVal LastModifiedDate_param As Long, _
                                ByRef RecordsAffected As Integer
                                ) As Integer

            ' A fresh command is built on each call and is never reused, so no parameter or
            ' setting carries over from an earlier call.
            Dim SqlCmd As New SqlCommand

            ' The connection must already be open, because executing on a closed connection throws
            ' InvalidOperationException. No Transaction is assigned to the command, so the execute
            ' also throws if the caller has begun a SqlTransaction on this connection. The ByRef
            ' connection is only read here, never replaced.
            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureCostUpdate"
            ' With StoredProcedure, SqlClient binds parameters by name. Each name below must match
            ' a parameter the procedure declares, and the order in which they are added does not
            ' matter.
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@ExtraFeatureCostId", SqlDbType.Int).Value = ExtraFeatureCostId_param
            SqlCmd.Parameters("@ExtraFeatureCostId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
            SqlCmd.Parameters("@Recurrence").Direction = ParameterDirection.Input
            ' TinyInt takes the Byte unchanged, so the parameter type itself limits RecurrenceType
            ' to 0 through 255.
            SqlCmd.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
            SqlCmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input
            ' Money keeps four decimal places within roughly plus or minus 922 trillion, so a fee
            ' of 12.5 reaches the server as 12.5000. A Decimal outside that range makes the call
            ' fail instead of being clipped.
            SqlCmd.Parameters.Add("@SetupFee", SqlDbType.Money).Value = SetupFee_param
            SqlCmd.Parameters("@SetupFee").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
            SqlCmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input
            ' Bit sends True as 1 and False as 0.
            SqlCmd.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
            SqlCmd.Parameters("@IsAvailable").Direction = ParameterDirection.Input
            ' The three dates travel as 64-bit integers, not as SQL date types. No conversion
            ' happens on this side, so the procedure receives exactly the Long the caller passed.
            SqlCmd.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
            SqlCmd.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
            SqlCmd.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            SqlCmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            ' The ReturnValue parameter needs no input value. It picks up the procedure's RETURN
            ' code, which SQL Server sets to 0 when the procedure ends without an explicit RETURN.
            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' ExecuteNonQuery returns the number of rows changed, including rows changed by
            ' triggers, or -1 when the procedure sets NOCOUNT ON. A SqlException from the server
            ' propagates to the caller before this assignment, leaving RecordsAffected with
            ' whatever value the caller passed in.
            RecordsAffected = SqlCmd.ExecuteNonQuery()
            ' The server fills output and return parameters only once execution completes, so this
            ' read must stay after the execute. The Object value is converted implicitly to the
            ' Integer result.
            Billing_ExtraFeatureCostUpdate = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                ' Clearing the parameters detaches them from this command before it is disposed.
                ' These cleanup lines run only when the execute returned normally.
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Deletes by feature id alone; any effect on related cost, promotion or debit rows is up
        ''' to the procedure. A RecordsAffected of 0 means no row matched, while -1 only means the
        ''' procedure suppressed counts, so callers should not treat -1 as a failure.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureDelete(ByRef Connection As SqlConnection, _
                            ByVal ExtraFeatureId_param As Integer, _
                            ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureDelete"
            SqlCmd.CommandType = CommandType.StoredProcedure

            ' The id is the only input, so a value of 0 or a nonexistent id still runs the
            ' procedure; whether that counts as an error shows only in the return code.
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeatureDelete = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Links a promotion code to an account and a feature, with one availability flag for the
        ''' setup charge and one for recurring charges. The same three values (code, account,
        ''' feature) are what the Get, Update and Delete promotion functions below take, so callers
        ''' must pass identical values to reach this link again.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeaturePromotionAdd(ByRef Connection As SqlConnection, _
                            ByVal PromotionCode_param As String, _
                            ByVal AccountId_param As Integer, _
                            ByVal ExtraFeatureId_param As Integer, _
                            ByVal IsAvailableOnSetup_param As Boolean, _
                            ByVal IsAvailableOnRecurrence_param As Boolean, _
                            ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeaturePromotionAdd"
            SqlCmd.CommandType = CommandType.StoredProcedure

            ' NVarChar is added without a size, so SqlClient sizes the parameter from the string's
            ' length on each call. A Nothing code leaves Value as null, which SqlClient treats as
            ' an omitted parameter rather than SQL NULL. The call then fails unless the procedure
            ' gives @PromotionCode a default.
            SqlCmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            SqlCmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            SqlCmd.Parameters("@AccountId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
            ' The two flags are independent: sending True and False marks the promotion as
            ' available for the setup charge only.
            SqlCmd.Parameters.Add("@IsAvailableOnSetup", SqlDbType.Bit).Value = IsAvailableOnSetup_param
            SqlCmd.Parameters("@IsAvailableOnSetup").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@IsAvailableOnRecurrence", SqlDbType.Bit).Value = IsAvailableOnRecurrence_param
            SqlCmd.Parameters("@IsAvailableOnRecurrence").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The row count depends on the procedure. A plain single insert that is not under
            ' NOCOUNT gives 1 here, so a caller checking for success should rely on the return
            ' code as well.
            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeaturePromotionAdd = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Takes the same code, account and feature trio as the add function, without the two
        ''' flags. A code that differs only in letter case may or may not match, depending on the
        ''' column's collation on the server.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeaturePromotionDelete(ByRef Connection As SqlConnection, _
                    ByVal PromotionCode_param As String, _
                    ByVal AccountId_param As Integer, _
                    ByVal ExtraFeatureId_param As Integer, _
                    ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeaturePromotionDelete"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            SqlCmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            SqlCmd.Parameters("@AccountId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeaturePromotionDelete = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' The caller receives an open reader and owns it: it must close it. With
        ''' CommandBehavior.Default, closing the reader leaves the connection open.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeaturePromotionGet(ByRef Connection As SqlConnection, _
                    ByVal PromotionCode_param As String, _
                    ByVal AccountId_param As Integer, _
                    ByVal ExtraFeatureId_param As Integer, _
                    ByRef dr As IDataReader) As Integer

            ' Unlike the write functions, this one has no RecordsAffected; results come back as
            ' rows through dr. If ExecuteReader throws, dr keeps whatever the caller passed in.
            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeaturePromotionGet"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            SqlCmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            SqlCmd.Parameters("@AccountId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' ExecuteReader's live reader is handed straight to BufferReader, and dr receives
            ' whatever BufferReader returns, not necessarily the SqlDataReader itself.
            dr = Helm4DB.BufferReader(SqlCmd.ExecuteReader(CommandBehavior.Default))
            ' ADO.NET fills a ReturnValue parameter on a reader command only once its
            ' SqlDataReader has been closed. This line therefore has to stay after the
            ' BufferReader call, and moving it earlier could only read an unset value.
            Billing_ExtraFeaturePromotionGet = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Lists promotions for a feature and an account. Its parameters are in
        ''' feature-then-account order, unlike the single-promotion functions, which take account
        ''' first. Positional callers must follow this signature; the SQL side binds by name and is
        ''' unaffected.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeaturePromotionsGet(ByRef Connection As SqlConnection, _
                    ByVal ExtraFeatureId_param As Integer, _
                    ByVal AccountId_param As Integer, _
                    ByRef dr As IDataReader) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeaturePromotionsGet"
            SqlCmd.CommandType = CommandType.StoredProcedure

            ' Both filters are plain Int values, not nullable ones, so this function cannot send
            ' NULL to ask for "any account" or "any feature". Any such wildcard must be a sentinel
            ' value that the procedure recognizes.
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            SqlCmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The same reader ownership applies as for a single promotion: the caller closes it.
            dr = Helm4DB.BufferReader(SqlCmd.ExecuteReader(CommandBehavior.Default))
            Billing_ExtraFeaturePromotionsGet = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function


        ''' <summary>
        ''' Takes exactly the same inputs as PromotionAdd, in the same order; only the procedure
        ''' name differs. Which of these values the procedure uses to find the row and which it
        ''' writes is decided on the server. A field added to one of the two functions usually has
        ''' to be added to the other.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeaturePromotionUpdate(ByRef Connection As SqlConnection, _
            ByVal PromotionCode_param As String, _
            ByVal AccountId_param As Integer, _
            ByVal ExtraFeatureId_param As Integer, _
            ByVal IsAvailableOnSetup_param As Boolean, _
            ByVal IsAvailableOnRecurrence_param As Boolean, _
            ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeaturePromotionUpdate"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            SqlCmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            SqlCmd.Parameters("@AccountId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@IsAvailableOnSetup", SqlDbType.Bit).Value = IsAvailableOnSetup_param
            SqlCmd.Parameters("@IsAvailableOnSetup").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@IsAvailableOnRecurrence", SqlDbType.Bit).Value = IsAvailableOnRecurrence_param
            SqlCmd.Parameters("@IsAvailableOnRecurrence").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' When the code, account and feature match no existing link, RecordsAffected is 0 (or
            ' -1 under NOCOUNT). No exception is raised on this side, so callers must check the
            ' count or the return code.
            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeaturePromotionUpdate = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Ties a recurring transaction to a package extra feature and to the cost record it was
        ''' priced from. The cost id is the same value that CostUpdate and
        ''' RecurringTransactionsByCostGet take, which lets a cost be traced back to the recurring
        ''' transactions that use it.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureRecurringTransactionAdd(ByRef Connection As SqlConnection, _
                                       ByVal RecurringTransactionId_param As Integer, _
                                       ByVal PackageExtraFeatureId_param As Integer, _
                                       ByVal ExtraFeatureCostId_param As Integer, _
                                       ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureRecurringTransactionAdd"
            SqlCmd.CommandType = CommandType.StoredProcedure

            ' All three ids are sent as non-null Int values, so an unset id arrives as 0 rather
            ' than NULL.
            SqlCmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            SqlCmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@PackageExtraFeatureId", SqlDbType.Int).Value = PackageExtraFeatureId_param
            SqlCmd.Parameters("@PackageExtraFeatureId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureCostId", SqlDbType.Int).Value = ExtraFeatureCostId_param
            SqlCmd.Parameters("@ExtraFeatureCostId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeatureRecurringTransactionAdd = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Takes only the recurring transaction id, so it cannot limit the delete to one feature or
        ''' cost linked under that id. RecordsAffected shows how many rows the procedure removed.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureRecurringTransactionDelete(ByRef Connection As SqlConnection, _
                    ByVal RecurringTransactionId_param As Integer, _
                    ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureRecurringTransactionDelete"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            SqlCmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeatureRecurringTransactionDelete = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' The caller owns the returned reader and must close it.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureRecurringTransactionGet(ByRef Connection As SqlConnection, _
                          ByVal RecurringTransactionId_param As Integer, _
                          ByRef dr As IDataReader) As Integer

            ' Reads by recurring transaction id. The rows come back through dr, and the integer
            ' result follows the same RETURN-code rules as the write functions.
            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureRecurringTransactionGet"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            SqlCmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The @return value read next is subject to the same rule as in the single-promotion
            ' lookup: it is filled only once the underlying reader has been closed.
            dr = Helm4DB.BufferReader(SqlCmd.ExecuteReader(CommandBehavior.Default))
            Billing_ExtraFeatureRecurringTransactionGet = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function


        ''' <summary>
        ''' Reads recurring-transaction rows by ExtraFeatureCostId, the reverse of
        ''' RecurringTransactionGet, which reads by transaction id. The reader passed back in dr is
        ''' left for the caller to close.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureRecurringTransactionsByCostGet(ByRef Connection As SqlConnection, _
                                                               ByVal ExtraFeatureCostId_param As Integer, _
                                                               ByRef dr As IDataReader) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureRecurringTransactionsByCostGet"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@ExtraFeatureCostId", SqlDbType.Int).Value = ExtraFeatureCostId_param
            SqlCmd.Parameters("@ExtraFeatureCostId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' An id with no matching rows still yields a reader; it simply has no rows, and no
            ' exception is raised.
            dr = Helm4DB.BufferReader(SqlCmd.ExecuteReader(CommandBehavior.Default))
            Billing_ExtraFeatureRecurringTransactionsByCostGet = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function


        ''' <summary>
        ''' Reads by account id alone, so a single call returns every recurring-transaction row the
        ''' procedure finds for that account. The size of the result grows with the account's
        ''' history.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureRecurringTransactionsGet(ByRef Connection As SqlConnection, _
                                        ByVal AccountId_param As Integer, _
                                        ByRef dr As IDataReader) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureRecurringTransactionsGet"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            SqlCmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(SqlCmd.ExecuteReader(CommandBehavior.Default))
            Billing_ExtraFeatureRecurringTransactionsGet = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Sends recurrence, recurrence type and recurring fee as values next to the ids instead of
        ''' an ExtraFeatureCostId, so the procedure receives the amounts themselves. No setup fee is
        ''' part of this call, unlike the cost update.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureTransactionDebitAdd(ByRef Connection As SqlConnection, _
                                    ByVal DebitId_param As Integer, _
                                    ByVal ExtraFeatureId_param As Integer, _
                                    ByVal PackageExtraFeatureId_param As Integer, _
                                    ByVal PlanTransactionDebitId_param As Integer, _
                                    ByVal PackageId_param As Integer, _
                                    ByVal Recurrence_param As Integer, _
                                    ByVal RecurrenceType_param As Byte, _
                                    ByVal RecurringFee_param As Decimal, _
                                    ByVal RecurringTransactionId_param As Integer, _
                                    ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureTransactionDebitAdd"
            SqlCmd.CommandType = CommandType.StoredProcedure

            ' DebitId and ExtraFeatureId come first. DebitDelete and DebitGet take this same pair,
            ' so it is the pair a caller needs to reach the debit later.
            SqlCmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            SqlCmd.Parameters("@DebitId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@PackageExtraFeatureId", SqlDbType.Int).Value = PackageExtraFeatureId_param
            SqlCmd.Parameters("@PackageExtraFeatureId").Direction = ParameterDirection.Input

            ' The remaining ids tie the debit to a plan debit, a package and a recurring
            ' transaction. Each is a non-null Int, so a link that does not apply can only be sent
            ' as a number such as 0.
            SqlCmd.Parameters.Add("@PlanTransactionDebitId", SqlDbType.Int).Value = PlanTransactionDebitId_param
            SqlCmd.Parameters("@PlanTransactionDebitId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
            SqlCmd.Parameters("@PackageId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
            SqlCmd.Parameters("@Recurrence").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
            SqlCmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input
            ' The fee uses the same Money type and range as the cost functions, so a RecurringFee
            ' of 9.99 arrives as 9.9900.
            SqlCmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
            SqlCmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            SqlCmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input


            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A duplicate DebitId and ExtraFeatureId pair, if the table forbids it, surfaces as a
            ' SqlException from this call rather than as a return code.
            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeatureTransactionDebitAdd = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Sends the same DebitId and ExtraFeatureId pair that DebitGet takes. If DebitId matches
        ''' several rows, the feature id is what can narrow the delete, as far as the procedure uses
        ''' it.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureTransactionDebitDelete(ByRef Connection As SqlConnection, _
                            ByVal DebitId_param As Integer, _
                            ByVal ExtraFeatureId_param As Integer, _
                            ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureTransactionDebitDelete"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            SqlCmd.Parameters("@DebitId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A RecordsAffected of 0 means the pair matched nothing. Callers that must know the
            ' debit existed should check this count, or the return code if the procedure sets
            ' NOCOUNT ON.
            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeatureTransactionDebitDelete = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Reads one debit's row or rows by DebitId and ExtraFeatureId. The reader in dr belongs to
        ''' the caller, and the return code is read only after BufferReader has handled it.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureTransactionDebitGet(ByRef Connection As SqlConnection, _
                            ByVal DebitId_param As Integer, _
                            ByVal ExtraFeatureId_param As Integer, _
                            ByRef dr As IDataReader) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureTransactionDebitGet"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            SqlCmd.Parameters("@DebitId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(SqlCmd.ExecuteReader(CommandBehavior.Default))
            Billing_ExtraFeatureTransactionDebitGet = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Lists debits by feature id only, across every DebitId, so the result can grow with the
        ''' number of debits recorded for that feature.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureTransactionDebitsGet(ByRef Connection As SqlConnection, _
                    ByVal ExtraFeatureId_param As Integer, _
                    ByRef dr As IDataReader) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureTransactionDebitsGet"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(SqlCmd.ExecuteReader(CommandBehavior.Default))
            Billing_ExtraFeatureTransactionDebitsGet = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Takes the same ten inputs, in the same order and with the same SQL types, as DebitAdd;
        ''' only the procedure name differs. A field added to one of the two functions has to be
        ''' added to the other so they stay in step.
        ''' </summary>
        Friend Shared Function Billing_ExtraFeatureTransactionDebitUpdate(ByRef Connection As SqlConnection, _
            ByVal DebitId_param As Integer, _
            ByVal ExtraFeatureId_param As Integer, _
            ByVal PackageExtraFeatureId_param As Integer, _
            ByVal PlanTransactionDebitId_param As Integer, _
            ByVal PackageId_param As Integer, _
            ByVal Recurrence_param As Integer, _
            ByVal RecurrenceType_param As Byte, _
            ByVal RecurringFee_param As Decimal, _
            ByVal RecurringTransactionId_param As Integer, _
            ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_ExtraFeatureTransactionDebitUpdate"
            SqlCmd.CommandType = CommandType.StoredProcedure

            SqlCmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            SqlCmd.Parameters("@DebitId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
            SqlCmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@PackageExtraFeatureId", SqlDbType.Int).Value = PackageExtraFeatureId_param
            SqlCmd.Parameters("@PackageExtraFeatureId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@PlanTransactionDebitId", SqlDbType.Int).Value = PlanTransactionDebitId_param
            SqlCmd.Parameters("@PlanTransactionDebitId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
            SqlCmd.Parameters("@PackageId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
            SqlCmd.Parameters("@Recurrence").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
            SqlCmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
            SqlCmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            SqlCmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' If no row matches the pair, RecordsAffected comes back as 0 and no exception is
            ' raised, so an update of a missing debit looks like a quiet no-op unless the return
            ' code says otherwise.
            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_ExtraFeatureTransactionDebitUpdate = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Links a form-based gateway transaction to an invoice, with a creation date passed as a
        ''' 64-bit integer. This is the same Long-to-BigInt form used for the cost availability
        ''' dates, so the value reaches the server without any conversion.
        ''' </summary>
        Friend Shared Function Billing_FormBasedGatewayTransaction_InvoiceAdd(ByRef Connection As SqlConnection, _
                            ByVal TransactionId_param As Integer, _
                            ByVal InvoiceId_param As Integer, _
                            ByVal CreationDate_param As Long, _
                            ByRef RecordsAffected As Integer) As Integer

            Dim SqlCmd As New SqlCommand

            SqlCmd.Connection = Connection
            SqlCmd.CommandText = "Billing_FormBasedGatewayTransaction_InvoiceAdd"
            SqlCmd.CommandType = CommandType.StoredProcedure

            ' Both ids are non-null Int values. An invoice id of 0 is sent as 0, not NULL, and any
            ' check that the invoice exists happens in the procedure or in table constraints.
            SqlCmd.Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            SqlCmd.Parameters("@TransactionId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            SqlCmd.Parameters("@InvoiceId").Direction = ParameterDirection.Input
            SqlCmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            SqlCmd.Parameters("@CreationDate").Direction = ParameterDirection.Input


            SqlCmd.Parameters.Add("@return", SqlDbType.Int)
            SqlCmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The integer result and RecordsAffected follow the same rules as the other write
            ' functions. A rejected link, such as a foreign-key violation, arrives as a
            ' SqlException before either value is set.
            RecordsAffected = SqlCmd.ExecuteNonQuery()
            Billing_FormBasedGatewayTransaction_InvoiceAdd = SqlCmd.Parameters("@return").Value

            If Not SqlCmd Is Nothing Then
                SqlCmd.Parameters.Clear()
                SqlCmd.Dispose()
            End If

        End Function

    End Class

End Namespace
