' Thin wrappers, each of which runs the stored procedure of the same name against a connection the
' caller supplies, for deferred payment statuses, deferred payment types, deferred payments, their
' invoice and order links, and direct payment audit records. Every function follows one sequence:
' build a SqlCommand, bind each argument as a typed parameter, add a return-value parameter,
' execute, copy out any output value, clear and dispose the command, then return the procedure's
' integer return code. Write calls report row counts through a ByRef RecordsAffected, and add
' calls also hand back a generated id through a ByRef argument. Read calls pass a wrapped data
' reader back through dr. No state is shared between calls apart from the connection, so opening,
' closing and transactions stay with the caller.
Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK

Namespace Billing
Partial NotInheritable Class BillingDB

#Region "DeferredPaymentStatus..."

    ''' <summary>
    ''' Sends all eight status fields to the procedure, keyed by DeferredPaymentStatusId, and
    ''' returns its RETURN code. RecordsAffected receives the count from ExecuteNonQuery, which is
    ''' -1 when the procedure runs with SET NOCOUNT ON and otherwise the total rows touched by its
    ''' insert, update and delete statements. Connection is declared ByRef but never reassigned, so
    ''' the caller's reference is unchanged.
    ''' </summary>
    Friend Shared Function Billing_DeferredPaymentStatusUpdate(ByRef Connection As SqlConnection, ByVal DeferredPaymentStatusId_param As Integer, ByVal DeferredPaymentTypeId_param As Integer, ByVal StatusDescription_param As String, ByVal TriggersPayment_param As Boolean, ByVal PaymentFailed_param As Boolean, ByVal InitialStatus_param As Boolean, ByVal OrderNum_param As Integer, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' The connection must already be open or the execute call throws
        ' InvalidOperationException. The command's Transaction is never set, so a connection with
        ' a pending local SqlTransaction also makes the execute call throw.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPaymentStatusUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        ' Each parameter is added, then looked up again by name to set Direction. Input is already
        ' the default, so the second statement only makes it explicit. With
        ' CommandType.StoredProcedure, SqlClient binds by name, so these names must match the
        ' procedure's parameter names exactly.
        cmd.Parameters.Add("@DeferredPaymentStatusId", SqlDbType.Int).Value = DeferredPaymentStatusId_param
        cmd.Parameters("@DeferredPaymentStatusId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
        cmd.Parameters("@DeferredPaymentTypeId").Direction = ParameterDirection.Input

        ' A VarChar with no size set takes its length from the string at execution. A Nothing
        ' string leaves Value as a null reference, which ADO.NET treats as a parameter that was
        ' not supplied rather than as SQL NULL.
        cmd.Parameters.Add("@StatusDescription", SqlDbType.VarChar).Value = StatusDescription_param
        cmd.Parameters("@StatusDescription").Direction = ParameterDirection.Input

        ' Booleans map to bit, with True sent as 1 and False as 0.
        cmd.Parameters.Add("@TriggersPayment", SqlDbType.Bit).Value = TriggersPayment_param
        cmd.Parameters("@TriggersPayment").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PaymentFailed", SqlDbType.Bit).Value = PaymentFailed_param
        cmd.Parameters("@PaymentFailed").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@InitialStatus", SqlDbType.Bit).Value = InitialStatus_param
        cmd.Parameters("@InitialStatus").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@OrderNum", SqlDbType.Int).Value = OrderNum_param
        cmd.Parameters("@OrderNum").Direction = ParameterDirection.Input

        ' LastModifiedDate travels as a 64-bit integer that this layer passes through unchanged,
        ' so its unit is whatever the caller uses.
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        ' No value is set here. SQL Server fills this parameter with the procedure's RETURN status
        ' when execution finishes, and a procedure without an explicit RETURN yields 0.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        ' The value is read only after ExecuteNonQuery because it is not populated before
        ' execution. Assigning the Object Value straight to Integer relies on Option Strict being
        ' off for the implicit conversion.
        Dim tempBillingDeferredPaymentStatusUpdate As Integer = cmd.Parameters("@return").Value
        ' Clearing detaches the parameters from this command before Dispose releases it. If the
        ' execute call throws, the exception reaches the caller and RecordsAffected keeps the
        ' value it had on entry.
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPaymentStatusUpdate
    End Function
#End Region

#Region "DeferredPaymentType..."

    ''' <summary>
    ''' Creates a deferred payment type for AccountId and returns the new key through
    ''' DeferredPaymentTypeId_param, which is ByRef for that reason. Because the parameter is
    ''' InputOutput, the value the caller passes in is still sent to the procedure before being
    ''' overwritten.
    ''' </summary>
    Friend Shared Function Billing_DeferredPaymentTypeAdd(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal Description_param As String, ByVal Instructions_param As String, ByVal Enabled_param As Boolean, ByVal IconName_param As String, ByVal CreationDate_param As Long, ByRef DeferredPaymentTypeId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPaymentTypeAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' Description and IconName go as non-Unicode VarChar, while Instructions goes as NVarChar.
        ' Characters outside the database code page may be replaced on conversion in the VarChar
        ' fields but keep their form in Instructions.
        cmd.Parameters.Add("@Description", SqlDbType.VarChar).Value = Description_param
        cmd.Parameters("@Description").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Instructions", SqlDbType.NVarChar).Value = Instructions_param
        cmd.Parameters("@Instructions").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
        cmd.Parameters("@Enabled").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@IconName", SqlDbType.VarChar).Value = IconName_param
        cmd.Parameters("@IconName").Direction = ParameterDirection.Input

        ' CreationDate is the only date supplied on add. The update call below supplies
        ' LastModifiedDate in its place.
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
        ' InputOutput both sends the current value and lets the procedure write back the generated
        ' id.
        cmd.Parameters("@DeferredPaymentTypeId").Direction = ParameterDirection.InputOutput

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        ' The id is copied out before Parameters.Clear, because after clearing the name lookup
        ' would no longer find the parameter. If the procedure leaves it NULL, the implicit
        ' conversion of DBNull to Integer throws InvalidCastException.
        DeferredPaymentTypeId_param = cmd.Parameters("@DeferredPaymentTypeId").Value
        Dim tempBillingDeferredPaymentTypeAdd As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPaymentTypeAdd
    End Function


    ''' <summary>
    ''' Deletes one deferred payment type by id. This function adds no check of its own, so a
    ''' missing id shows up only in the return code or in a RecordsAffected of 0, or -1 under SET
    ''' NOCOUNT ON.
    ''' </summary>
    Friend Shared Function Billing_DeferredPaymentTypeDelete(ByRef Connection As SqlConnection, ByVal DeferredPaymentTypeId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPaymentTypeDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
        cmd.Parameters("@DeferredPaymentTypeId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        Dim tempBillingDeferredPaymentTypeDelete As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPaymentTypeDelete
    End Function

    Friend Shared Function Billing_DeferredPaymentTypeGet(ByRef Connection As SqlConnection, ByVal DeferredPaymentTypeId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPaymentTypeGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
        cmd.Parameters("@DeferredPaymentTypeId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller owns dr and must close it. Disposing cmd below leaves the reader open.
        dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ' ADO.NET fills return-value parameters only once the reader that produced them is closed.
        ' This read therefore comes after the reader has been handed to BufferReader, and its
        ' value depends on how that wrap has consumed the original reader.
        Dim tempBillingDeferredPaymentTypeGet As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPaymentTypeGet
    End Function

    ''' <summary>
    ''' Same shape as the single-type get, but filtered by AccountId. The reader may hold zero, one
    ''' or many rows, so callers loop on Read until it returns False.
    ''' </summary>
    Friend Shared Function Billing_DeferredPaymentTypesGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPaymentTypesGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller owns dr and must close it.
        dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ' Read after BufferReader returns, for the same reason as in the single-type get.
        Dim tempBillingDeferredPaymentTypesGet As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPaymentTypesGet
    End Function


    ''' <summary>
    ''' Sends every editable field of the type identified by DeferredPaymentTypeId, AccountId
    ''' included. A caller changing one field therefore still supplies current values for all the
    ''' others.
    ''' </summary>
    Friend Shared Function Billing_DeferredPaymentTypeUpdate(ByRef Connection As SqlConnection, ByVal DeferredPaymentTypeId_param As Integer, ByVal AccountId_param As Integer, ByVal Description_param As String, ByVal Instructions_param As String, ByVal Enabled_param As Boolean, ByVal IconName_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPaymentTypeUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
        cmd.Parameters("@DeferredPaymentTypeId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Description", SqlDbType.VarChar).Value = Description_param
        cmd.Parameters("@Description").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Instructions", SqlDbType.NVarChar).Value = Instructions_param
        cmd.Parameters("@Instructions").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
        cmd.Parameters("@Enabled").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@IconName", SqlDbType.VarChar).Value = IconName_param
        cmd.Parameters("@IconName").Direction = ParameterDirection.Input

        ' LastModifiedDate takes the place of the add call's CreationDate and is passed through as
        ' a BigInt unchanged.
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        Dim tempBillingDeferredPaymentTypeUpdate As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPaymentTypeUpdate
    End Function
#End Region

#Region "DeferredPayment..."

    ''' <summary>
    ''' Updates one deferred payment row, carrying both its type id and its status id alongside the
    ''' amount, reference, notes and paid flag. All fields are restated on each call.
    ''' </summary>
    Friend Shared Function Billing_DeferredPaymentUpdate(ByRef Connection As SqlConnection, ByVal DeferredPaymentId_param As Integer, ByVal AccountId_param As Integer, ByVal DeferredPaymentTypeId_param As Integer, ByVal DeferredPaymentStatusId_param As Integer, ByVal Amount_param As Decimal, ByVal PaymentRef_param As String, ByVal Notes_param As String, ByVal Paid_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPaymentUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
        cmd.Parameters("@DeferredPaymentId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@DeferredPaymentTypeId", SqlDbType.Int).Value = DeferredPaymentTypeId_param
        cmd.Parameters("@DeferredPaymentTypeId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@DeferredPaymentStatusId", SqlDbType.Int).Value = DeferredPaymentStatusId_param
        cmd.Parameters("@DeferredPaymentStatusId").Direction = ParameterDirection.Input

        ' Money keeps four decimal places, so fractional digits beyond the fourth are lost:
        ' 12.34567 arrives with only four decimals. Values outside money's range of roughly plus
        ' or minus 922 trillion fail at execution.
        cmd.Parameters.Add("@Amount", SqlDbType.Money).Value = Amount_param
        cmd.Parameters("@Amount").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PaymentRef", SqlDbType.VarChar).Value = PaymentRef_param
        cmd.Parameters("@PaymentRef").Direction = ParameterDirection.Input

        ' Notes is Unicode NVarChar while PaymentRef is VarChar, the same split as the type's
        ' Instructions and Description.
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar).Value = Notes_param
        cmd.Parameters("@Notes").Direction = ParameterDirection.Input

        ' Paid is a bit separate from DeferredPaymentStatusId. This function sends both as given
        ' and does not compare them.
        cmd.Parameters.Add("@Paid", SqlDbType.Bit).Value = Paid_param
        cmd.Parameters("@Paid").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        Dim tempBillingDeferredPaymentUpdate As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPaymentUpdate
    End Function
#End Region

#Region "DeferredPayment - Invoice Members..."

    ''' <summary>
    ''' Links one invoice to one deferred payment by the two ids plus a creation date. There is no
    ''' output parameter, so callers identify the link later by the same pair, as the delete call
    ''' does.
    ''' </summary>
    Friend Shared Function Billing_DeferredPayment_InvoiceAdd(ByRef Connection As SqlConnection, ByVal DeferredPaymentId_param As Integer, ByVal InvoiceId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPayment_InvoiceAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
        cmd.Parameters("@DeferredPaymentId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
        cmd.Parameters("@InvoiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' How a duplicate pair is handled is decided by the procedure and its constraints. Any SQL
        ' error reaches the caller as a SqlException raised here.
        RecordsAffected = cmd.ExecuteNonQuery
        Dim tempBillingDeferredPayment_InvoiceAdd As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPayment_InvoiceAdd
    End Function

    ''' <summary>
    ''' Removes the invoice link named by the DeferredPaymentId and InvoiceId pair. Both ids are
    ''' needed because neither alone identifies one link in this interface.
    ''' </summary>
    Friend Shared Function Billing_DeferredPayment_InvoiceDelete(ByRef Connection As SqlConnection, ByVal DeferredPaymentId_param As Integer, ByVal InvoiceId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPayment_InvoiceDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
        cmd.Parameters("@DeferredPaymentId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
        cmd.Parameters("@InvoiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        Dim tempBillingDeferredPayment_InvoiceDelete As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPayment_InvoiceDelete
    End Function

    ''' <summary>
    ''' Returns the invoices linked to one deferred payment through dr. This is the set the add and
    ''' delete calls above change.
    ''' </summary>
    Friend Shared Function Billing_DeferredPayment_InvoicesGet(ByRef Connection As SqlConnection, ByVal DeferredPaymentId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPayment_InvoicesGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
        cmd.Parameters("@DeferredPaymentId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller owns dr and must close it.
        dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim tempBillingDeferredPayment_InvoicesGet As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPayment_InvoicesGet
    End Function
#End Region

#Region "DeferredPayment - Order Members..."

    ''' <summary>
    ''' The three order-link functions differ from the invoice-link ones only in the procedure names
    ''' and in OrderId taking the place of InvoiceId.
    ''' </summary>
    Friend Shared Function Billing_DeferredPayment_OrderAdd(ByRef Connection As SqlConnection, ByVal DeferredPaymentId_param As Integer, ByVal OrderId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPayment_OrderAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
        cmd.Parameters("@DeferredPaymentId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
        cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' With NOCOUNT off, a single-row insert reports 1 here. With NOCOUNT on it reports -1
        ' whatever happened, and the return code is then the only result signal.
        RecordsAffected = cmd.ExecuteNonQuery
        Dim tempBillingDeferredPayment_OrderAdd As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPayment_OrderAdd
    End Function

    ''' <summary>
    ''' Deletes the order link for the given pair. A pair with no link gives a RecordsAffected of 0
    ''' unless the procedure uses SET NOCOUNT ON.
    ''' </summary>
    Friend Shared Function Billing_DeferredPayment_OrderDelete(ByRef Connection As SqlConnection, ByVal DeferredPaymentId_param As Integer, ByVal OrderId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPayment_OrderDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
        cmd.Parameters("@DeferredPaymentId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
        cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        Dim tempBillingDeferredPayment_OrderDelete As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPayment_OrderDelete
    End Function

    ''' <summary>
    ''' Lists the orders linked to one deferred payment, the order counterpart of the invoice list.
    ''' </summary>
    Friend Shared Function Billing_DeferredPayment_OrdersGet(ByRef Connection As SqlConnection, ByVal DeferredPaymentId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DeferredPayment_OrdersGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DeferredPaymentId", SqlDbType.Int).Value = DeferredPaymentId_param
        cmd.Parameters("@DeferredPaymentId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller owns dr and must close it.
        dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim tempBillingDeferredPayment_OrdersGet As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDeferredPayment_OrdersGet
    End Function
#End Region

#Region "DirectPaymentAudit..."

    ''' <summary>
    ''' Writes one audit record for a direct card payment and returns its generated id through
    ''' DirectPaymentAuditId_param. TransactionType and Status are plain integers passed through
    ''' unchanged, and nothing here gives them meaning.
    ''' </summary>
    Friend Shared Function Billing_DirectPaymentAuditAdd(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal CreditCardId_param As Integer, ByVal CardNumber_param As String, ByVal CardTypeName_param As String, ByVal TransactionDateTime_param As Long, ByVal Amount_param As Decimal, ByVal TransactionType_param As Integer, ByVal Status_param As Integer, ByVal CreationDate_param As Long, ByRef DirectPaymentAuditId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DirectPaymentAuditAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreditCardId", SqlDbType.Int).Value = CreditCardId_param
        cmd.Parameters("@CreditCardId").Direction = ParameterDirection.Input

        ' CardNumber and CardTypeName are VarChar, each sized from its value at execution. This
        ' layer sends whatever strings it receives.
        cmd.Parameters.Add("@CardNumber", SqlDbType.VarChar).Value = CardNumber_param
        cmd.Parameters("@CardNumber").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CardTypeName", SqlDbType.VarChar).Value = CardTypeName_param
        cmd.Parameters("@CardTypeName").Direction = ParameterDirection.Input

        ' TransactionDateTime and CreationDate are two independent Long values, both sent as
        ' BigInt unchanged. Nothing here ties one to the other.
        cmd.Parameters.Add("@TransactionDateTime", SqlDbType.BigInt).Value = TransactionDateTime_param
        cmd.Parameters("@TransactionDateTime").Direction = ParameterDirection.Input

        ' Amount goes as money, with the same four-decimal limit as the deferred payment update.
        cmd.Parameters.Add("@Amount", SqlDbType.Money).Value = Amount_param
        cmd.Parameters("@Amount").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@TransactionType", SqlDbType.Int).Value = TransactionType_param
        cmd.Parameters("@TransactionType").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Status", SqlDbType.Int).Value = Status_param
        cmd.Parameters("@Status").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@DirectPaymentAuditId", SqlDbType.Int).Value = DirectPaymentAuditId_param
        cmd.Parameters("@DirectPaymentAuditId").Direction = ParameterDirection.InputOutput

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        ' Copied out after execution but before cleanup, in the same order and for the same reason
        ' as in the type add.
        DirectPaymentAuditId_param = cmd.Parameters("@DirectPaymentAuditId").Value
        Dim tempBillingDirectPaymentAuditAdd As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDirectPaymentAuditAdd
    End Function


    ''' <summary>
    ''' Deletes one audit record by id, returning the procedure's code and the row count in the same
    ''' way as the other deletes.
    ''' </summary>
    Friend Shared Function Billing_DirectPaymentAuditDelete(ByRef Connection As SqlConnection, ByVal DirectPaymentAuditId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DirectPaymentAuditDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DirectPaymentAuditId", SqlDbType.Int).Value = DirectPaymentAuditId_param
        cmd.Parameters("@DirectPaymentAuditId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery
        Dim tempBillingDirectPaymentAuditDelete As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDirectPaymentAuditDelete
    End Function

    ''' <summary>
    ''' Reads one audit record by id into dr. As in the other get calls, the return code is read
    ''' after the reader is wrapped.
    ''' </summary>
    Friend Shared Function Billing_DirectPaymentAuditGet(ByRef Connection As SqlConnection, ByVal DirectPaymentAuditId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DirectPaymentAuditGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DirectPaymentAuditId", SqlDbType.Int).Value = DirectPaymentAuditId_param
        cmd.Parameters("@DirectPaymentAuditId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller owns dr and must close it.
        dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim tempBillingDirectPaymentAuditGet As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        Return tempBillingDirectPaymentAuditGet
    End Function

    ''' <summary>
    ''' Lists one account's audit records through dr. Nothing here inspects the rows, so any
    ''' filtering or ordering comes from the procedure.
    ''' </summary>
    Friend Shared Function Billing_DirectPaymentAuditsGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandText = "Billing_DirectPaymentAuditsGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller owns dr and must close it.
        dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        Dim tempBillingDirectPaymentAuditsGet As Integer = cmd.Parameters("@return").Value
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        ' Returns the procedure's status code, not a row count. Callers compare it with the codes
        ' the procedure defines.
        Return tempBillingDirectPaymentAuditsGet
    End Function

#End Region

End Class
End Namespace
