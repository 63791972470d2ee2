' Wraps SQL Server stored procedures for form-based payment gateways: the gateways and their named
' properties, the transactions made through them, and the invoices and orders linked to each
' transaction. Every method follows one pattern. It builds a SqlCommand on the caller's connection
' and binds each argument to an @-parameter of the same name, plus @return for the procedure's
' RETURN value. It then executes, copies any outputs back through ByRef arguments, and clears and
' disposes the command. Write calls report rows touched through RecordsAffected, and read calls
' hand rows back through a ByRef IDataReader built by Helm4DB.BufferReader. The methods are Shared
' and keep no state between calls, so opening, closing and any transaction on the connection
' belong to the caller.
Imports System.Data.SqlClient

Namespace Billing
Partial Friend NotInheritable Class BillingDB

#Region "Billing - Form Based Gateway Transaction - Invoice"

    ''' <summary>
    ''' Unlinks one invoice from one transaction by calling the delete procedure with both ids. The
    ''' function's value is the procedure's RETURN code, not a row count; the row count comes back
    ''' separately through RecordsAffected. What each code means is decided inside the procedure.
    ''' </summary>
    Friend Shared Function Billing_FormBasedGatewayTransaction_InvoiceDelete(ByRef Connection As SqlConnection, _
ByVal TransactionId_param As Integer, _
    ByVal InvoiceId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        ' The command never sets its Transaction property. If the caller has begun a
        ' SqlTransaction on this connection, ADO.NET refuses to execute the command and throws
        ' InvalidOperationException. The same holds for every method in this class.
        Dim Command As New SqlCommand
        With Command
            ' Only the reference is used. The connection must already be open or the Execute call
            ' throws, and nothing here opens or closes it.
            .Connection = Connection
            .CommandText = "Billing_FormBasedGatewayTransaction_InvoiceDelete"
            .CommandType = CommandType.StoredProcedure

            ' Parameters are bound by name, so each name must match the procedure's declared
            ' parameter exactly; their order in the collection does not matter. The indexed lookup
            ' on the next line sets Direction on the same object that Add just created.
            .Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            .Parameters("@TransactionId").Direction = ParameterDirection.Input
            .Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            .Parameters("@InvoiceId").Direction = ParameterDirection.Input
            ' No value is set because the server fills ReturnValue parameters. After execution it
            ' holds the integer from the procedure's RETURN statement, which SQL Server reports as
            ' 0 when the procedure ends without one.
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' ExecuteNonQuery counts rows changed by INSERT, UPDATE and DELETE statements inside
            ' the procedure. If the procedure runs SET NOCOUNT ON, the count is -1 rather than a
            ' real total, so RecordsAffected alone is not a success signal.
            RecordsAffected = .ExecuteNonQuery()

            ' Assigning to the function name sets its result without leaving the block, so the
            ' cleanup below still runs. CInt unboxes the Integer held in the parameter's Value.
            Billing_FormBasedGatewayTransaction_InvoiceDelete = CInt(.Parameters("@return").Value)
        End With
        ' Clearing the collection detaches the parameters before the command is disposed, and the
        ' connection is left as it was. These steps follow the With block rather than sitting in a
        ' Finally, so they run only when the execution and the reads above complete without an
        ' exception.
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' The reader is handed back open through dr, and the caller owns it and must close it.
    ''' </summary>
    Friend Shared Function Billing_FormBasedGatewayTransaction_InvoicesGet(ByRef Connection As SqlConnection, _
      ByVal TransactionId_param As Integer, _
      ByRef dr As IDataReader) As Integer

        ' Lists the invoices linked to one transaction. It is built like InvoiceDelete, with one
        ' input and a reader in place of a row count.
        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedGatewayTransaction_InvoicesGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            .Parameters("@TransactionId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The raw reader from ExecuteReader goes straight to Helm4DB.BufferReader, and
            ' whatever that returns is what the caller receives in dr. With a SqlDataReader, SQL
            ' Server sends the RETURN value only after all result rows, and ADO.NET fills @return
            ' only once that reader is closed. The read of @return on the next line therefore
            ' depends on BufferReader having consumed and closed the raw reader.
            dr = Helm4DB.BufferReader(.ExecuteReader)

            ' The return-code pattern is the same as in the write calls. The rows themselves are
            ' available only through dr.
            Billing_FormBasedGatewayTransaction_InvoicesGet = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function
#End Region

#Region "Billing - Form Based Gateway Transaction - Order"
    ''' <summary>
    ''' Links one order to one transaction and stamps the link with CreationDate. The returned
    ''' integer is the procedure's RETURN code, and RecordsAffected reports the rows the procedure
    ''' changed.
    ''' </summary>
    Friend Shared Function Billing_FormBasedGatewayTransaction_OrderAdd(ByRef Connection As SqlConnection, _
      ByVal TransactionId_param As Integer, _
      ByVal OrderId_param As Integer, _
      ByVal CreationDate_param As Long, _
      ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedGatewayTransaction_OrderAdd"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            .Parameters("@TransactionId").Direction = ParameterDirection.Input
            .Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            .Parameters("@OrderId").Direction = ParameterDirection.Input
            ' The date travels as a 64-bit integer into a BigInt parameter, not as a DateTime.
            ' Whatever unit the callers encode it in is stored unchanged, so all callers must
            ' agree on that encoding for stored values to compare.
            .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            .Parameters("@CreationDate").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            Billing_FormBasedGatewayTransaction_OrderAdd = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    Friend Shared Function Billing_FormBasedGatewayTransaction_OrderDelete(ByRef Connection As SqlConnection, _
    ByVal TransactionId_param As Integer, _
    ByVal OrderId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedGatewayTransaction_OrderDelete"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            .Parameters("@TransactionId").Direction = ParameterDirection.Input
            .Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            .Parameters("@OrderId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            Billing_FormBasedGatewayTransaction_OrderDelete = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' As with the invoice reader, dr comes back open. The caller must read and close it.
    ''' </summary>
    Friend Shared Function Billing_FormBasedGatewayTransaction_OrdersGet(ByRef Connection As SqlConnection, _
    ByVal TransactionId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        ' Lists the orders linked to one transaction, using the same reader handling as the
        ' invoice list above.
        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedGatewayTransaction_OrdersGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            .Parameters("@TransactionId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(.ExecuteReader)

            Billing_FormBasedGatewayTransaction_OrdersGet = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function
#End Region

#Region "Billing - Form Based PaymentGateways"
    ''' <summary>
    ''' Sends the eleven input values of a new gateway definition, including the owning AccountId,
    ''' to the add procedure. It takes back the id the procedure assigns through
    ''' FormBasedPaymentGatewayId_param. The function value is the RETURN code, and RecordsAffected
    ''' is the row count.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayAdd(ByRef Connection As SqlConnection, _
      ByVal GatewayName_param As String, _
      ByVal GatewayURL_param As String, _
      ByVal GatewayTestURL_param As String, _
      ByVal SuccessField_param As String, _
      ByVal SuccessValue_param As String, _
      ByVal TransactionCodeField_param As String, _
        ByVal AccountId_param As Integer, _
        ByVal PlugInGuid_param As String, _
        ByVal DllRequired_param As Boolean, _
    ByVal ReturnedPaymentRefField_param As String, _
    ByVal CreationDate_param As Long, _
    ByRef FormBasedPaymentGatewayId_param As Integer, _
        ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayAdd"
            .CommandType = CommandType.StoredProcedure

            ' GatewayName is bound as NVarChar, so it keeps any Unicode text. The other string
            ' fields below are VarChar, so characters missing from the database's code page are
            ' converted on the way in. Any type change here must match the procedure's declared
            ' parameter type.
            .Parameters.Add("@GatewayName", SqlDbType.NVarChar).Value = GatewayName_param
            .Parameters("@GatewayName").Direction = ParameterDirection.Input
            ' No Size is given, so ADO.NET sizes each string parameter from the length of the
            ' value passed. A string argument of Nothing leaves Value null, which ADO.NET treats
            ' as not supplied: the procedure then uses its own default for that parameter, or
            ' fails if it has none. To store SQL NULL, the value must be DBNull.Value instead.
            .Parameters.Add("@GatewayURL", SqlDbType.VarChar).Value = GatewayURL_param
            .Parameters("@GatewayURL").Direction = ParameterDirection.Input
            .Parameters.Add("@GatewayTestURL", SqlDbType.VarChar).Value = GatewayTestURL_param
            .Parameters("@GatewayTestURL").Direction = ParameterDirection.Input
            .Parameters.Add("@SuccessField", SqlDbType.VarChar).Value = SuccessField_param
            .Parameters("@SuccessField").Direction = ParameterDirection.Input
            .Parameters.Add("@SuccessValue", SqlDbType.VarChar).Value = SuccessValue_param
            .Parameters("@SuccessValue").Direction = ParameterDirection.Input
            .Parameters.Add("@TransactionCodeField", SqlDbType.VarChar).Value = TransactionCodeField_param
            .Parameters("@TransactionCodeField").Direction = ParameterDirection.Input
            .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            .Parameters("@AccountId").Direction = ParameterDirection.Input
            ' The plug-in GUID is passed as VarChar text, not as a UniqueIdentifier. Its format is
            ' whatever the caller's string holds.
            .Parameters.Add("@PlugInGuid", SqlDbType.VarChar).Value = PlugInGuid_param
            .Parameters("@PlugInGuid").Direction = ParameterDirection.Input
            ' A Boolean binds to Bit and is sent as 1 for True and 0 for False.
            .Parameters.Add("@DllRequired", SqlDbType.Bit).Value = DllRequired_param
            .Parameters("@DllRequired").Direction = ParameterDirection.Input
            .Parameters.Add("@ReturnedPaymentRefField", SqlDbType.VarChar).Value = ReturnedPaymentRefField_param
            .Parameters("@ReturnedPaymentRefField").Direction = ParameterDirection.Input
            .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            .Parameters("@CreationDate").Direction = ParameterDirection.Input
            ' InputOutput sends the caller's current value in and lets the procedure overwrite it.
            ' For example, a caller passes 0, the procedure assigns its new id, say 57, to the
            ' output, and after execution the ByRef argument holds 57. If the procedure never
            ' assigns the output, the value that was sent in comes back.
            .Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            .Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.InputOutput
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            ' Output values are read only after ExecuteNonQuery returns, because they arrive with
            ' the completed call. Reading them before execution would give back the value that was
            ' sent.
            FormBasedPaymentGatewayId_param = CInt(.Parameters("@FormBasedPaymentGatewayId").Value)
            Billing_FormBasedPaymentGatewayAdd = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Deletes one gateway definition by id. Any effect on its properties, transactions or links is
    ''' decided inside the procedure.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayDelete(ByRef Connection As SqlConnection, _
        ByVal FormBasedPaymentGatewayId_param As Integer, _
        ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayDelete"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            .Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            Billing_FormBasedPaymentGatewayDelete = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Fetches one gateway definition by id into dr through Helm4DB.BufferReader. As with the other
    ''' readers, the caller must close dr.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayGet(ByRef Connection As SqlConnection, _
      ByVal FormBasedPaymentGatewayId_param As Integer, _
      ByRef dr As IDataReader) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            .Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(.ExecuteReader)

            Billing_FormBasedPaymentGatewayGet = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists the property rows defined for one gateway. PropertyGet fetches a single property by
    ''' name instead.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayPropertiesGet(ByRef Connection As SqlConnection, _
        ByVal FormBasedPaymentGatewayId_param As Integer, _
        ByRef dr As IDataReader) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayPropertiesGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            .Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' No ordering is applied here. DisplayOrder is stored per property, but rows come back
            ' in whatever order the procedure returns them.
            dr = Helm4DB.BufferReader(.ExecuteReader)

            Billing_FormBasedPaymentGatewayPropertiesGet = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Adds one named property to a gateway. It passes a display label, a type code, a data type
    ''' name, a regular expression, minimum and maximum values, a default, a required flag and a
    ''' display order, all unchanged. This method checks none of them, so any validation, such as
    ''' the minimum not exceeding the maximum, happens in the caller or the procedure.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayPropertyAdd(ByRef Connection As SqlConnection, _
    ByVal FormBasedPaymentGatewayId_param As Integer, _
    ByVal PropertyName_param As String, _
    ByVal FriendlyName_param As String, _
    ByVal PropertyType_param As Short, _
    ByVal DataType_param As String, _
    ByVal RegularExpression_param As String, _
    ByVal MinimumValue_param As Integer, _
    ByVal MaximumValue_param As Integer, _
    ByVal DefaultValue_param As String, _
    ByVal Required_param As Boolean, _
    ByVal DisplayOrder_param As Integer, _
    ByVal CreationDate_param As Long, _
    ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayPropertyAdd"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            .Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            .Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            .Parameters("@PropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
            .Parameters("@FriendlyName").Direction = ParameterDirection.Input
            ' A VB Short maps to SmallInt, so the type code lies in the range -32768 to 32767.
            .Parameters.Add("@PropertyType", SqlDbType.SmallInt).Value = PropertyType_param
            .Parameters("@PropertyType").Direction = ParameterDirection.Input
            .Parameters.Add("@DataType", SqlDbType.VarChar).Value = DataType_param
            .Parameters("@DataType").Direction = ParameterDirection.Input
            .Parameters.Add("@RegularExpression", SqlDbType.VarChar).Value = RegularExpression_param
            .Parameters("@RegularExpression").Direction = ParameterDirection.Input
            ' Both bounds are 32-bit integers, and this method never compares them with each
            ' other.
            .Parameters.Add("@MinimumValue", SqlDbType.Int).Value = MinimumValue_param
            .Parameters("@MinimumValue").Direction = ParameterDirection.Input
            .Parameters.Add("@MaximumValue", SqlDbType.Int).Value = MaximumValue_param
            .Parameters("@MaximumValue").Direction = ParameterDirection.Input
            .Parameters.Add("@DefaultValue", SqlDbType.VarChar).Value = DefaultValue_param
            .Parameters("@DefaultValue").Direction = ParameterDirection.Input
            .Parameters.Add("@Required", SqlDbType.Bit).Value = Required_param
            .Parameters("@Required").Direction = ParameterDirection.Input
            .Parameters.Add("@DisplayOrder", SqlDbType.Int).Value = DisplayOrder_param
            .Parameters("@DisplayOrder").Direction = ParameterDirection.Input
            .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            .Parameters("@CreationDate").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            Billing_FormBasedPaymentGatewayPropertyAdd = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Deletes one property, addressed by gateway id plus property name. The name is sent as
    ''' VarChar, so matching follows the database's collation, including its case rules.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayPropertyDelete(ByRef Connection As SqlConnection, _
    ByVal FormBasedPaymentGatewayId_param As Integer, _
    ByVal PropertyName_param As String, _
    ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayPropertyDelete"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            .Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            .Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            .Parameters("@PropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            Billing_FormBasedPaymentGatewayPropertyDelete = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Fetches a single property by the same gateway id and name pair used by PropertyDelete,
    ''' returning it through dr.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayPropertyGet(ByRef Connection As SqlConnection, _
    ByVal FormBasedPaymentGatewayId_param As Integer, _
    ByVal PropertyName_param As String, _
    ByRef dr As IDataReader) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayPropertyGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            .Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            .Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            .Parameters("@PropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(.ExecuteReader)

            Billing_FormBasedPaymentGatewayPropertyGet = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    Friend Shared Function Billing_FormBasedPaymentGatewayPropertyUpdate(ByRef Connection As SqlConnection, _
    ByVal FormBasedPaymentGatewayId_param As Integer, _
    ByVal OriginalPropertyName_param As String, _
    ByVal PropertyName_param As String, _
    ByVal FriendlyName_param As String, _
    ByVal PropertyType_param As Short, _
    ByVal DataType_param As String, _
    ByVal RegularExpression_param As String, _
    ByVal MinimumValue_param As Integer, _
    ByVal MaximumValue_param As Integer, _
    ByVal DefaultValue_param As String, _
    ByVal Required_param As Boolean, _
    ByVal DisplayOrder_param As Integer, _
    ByVal LastModifiedDate_param As Long, _
    ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayPropertyUpdate"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            .Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            .Parameters.Add("@OriginalPropertyName", SqlDbType.VarChar).Value = OriginalPropertyName_param
            .Parameters("@OriginalPropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            .Parameters("@PropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
            .Parameters("@FriendlyName").Direction = ParameterDirection.Input
            .Parameters.Add("@PropertyType", SqlDbType.SmallInt).Value = PropertyType_param
            .Parameters("@PropertyType").Direction = ParameterDirection.Input
            .Parameters.Add("@DataType", SqlDbType.VarChar).Value = DataType_param
            .Parameters("@DataType").Direction = ParameterDirection.Input
            .Parameters.Add("@RegularExpression", SqlDbType.VarChar).Value = RegularExpression_param
            .Parameters("@RegularExpression").Direction = ParameterDirection.Input
            .Parameters.Add("@MinimumValue", SqlDbType.Int).Value = MinimumValue_param
            .Parameters("@MinimumValue").Direction = ParameterDirection.Input
            .Parameters.Add("@MaximumValue", SqlDbType.Int).Value = MaximumValue_param
            .Parameters("@MaximumValue").Direction = ParameterDirection.Input
            .Parameters.Add("@DefaultValue", SqlDbType.VarChar).Value = DefaultValue_param
            .Parameters("@DefaultValue").Direction = ParameterDirection.Input
            .Parameters.Add("@Required", SqlDbType.Bit).Value = Required_param
            .Parameters("@Required").Direction = ParameterDirection.Input
            .Parameters.Add("@DisplayOrder", SqlDbType.Int).Value = DisplayOrder_param
            .Parameters("@DisplayOrder").Direction = ParameterDirection.Input
            ' LastModifiedDate uses the same 64-bit BigInt encoding as the CreationDate values
            ' elsewhere in this class.
            .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            Billing_FormBasedPaymentGatewayPropertyUpdate = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists gateways by AccountId and follows the same reader contract as the other Get methods.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewaysGet(ByRef Connection As SqlConnection, _
    ByVal AccountId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewaysGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            .Parameters("@AccountId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(.ExecuteReader)

            Billing_FormBasedPaymentGatewaysGet = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function
#End Region

#Region "Billing - Form Based Payment Gateway Transaction"

    ''' <summary>
    ''' Creates a transaction row through the add procedure. It sends the account's gateway id, the
    ''' account id, the invoice id, the amount, the description, the creation date and the
    ''' AutoAllocateMoney flag. The new transaction id comes back through TransactionId_param, the
    ''' same way the gateway id does in FormBasedPaymentGatewayAdd.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayTransactionAdd(ByRef Connection As SqlConnection, _
    ByVal AccountFormBasedPaymentGatewayId_param As Integer, _
    ByVal AccountId_param As Integer, _
    ByVal InvoiceId_param As Integer, _
       ByVal Amount_param As Decimal, _
       ByVal TransactionDescription_param As String, _
       ByVal CreationDate_param As Long, _
       ByVal AutoAllocateMoney_param As Boolean, _
       ByRef TransactionId_param As Integer, _
       ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayTransactionAdd"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            .Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input
            .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            .Parameters("@AccountId").Direction = ParameterDirection.Input
            .Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            .Parameters("@InvoiceId").Direction = ParameterDirection.Input
            ' No Precision or Scale is set, so ADO.NET derives them from the Decimal value itself;
            ' for example, 12.50D is sent as precision 4, scale 2. The procedure's declared
            ' decimal type then governs any rounding or overflow on the server.
            .Parameters.Add("@Amount", SqlDbType.Decimal).Value = Amount_param
            .Parameters("@Amount").Direction = ParameterDirection.Input
            ' NVarChar keeps any Unicode text in the description, unlike the VarChar fields used
            ' for gateway settings.
            .Parameters.Add("@TransactionDescription", SqlDbType.NVarChar).Value = TransactionDescription_param
            .Parameters("@TransactionDescription").Direction = ParameterDirection.Input
            .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            .Parameters("@CreationDate").Direction = ParameterDirection.Input
            .Parameters.Add("@AutoAllocateMoney", SqlDbType.Bit).Value = AutoAllocateMoney_param
            .Parameters("@AutoAllocateMoney").Direction = ParameterDirection.Input
            ' As with the gateway id, the value the caller holds in TransactionId_param is sent
            ' in, then replaced by the procedure's output once ExecuteNonQuery returns.
            .Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            .Parameters("@TransactionId").Direction = ParameterDirection.InputOutput
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            TransactionId_param = CInt(.Parameters("@TransactionId").Value)
            Billing_FormBasedPaymentGatewayTransactionAdd = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Deletes one transaction by id. Whether the linked invoice and order rows go with it is
    ''' decided in the procedure; InvoiceDelete and OrderDelete remove those links one at a time.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayTransactionDelete(ByRef Connection As SqlConnection, _
ByVal TransactionId_param As Integer, _
  ByRef RecordsAffected As Integer) As Integer

        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayTransactionDelete"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            .Parameters("@TransactionId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery()

            Billing_FormBasedPaymentGatewayTransactionDelete = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Returns the transaction's row or rows through an open reader. The caller must close it.
    ''' </summary>
    Friend Shared Function Billing_FormBasedPaymentGatewayTransactionGet(ByRef Connection As SqlConnection, _
   ByVal TransactionId_param As Integer, _
   ByRef dr As IDataReader) As Integer

        ' Builds the same single-input reader call as the other Get methods, keyed by
        ' TransactionId.
        Dim Command As New SqlCommand
        With Command
            .Connection = Connection
            .CommandText = "Billing_FormBasedPaymentGatewayTransactionGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@TransactionId", SqlDbType.Int).Value = TransactionId_param
            .Parameters("@TransactionId").Direction = ParameterDirection.Input
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' dr is overwritten on every call. Any reader the caller held in that variable
            ' beforehand is not closed here.
            dr = Helm4DB.BufferReader(.ExecuteReader)

            Billing_FormBasedPaymentGatewayTransactionGet = CInt(.Parameters("@return").Value)
        End With
        If Command IsNot Nothing Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If
    End Function

#End Region
End Class
End Namespace
