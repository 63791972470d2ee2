' Each method here wraps one billing stored procedure of the same name for plan costs, plan
' promotions, recurring transactions and plan debits, as a shared member of the partial BillingDB
' class. Every method builds a fresh SqlCommand on the caller's connection and binds its arguments
' as typed input parameters, plus a ReturnValue parameter named @return. It then executes the
' procedure and returns the procedure's integer return status. Write methods report the row count
' through the ByRef RecordsAffected, and read methods hand back, through the ByRef dr, whatever
' Helm4DB.BufferReader makes of the raw reader. Nothing is kept between calls, and the connection
' is never opened or closed here, so the caller must open it first and close it afterwards.
Option Explicit On

Imports System.Data.SqlClient

Namespace Billing

    Partial Friend NotInheritable Class BillingDB

#Region "Billing_PlanCostUpdate"
        ''' <summary>
        ''' Sends new cost and availability values for one plan cost to Billing_PlanCostUpdate and
        ''' returns the procedure's return status, while RecordsAffected receives the count from
        ''' ExecuteNonQuery. Both PlanCostId and PlanId go to the procedure together. Connection is
        ''' declared ByRef but is never reassigned, so the caller's variable comes back unchanged.
        ''' </summary>
        Friend Shared Function Billing_PlanCostUpdate( _
                                                    ByRef Connection As SqlConnection, _
                            ByVal PlanCostId_param As Integer, _
                            ByVal PlanId_param As Integer, _
                            ByVal Recurrence_param As Integer, _
                            ByVal RecurrenceType_param As Byte, _
                            ByVal SetupFee_param As Decimal, _
                            ByVal RecurringFee_param As Decimal, _
                            ByVal IsAvailable_param As Boolean, _
                            ByVal AvailableStartDate_param As Long, _
                            ByVal AvailableEndDate_param As Long, _
                            ByVal LastModifiedDate_param As Long, _
                            ByRef RecordsAffected As Integer _
                    ) As Integer
            ' A new command on every call means no parameters carry over from an earlier call; the
            ' collection is built from nothing each time and cleared at the end.
            Dim cmd As New SqlCommand
            ' The connection must already be open, or SqlClient throws InvalidOperationException
            ' when the command runs. No Transaction is assigned to the command, so a local
            ' SqlTransaction begun by the caller on this connection makes execution throw instead
            ' of joining it.
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanCostUpdate"
            ' With StoredProcedure, CommandText holds only the procedure name and SqlClient passes
            ' each parameter by name, so every "@" name below must match a parameter declared by
            ' the procedure; the order of the Add calls does not matter.
            cmd.CommandType = CommandType.StoredProcedure

            ' Each value is bound with an explicit SqlDbType instead of one inferred from the .NET
            ' type: Integer maps to int, Byte to tinyint, Decimal to money, Boolean to bit and
            ' Long to bigint. Input is already the default Direction, and setting it keeps every
            ' parameter in one pattern.
            cmd.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
            cmd.Parameters("@PlanCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
            cmd.Parameters("@Recurrence").Direction = ParameterDirection.Input

            ' Byte spans exactly the tinyint range 0 to 255, so no value of RecurrenceType_param
            ' can fall outside the SQL type.
            cmd.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
            cmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

            ' Money keeps four decimal places, so a fee such as 19.99 goes through unchanged while
            ' a Decimal with more fractional digits loses the extra ones; an amount beyond money's
            ' range makes the call fail.
            cmd.Parameters.Add("@SetupFee", SqlDbType.Money).Value = SetupFee_param
            cmd.Parameters("@SetupFee").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
            cmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input

            ' True is sent as bit 1 and False as bit 0.
            cmd.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
            cmd.Parameters("@IsAvailable").Direction = ParameterDirection.Input

            ' The three dates travel as raw 64-bit integers with no conversion here, so the caller
            ' and the procedure must agree on how a date is encoded in a Long.
            cmd.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
            cmd.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
            cmd.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            ' This parameter needs no value, and its name is local to the command. SQL Server
            ' fills it with the procedure's RETURN status, which is 0 when the procedure ends
            ' without an explicit RETURN.
            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' ExecuteNonQuery returns the rows touched by all of the procedure's statements, for
            ' example 1 when one row is updated, and -1 if the procedure sets NOCOUNT ON. If it
            ' throws, the exception reaches the caller and RecordsAffected keeps the value it had
            ' on entry.
            RecordsAffected = cmd.ExecuteNonQuery()

            ' Assigning to the function name sets the result without leaving the method, so the
            ' cleanup below still runs. CInt succeeds because a procedure's return status is an
            ' int and is never NULL.
            Billing_PlanCostUpdate = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                ' The result has already been copied out, so clearing the collection and disposing
                ' the command cannot change what the caller receives.
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region


#Region "Billing_PlanDelete"
        ''' <summary>
        ''' Passes only the plan id to Billing_PlanDelete and returns its status. RecordsAffected
        ''' sums the rows touched by every statement in the procedure, so it can be larger than 1
        ''' when more than one row changes.
        ''' </summary>
        Friend Shared Function Billing_PlanDelete( _
                    ByRef Connection As SqlConnection, _
                    ByVal PlanId_param As Integer, _
                    ByRef RecordsAffected As Integer _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanDelete"
            cmd.CommandType = CommandType.StoredProcedure

            ' The id is sent exactly as given with no check on this side, so an unknown id shows
            ' up only through the return status or a RecordsAffected of 0 when NOCOUNT is off.
            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The same row-count rule as in the cost update applies: -1 under NOCOUNT ON,
            ' otherwise the total over all statements.
            RecordsAffected = cmd.ExecuteNonQuery()

            Billing_PlanDelete = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanPromotionAdd"
        ''' <summary>
        ''' Adds a promotion code for one account and plan through Billing_PlanPromotionAdd. The
        ''' Delete and Get methods below take exactly the same trio of PromotionCode, AccountId and
        ''' PlanId, and the Update method takes that trio plus these two flags.
        ''' </summary>
        Friend Shared Function Billing_PlanPromotionAdd( _
                                ByRef Connection As SqlConnection, _
                                ByVal PromotionCode_param As String, _
                                ByVal AccountId_param As Integer, _
                                ByVal PlanId_param As Integer, _
                                ByVal IsAvailableOnSetup_param As Boolean, _
                                ByVal IsAvailableOnRecurrence_param As Boolean, _
                                ByRef RecordsAffected As Integer _
                        ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanPromotionAdd"
            cmd.CommandType = CommandType.StoredProcedure

            ' NVarChar is added without a size, so SqlClient derives one from the string's length
            ' on each call. A Nothing string leaves Value as a null reference, which SqlClient
            ' treats as not supplied rather than as SQL NULL, so the procedure's default applies
            ' if it declares one and otherwise the call fails.
            cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            ' The two flags are independent bits, and all four combinations, including both False,
            ' are passed through as given.
            cmd.Parameters.Add("@IsAvailableOnSetup", SqlDbType.Bit).Value = IsAvailableOnSetup_param
            cmd.Parameters("@IsAvailableOnSetup").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@IsAvailableOnRecurrence", SqlDbType.Bit).Value = IsAvailableOnRecurrence_param
            cmd.Parameters("@IsAvailableOnRecurrence").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A trio that already exists is not detected here; how the procedure handles it
            ' reaches the caller as an exception, a return status or a row count.
            RecordsAffected = cmd.ExecuteNonQuery()

            ' The return status is the only result beyond RecordsAffected, and any meaning of its
            ' values is defined by the procedure.
            Billing_PlanPromotionAdd = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanPromotionDelete"
        ''' <summary>
        ''' Sends the same three identifiers as the Add method to Billing_PlanPromotionDelete and
        ''' returns its status. No flags are needed to remove a promotion.
        ''' </summary>
        Friend Shared Function Billing_PlanPromotionDelete( _
                    ByRef Connection As SqlConnection, _
                    ByVal PromotionCode_param As String, _
                    ByVal AccountId_param As Integer, _
                    ByVal PlanId_param As Integer, _
                    ByRef RecordsAffected As Integer _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanPromotionDelete"
            cmd.CommandType = CommandType.StoredProcedure

            ' The Nothing rule described for the Add method applies here too: a Nothing code is
            ' not sent at all rather than sent as NULL.
            cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' When no row matches the trio, ExecuteNonQuery still completes without error, and a
            ' RecordsAffected of 0 with NOCOUNT off is how the caller can tell.
            RecordsAffected = cmd.ExecuteNonQuery()

            Billing_PlanPromotionDelete = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanPromotionGet"
        ''' <summary>
        ''' The caller owns dr and must close it.
        ''' </summary>
        Friend Shared Function Billing_PlanPromotionGet( _
                    ByRef Connection As SqlConnection, _
                    ByVal PromotionCode_param As String, _
                    ByVal AccountId_param As Integer, _
                    ByVal PlanId_param As Integer, _
                    ByRef dr As IDataReader _
                ) As Integer
            ' Unlike the write methods, this one has no RecordsAffected; rows come back through
            ' dr, and the Integer result is the procedure's return status.
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanPromotionGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' CommandBehavior.Default leaves the connection open when the reader closes, so the
            ' caller can keep using it for later calls. The caller receives only what
            ' Helm4DB.BufferReader returns, not the raw reader.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            ' SqlClient fills a ReturnValue parameter only once the reader it came from has been
            ' closed, so this read must stay after the BufferReader call and never move ahead of
            ' it.
            Billing_PlanPromotionGet = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanPromotionsGet"
        ''' <summary>
        ''' Lists promotions through Billing_PlanPromotionsGet. PlanId comes before AccountId here,
        ''' the reverse of the other promotion methods; both are Integer, so swapped positional
        ''' arguments compile and are sent under the wrong parameter names.
        ''' </summary>
        Friend Shared Function Billing_PlanPromotionsGet( _
                    ByRef Connection As SqlConnection, _
                    ByVal PlanId_param As Integer, _
                    ByVal AccountId_param As Integer, _
                    ByRef dr As IDataReader _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanPromotionsGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The caller owns dr and must close it.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            ' As in the single-promotion Get, the status is read only after the reader has passed
            ' through BufferReader.
            Billing_PlanPromotionsGet = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanPromotionUpdate"
        ''' <summary>
        ''' Sends the two flags for one trio to Billing_PlanPromotionUpdate. Its signature matches
        ''' the Add method parameter for parameter, so a caller switching between them changes only
        ''' the method name.
        ''' </summary>
        Friend Shared Function Billing_PlanPromotionUpdate( _
                                ByRef Connection As SqlConnection, _
                                ByVal PromotionCode_param As String, _
                                ByVal AccountId_param As Integer, _
                                ByVal PlanId_param As Integer, _
                                ByVal IsAvailableOnSetup_param As Boolean, _
                                ByVal IsAvailableOnRecurrence_param As Boolean, _
                                ByRef RecordsAffected As Integer _
                        ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanPromotionUpdate"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@IsAvailableOnSetup", SqlDbType.Bit).Value = IsAvailableOnSetup_param
            cmd.Parameters("@IsAvailableOnSetup").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@IsAvailableOnRecurrence", SqlDbType.Bit).Value = IsAvailableOnRecurrence_param
            cmd.Parameters("@IsAvailableOnRecurrence").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' With NOCOUNT off, 0 here means no statement in the procedure changed a row for this
            ' trio.
            RecordsAffected = cmd.ExecuteNonQuery()

            ' The return status is read after ExecuteNonQuery has completed, which is when
            ' SqlClient has filled the ReturnValue parameter.
            Billing_PlanPromotionUpdate = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanRecurringTransactionAdd"
        ''' <summary>
        ''' Calls Billing_PlanRecurringTransactionAdd with a recurring transaction id supplied by
        ''' the caller. There is no output parameter, so the caller must already hold the id it
        ''' wants stored. The ByCostGet method below reads by the same PlanCostId.
        ''' </summary>
        Friend Shared Function Billing_PlanRecurringTransactionAdd( _
                    ByRef Connection As SqlConnection, _
                    ByVal RecurringTransactionId_param As Integer, _
                    ByVal PlanCostId_param As Integer, _
                    ByVal PackageId_param As Integer, _
                    ByRef RecordsAffected As Integer _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanRecurringTransactionAdd"
            cmd.CommandType = CommandType.StoredProcedure

            ' All three ids are int, and zero or negative values are passed on unchanged.
            cmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            cmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
            cmd.Parameters("@PlanCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
            cmd.Parameters("@PackageId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The -1 and exception rules described for the cost update apply to this count as
            ' well.
            RecordsAffected = cmd.ExecuteNonQuery()

            Billing_PlanRecurringTransactionAdd = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanRecurringTransactionDelete"
        ''' <summary>
        ''' Sends only the RecurringTransactionId, the first argument the Add method took, to
        ''' Billing_PlanRecurringTransactionDelete, and returns its status.
        ''' </summary>
        Friend Shared Function Billing_PlanRecurringTransactionDelete( _
                    ByRef Connection As SqlConnection, _
                    ByVal RecurringTransactionId_param As Integer, _
                    ByRef RecordsAffected As Integer _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanRecurringTransactionDelete"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            cmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A RecordsAffected of 0 with NOCOUNT off means no row was removed for that id.
            RecordsAffected = cmd.ExecuteNonQuery()

            Billing_PlanRecurringTransactionDelete = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanRecurringTransactionGet"
        ''' <summary>
        ''' The reader is opened for a single recurring transaction id. The caller owns dr and must
        ''' close it.
        ''' </summary>
        Friend Shared Function Billing_PlanRecurringTransactionGet( _
                    ByRef Connection As SqlConnection, _
                    ByVal RecurringTransactionId_param As Integer, _
                    ByRef dr As IDataReader _
                ) As Integer
            ' This reads one recurring transaction by id; the result arrives only through dr and
            ' the return status.
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanRecurringTransactionGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            cmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The connection stays open after the reader closes because CommandBehavior.Default
            ' does not tie the two together.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            ' The return status has to be read after the BufferReader call, for the reason given
            ' in the promotion Get.
            Billing_PlanRecurringTransactionGet = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanRecurringTransactionsByCostGet"
        ''' <summary>
        ''' Reads recurring transactions through Billing_PlanRecurringTransactionsByCostGet filtered
        ''' by PlanCostId, which the Add and Update methods take as their second argument. The
        ''' caller owns dr and must close it.
        ''' </summary>
        Friend Shared Function Billing_PlanRecurringTransactionsByCostGet( _
                    ByRef Connection As SqlConnection, _
                    ByVal PlanCostId_param As Integer, _
                    ByRef dr As IDataReader _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanRecurringTransactionsByCostGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
            cmd.Parameters("@PlanCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' As in the other read methods, the caller gets only the result of BufferReader.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            ' This value is read after the reader is handed to BufferReader and must stay in that
            ' position.
            Billing_PlanRecurringTransactionsByCostGet = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanRecurringTransactionsGet"
        ''' <summary>
        ''' This selects by AccountId. The reader may be empty, and the caller must close it.
        ''' </summary>
        Friend Shared Function Billing_PlanRecurringTransactionsGet( _
                    ByRef Connection As SqlConnection, _
                    ByVal AccountId_param As Integer, _
                    ByRef dr As IDataReader _
                ) As Integer
            ' This method selects by account, whereas the ByCostGet method selects by plan cost,
            ' and both hand their rows back through dr.
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanRecurringTransactionsGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' Any reader already held in the caller's dr variable is replaced without being
            ' closed, so the caller should pass a variable that holds no open reader.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            ' The read order described for the promotion Get applies here too.
            Billing_PlanRecurringTransactionsGet = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanRecurringTransactionUpdate"
        ''' <summary>
        ''' Takes the same three ids in the same order as the Add method. All three are Integer, so
        ''' a transposed PlanCostId and PackageId compiles and reaches the procedure under the wrong
        ''' names.
        ''' </summary>
        Friend Shared Function Billing_PlanRecurringTransactionUpdate( _
                    ByRef Connection As SqlConnection, _
                    ByVal RecurringTransactionId_param As Integer, _
                    ByVal PlanCostId_param As Integer, _
                    ByVal PackageId_param As Integer, _
                    ByRef RecordsAffected As Integer _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanRecurringTransactionUpdate"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            cmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanCostId", SqlDbType.Int).Value = PlanCostId_param
            cmd.Parameters("@PlanCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
            cmd.Parameters("@PackageId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The same row-count rules apply: -1 under NOCOUNT ON, 0 when nothing changed.
            RecordsAffected = cmd.ExecuteNonQuery()

            Billing_PlanRecurringTransactionUpdate = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanTransactionDebitAdd"
        ''' <summary>
        ''' Sends a plan debit's full set of fields to Billing_PlanTransactionDebitAdd, with DebitId
        ''' supplied by the caller. Recurrence, RecurrenceType and RecurringFee use the same SQL
        ''' types as in Billing_PlanCostUpdate. RecurringTransactionId is the same kind of id the
        ''' recurring-transaction methods above take.
        ''' </summary>
        Friend Shared Function Billing_PlanTransactionDebitAdd( _
                    ByRef Connection As SqlConnection, _
                    ByVal DebitId_param As Integer, _
                    ByVal PlanId_param As Integer, _
                    ByVal PackageId_param As Integer, _
                    ByVal Name_param As String, _
                    ByVal OnlineServiceTypeCode_param As Integer, _
                    ByVal Recurrence_param As Integer, _
                    ByVal RecurrenceType_param As Byte, _
                    ByVal RecurringFee_param As Decimal, _
                    ByVal RecurringTransactionId_param As Integer, _
                    ByRef RecordsAffected As Integer _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanTransactionDebitAdd"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            cmd.Parameters("@DebitId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
            cmd.Parameters("@PackageId").Direction = ParameterDirection.Input

            ' The size of Name is taken from the string on each call, and a Nothing name is not
            ' sent at all, as described for the promotion code.
            cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
            cmd.Parameters("@Name").Direction = ParameterDirection.Input

            ' OnlineServiceTypeCode is passed as a plain int with no mapping in this code; what
            ' its values mean is settled between the caller and the procedure.
            cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
            cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
            cmd.Parameters("@Recurrence").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
            cmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

            ' Money's four decimal places limit this fee just as they limit the fees in the cost
            ' update.
            cmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
            cmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            cmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' If the procedure fails, for example on a duplicate DebitId, the exception propagates
            ' and RecordsAffected is left unchanged.
            RecordsAffected = cmd.ExecuteNonQuery()

            Billing_PlanTransactionDebitAdd = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanTransactionDebitDelete"
        ''' <summary>
        ''' Passes the DebitId and PlanId pair to Billing_PlanTransactionDebitDelete; the Get method
        ''' below takes exactly the same pair.
        ''' </summary>
        Friend Shared Function Billing_PlanTransactionDebitDelete( _
                    ByRef Connection As SqlConnection, _
                    ByVal DebitId_param As Integer, _
                    ByVal PlanId_param As Integer, _
                    ByRef RecordsAffected As Integer _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanTransactionDebitDelete"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            cmd.Parameters("@DebitId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' With NOCOUNT off, 0 means no debit matched the pair.
            RecordsAffected = cmd.ExecuteNonQuery()

            Billing_PlanTransactionDebitDelete = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanTransactionDebitGet"
        ''' <summary>
        ''' Reads through Billing_PlanTransactionDebitGet by the same DebitId and PlanId pair that
        ''' the Delete method uses. The caller owns dr and must close it.
        ''' </summary>
        Friend Shared Function Billing_PlanTransactionDebitGet( _
                    ByRef Connection As SqlConnection, _
                    ByVal DebitId_param As Integer, _
                    ByVal PlanId_param As Integer, _
                    ByRef dr As IDataReader _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanTransactionDebitGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            cmd.Parameters("@DebitId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The caller receives the result of BufferReader, and the connection stays open
            ' afterwards.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            ' This value is read only after BufferReader has been given the reader, in line with
            ' the return-value rule in the promotion Get.
            Billing_PlanTransactionDebitGet = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanTransactionDebitsGet"
        ''' <summary>
        ''' This returns every debit for one plan. The reader may be empty, and the caller must
        ''' close it.
        ''' </summary>
        Friend Shared Function Billing_PlanTransactionDebitsGet( _
                    ByRef Connection As SqlConnection, _
                    ByVal PlanId_param As Integer, _
                    ByRef dr As IDataReader _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanTransactionDebitsGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' CommandBehavior.Default leaves the connection open, so the caller can issue further
            ' calls after closing dr.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

            ' The status read stays after the BufferReader call, as in every read method here.
            Billing_PlanTransactionDebitsGet = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

#Region "Billing_PlanTransactionDebitUpdate"
        ''' <summary>
        ''' Mirrors the Add method exactly with nine values, six of them Integer. Positional calls
        ''' can therefore transpose ids without a compile error, and named arguments avoid that.
        ''' </summary>
        Friend Shared Function Billing_PlanTransactionDebitUpdate( _
                    ByRef Connection As SqlConnection, _
                    ByVal DebitId_param As Integer, _
                    ByVal PlanId_param As Integer, _
                    ByVal PackageId_param As Integer, _
                    ByVal Name_param As String, _
                    ByVal OnlineServiceTypeCode_param As Integer, _
                    ByVal Recurrence_param As Integer, _
                    ByVal RecurrenceType_param As Byte, _
                    ByVal RecurringFee_param As Decimal, _
                    ByVal RecurringTransactionId_param As Integer, _
                    ByRef RecordsAffected As Integer _
                ) As Integer
            Dim cmd As New SqlCommand
            cmd.Connection = Connection
            cmd.CommandText = "Billing_PlanTransactionDebitUpdate"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            cmd.Parameters("@DebitId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
            cmd.Parameters("@PlanId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
            cmd.Parameters("@PackageId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
            cmd.Parameters("@Name").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
            cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
            cmd.Parameters("@Recurrence").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RecurrenceType", SqlDbType.TinyInt).Value = RecurrenceType_param
            cmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
            cmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RecurringTransactionId", SqlDbType.Int).Value = RecurringTransactionId_param
            cmd.Parameters("@RecurringTransactionId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The count follows the same rules as the other write methods, and an exception leaves
            ' RecordsAffected at its incoming value.
            RecordsAffected = cmd.ExecuteNonQuery()

            ' The Integer result is the procedure's RETURN status, or 0 if it returns none.
            Billing_PlanTransactionDebitUpdate = CInt(cmd.Parameters("@return").Value)
            If Not cmd Is Nothing Then
                ' Disposal happens only after the status has been copied, so the returned value
                ' does not depend on the disposed command.
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If
        End Function
#End Region

    End Class

End Namespace
