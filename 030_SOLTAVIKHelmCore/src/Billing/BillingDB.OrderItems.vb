' Wrappers that run the billing stored procedures for orders, their domain registration lines and
' those lines' properties, and their extra feature cost lines, each on a connection the caller has
' already opened. Every function follows one pattern: build a SqlCommand named after the
' procedure, bind the inputs by name, add a ReturnValue parameter, execute, copy results into
' ByRef arguments, then clear and dispose the command. Add, Update and Delete calls report the row
' count through RecordsAffected, while Get calls pass back a reader from Helm4DB.BufferReader
' through dr. The function's own result is always the procedure's RETURN status, kept apart from
' row counts and readers. No method opens, closes or enlists the connection, so its lifetime and
' any transaction stay with the caller.
Imports System
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.SqlClient

Namespace Billing
	Partial Friend NotInheritable Class BillingDB
        ''' <summary>
        ''' Deletes an order by id through the Billing_OrderDelete procedure and returns that
        ''' procedure's RETURN status, with the ExecuteNonQuery row count going to RecordsAffected.
        ''' Connection is ByRef but only read, so the caller's variable is never replaced.
        ''' </summary>
        Friend Shared Function Billing_OrderDelete(ByRef Connection As SqlClient.SqlConnection, ByVal OrderId_param As Integer, ByRef RecordsAffected As Integer) As Integer

            ' A fresh command is built for each call and disposed at the end, so nothing is shared
            ' between calls except the caller's connection.
            Dim cmd As New SqlCommand()
            ' The connection must already be open, since ExecuteNonQuery throws
            ' InvalidOperationException on a closed one. The command's Transaction is never set,
            ' so a connection with a pending local SqlTransaction makes the call throw instead of
            ' joining it.
            cmd.Connection = Connection
            ' The command text is the procedure name, which matches the function name. If either
            ' side is renamed, nothing fails until the first call at run time.
            cmd.CommandText = "Billing_OrderDelete"
            ' With StoredProcedure, SqlClient binds parameters by name. The order of the Add calls
            ' therefore does not matter, but each name must match a parameter the procedure
            ' declares.
            cmd.CommandType = CommandType.StoredProcedure

            ' OrderId_param is an Integer, so it can never be sent as SQL NULL. A caller with no
            ' order id still has to pass some number.
            cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

            ' The name @return is not looked up in the procedure. SqlClient fills a ReturnValue
            ' parameter with the RETURN value whatever it is called, and a procedure that ends
            ' without RETURN yields 0.
            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' ExecuteNonQuery adds up the rows touched by INSERT, UPDATE and DELETE statements in
            ' the procedure. If the procedure sets NOCOUNT ON, the result is -1, so a caller
            ' testing for 0 to mean "not found" would see -1 instead.
            RecordsAffected = cmd.ExecuteNonQuery()
            ' The status is copied before Parameters.Clear below, because after the clear the
            ' indexer no longer finds @return.
            Billing_OrderDelete = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                ' Clearing detaches the parameter objects before the command is disposed. Anything
                ' the caller needs from them must already have been copied out above.
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        Friend Shared Function Billing_OrderDomainRegistrationAdd(ByRef Connection As SqlClient.SqlConnection, ByVal OrderId_param As Integer, ByVal Name_param As String, ByVal DomainRegistrationId_param As Integer, ByVal DomainRegistrationExtID_param As Integer, ByVal DomainRegistrationExtPeriodId_param As Integer, ByVal RegistrationType_param As Integer, ByVal DomainName_param As String, ByVal TaxPercentage_param As Decimal, ByVal Cost_param As Decimal, ByVal PromotionCode_param As String, ByVal CreationDate_param As Long, ByRef OrderDomainRegistrationId_param As Integer, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationAdd"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

            ' NVarChar with no Size set lets SqlClient size the parameter from the string length.
            ' A Name_param of Nothing leaves Value null, which sends no value at all, so the
            ' procedure uses its parameter default or fails for a missing argument. SQL NULL would
            ' need DBNull.Value, which a String argument cannot carry.
            cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
            cmd.Parameters("@Name").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
            cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DomainRegistrationExtID", SqlDbType.Int).Value = DomainRegistrationExtID_param
            cmd.Parameters("@DomainRegistrationExtID").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
            cmd.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RegistrationType", SqlDbType.Int).Value = RegistrationType_param
            cmd.Parameters("@RegistrationType").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DomainName", SqlDbType.NVarChar).Value = DomainName_param
            cmd.Parameters("@DomainName").Direction = ParameterDirection.Input

            ' Decimal with no Precision or Scale set takes them from the value passed, so 17.5
            ' goes out with precision 3 and scale 1. The procedure's declared type decides any
            ' further rounding.
            cmd.Parameters.Add("@TaxPercentage", SqlDbType.Decimal).Value = TaxPercentage_param
            cmd.Parameters("@TaxPercentage").Direction = ParameterDirection.Input

            ' Money holds four decimal places and a range of about plus or minus 922 trillion. A
            ' Cost_param outside that range fails on conversion instead of being clipped.
            cmd.Parameters.Add("@Cost", SqlDbType.Money).Value = Cost_param
            cmd.Parameters("@Cost").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            ' The creation date travels as a 64-bit integer taken from a Long. This method passes
            ' it through unchanged and does no date conversion of its own.
            cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

            ' InputOutput sends the caller's current value in as well as reading one back, so
            ' whatever the variable holds on entry is visible to the procedure.
            cmd.Parameters.Add("@OrderDomainRegistrationId", SqlDbType.Int).Value = OrderDomainRegistrationId_param
            cmd.Parameters("@OrderDomainRegistrationId").Direction = ParameterDirection.InputOutput

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()
            ' The id is copied back only after execution has finished. If the procedure leaves the
            ' parameter NULL, CType on DBNull.Value throws InvalidCastException rather than
            ' returning 0.
            OrderDomainRegistrationId_param = CType(cmd.Parameters("@OrderDomainRegistrationId").Value, Integer)
            Billing_OrderDomainRegistrationAdd = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Removes one domain registration line by its own id, not by order id. Nothing here
        ''' deletes the line's properties first, so whether they go with the line is decided inside
        ''' the procedure.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationDelete(ByRef Connection As SqlClient.SqlConnection, ByVal OrderDomainRegistrationId_param As Integer, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationDelete"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderDomainRegistrationId", SqlDbType.Int).Value = OrderDomainRegistrationId_param
            cmd.Parameters("@OrderDomainRegistrationId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The count covers every statement the procedure runs. A procedure that also deletes
            ' related rows would report them in RecordsAffected too, unless NOCOUNT hides the
            ' counts.
            RecordsAffected = cmd.ExecuteNonQuery()
            Billing_OrderDomainRegistrationDelete = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' The open reader in dr belongs to the caller, who must close it. With
        ''' CommandBehavior.Default, closing the reader does not close the connection.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationGet(ByRef Connection As SqlClient.SqlConnection, ByVal OrderDomainRegistrationId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderDomainRegistrationId", SqlDbType.Int).Value = OrderDomainRegistrationId_param
            cmd.Parameters("@OrderDomainRegistrationId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' dr receives whatever Helm4DB.BufferReader returns for the live SqlDataReader, not
            ' the SqlDataReader itself.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
            ' SqlClient fills ReturnValue parameters only after the results have been consumed and
            ' the reader closed. The status read here therefore depends on what BufferReader has
            ' done with the reader by this point, and moving this line above the BufferReader call
            ' would change it.
            Billing_OrderDomainRegistrationGet = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                ' Disposing the command does not close dr or the connection. The caller keeps
                ' ownership of both after this function returns.
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Returns a buffered reader over the property rows the procedure yields for one domain
        ''' registration line, and the caller must close it.
        ''' Billing_OrderDomainRegistrationPropertyGet fetches a single property by name instead.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationPropertiesGet(ByRef Connection As SqlClient.SqlConnection, ByVal OrderDomainRegistrationId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationPropertiesGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderDomainRegistrationId", SqlDbType.Int).Value = OrderDomainRegistrationId_param
            cmd.Parameters("@OrderDomainRegistrationId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' CommandBehavior.Default leaves the connection open after the reader closes. This
            ' lets the caller go on to other calls from this class on the same connection once dr
            ' is done.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
            Billing_OrderDomainRegistrationPropertiesGet = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Adds one name and value pair to a domain registration line. Unlike the line Add, it
        ''' returns no new id: a property is later addressed by line id plus name, as the Delete,
        ''' Get and Update calls below show.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationPropertyAdd(ByRef Connection As SqlClient.SqlConnection, ByVal OrderDomainRegistrationID_param As Integer, ByVal PropertyName_param As String, ByVal PropertyValue_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationPropertyAdd"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderDomainRegistrationID", SqlDbType.Int).Value = OrderDomainRegistrationID_param
            cmd.Parameters("@OrderDomainRegistrationID").Direction = ParameterDirection.Input

            ' VarChar sends the name as non-Unicode text, so characters outside the server-side
            ' code page, such as Cyrillic on a Latin code page, can turn into question marks. The
            ' value below is NVarChar and keeps them.
            cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
            cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()
            Billing_OrderDomainRegistrationPropertyAdd = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Deletes one property chosen by line id and name together. When counting is on, a delete
        ''' that matches nothing reports RecordsAffected as 0.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationPropertyDelete(ByRef Connection As SqlClient.SqlConnection, ByVal OrderDomainRegistrationId_param As Integer, ByVal PropertyName_param As String, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationPropertyDelete"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderDomainRegistrationId", SqlDbType.Int).Value = OrderDomainRegistrationId_param
            cmd.Parameters("@OrderDomainRegistrationId").Direction = ParameterDirection.Input

            ' The name is sent as VarChar, as in the Add call, so the same non-Unicode conversion
            ' applies on both paths.
            cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()
            Billing_OrderDomainRegistrationPropertyDelete = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Looks up one property by line id and name and hands back a buffered reader. The function
        ''' result is the procedure's RETURN status, which is separate from whether dr has any rows.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationPropertyGet(ByRef Connection As SqlClient.SqlConnection, ByVal OrderDomainRegistrationId_param As Integer, ByVal PropertyName_param As String, ByRef dr As System.Data.IDataReader) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationPropertyGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderDomainRegistrationId", SqlDbType.Int).Value = OrderDomainRegistrationId_param
            cmd.Parameters("@OrderDomainRegistrationId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' Same reader handling as Billing_OrderDomainRegistrationGet: dr is open on return,
            ' the status is read after it is handed off, and the caller closes it.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
            Billing_OrderDomainRegistrationPropertyGet = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Updates one property and sends both an original and a new name, so the procedure
        ''' receives the old name and the name to store side by side. For a change to the value
        ''' only, a caller would pass the same name in both.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationPropertyUpdate(ByRef Connection As SqlClient.SqlConnection, ByVal OrderDomainRegistrationId_param As Integer, ByVal OriginalPropertyName_param As String, ByVal PropertyName_param As String, ByVal PropertyValue_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationPropertyUpdate"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderDomainRegistrationId", SqlDbType.Int).Value = OrderDomainRegistrationId_param
            cmd.Parameters("@OrderDomainRegistrationId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@OriginalPropertyName", SqlDbType.VarChar).Value = OriginalPropertyName_param
            cmd.Parameters("@OriginalPropertyName").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
            cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input

            ' LastModifiedDate takes the place that CreationDate has in the Add calls and is
            ' passed through as the same kind of Long.
            cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()
            Billing_OrderDomainRegistrationPropertyUpdate = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Lists the domain registration lines of one order by order id, the plural counterpart of
        ''' Billing_OrderDomainRegistrationGet. It returns a buffered reader the caller must close.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationsGet(ByRef Connection As SqlClient.SqlConnection, ByVal OrderId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationsGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' Each Get in this class gives a separate reader. A caller loading an order's lines
            ' and then each line's properties should close each dr before the next call, so only
            ' one reader is open on the connection at a time.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
            Billing_OrderDomainRegistrationsGet = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Overwrites a domain registration line using the same fields as
        ''' Billing_OrderDomainRegistrationAdd. It differs in three ways: it is keyed by the line id
        ''' instead of an order id, it takes LastModifiedDate instead of CreationDate, and it
        ''' returns no id. A change to one field still needs every other field passed, because each
        ''' is sent as an input.
        ''' </summary>
        Friend Shared Function Billing_OrderDomainRegistrationUpdate(ByRef Connection As SqlClient.SqlConnection, ByVal OrderDomainRegistrationId_param As Integer, ByVal Name_param As String, ByVal DomainRegistrationId_param As Integer, ByVal DomainRegistrationExtID_param As Integer, ByVal DomainRegistrationExtPeriodId_param As Integer, ByVal RegistrationType_param As Integer, ByVal DomainName_param As String, ByVal TaxPercentage_param As Decimal, ByVal Cost_param As Decimal, ByVal PromotionCode_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderDomainRegistrationUpdate"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderDomainRegistrationId", SqlDbType.Int).Value = OrderDomainRegistrationId_param
            cmd.Parameters("@OrderDomainRegistrationId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
            cmd.Parameters("@Name").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
            cmd.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DomainRegistrationExtID", SqlDbType.Int).Value = DomainRegistrationExtID_param
            cmd.Parameters("@DomainRegistrationExtID").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
            cmd.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RegistrationType", SqlDbType.Int).Value = RegistrationType_param
            cmd.Parameters("@RegistrationType").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@DomainName", SqlDbType.NVarChar).Value = DomainName_param
            cmd.Parameters("@DomainName").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@TaxPercentage", SqlDbType.Decimal).Value = TaxPercentage_param
            cmd.Parameters("@TaxPercentage").Direction = ParameterDirection.Input

            ' The same Money limits apply as in the Add call. Cost_param and TaxPercentage_param
            ' are sent as independent values, and nothing in this method computes tax from cost.
            cmd.Parameters.Add("@Cost", SqlDbType.Money).Value = Cost_param
            cmd.Parameters("@Cost").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()
            Billing_OrderDomainRegistrationUpdate = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Adds an extra feature cost line to an order, linked to an order plan cost, a package and
        ''' an extra feature cost. It sends only ids and a quantity, no prices, and gets the new
        ''' line id back through OrderExtraFeatureCostId_param.
        ''' </summary>
        Friend Shared Function Billing_OrderExtraFeatureCostAdd(ByRef Connection As SqlClient.SqlConnection, ByVal OrderPlanCostId_param As Integer, ByVal OrderId_param As Integer, ByVal PackageId_param As Integer, ByVal ExtraFeatureCostId_param As Integer, ByVal Quantity_param As Integer, ByRef OrderExtraFeatureCostId_param As Integer, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderExtraFeatureCostAdd"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderPlanCostId", SqlDbType.Int).Value = OrderPlanCostId_param
            cmd.Parameters("@OrderPlanCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
            cmd.Parameters("@PackageId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@ExtraFeatureCostId", SqlDbType.Int).Value = ExtraFeatureCostId_param
            cmd.Parameters("@ExtraFeatureCostId").Direction = ParameterDirection.Input

            ' Quantity is passed as given. This method does not reject zero or negative values, so
            ' any such rule has to live in the procedure or the caller.
            cmd.Parameters.Add("@Quantity", SqlDbType.Int).Value = Quantity_param
            cmd.Parameters("@Quantity").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@OrderExtraFeatureCostId", SqlDbType.Int).Value = OrderExtraFeatureCostId_param
            cmd.Parameters("@OrderExtraFeatureCostId").Direction = ParameterDirection.InputOutput

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()
            ' Read in the same way as the id in Billing_OrderDomainRegistrationAdd, so a NULL left
            ' in the output parameter throws InvalidCastException on this CType.
            OrderExtraFeatureCostId_param = CType(cmd.Parameters("@OrderExtraFeatureCostId").Value, Integer)
            Billing_OrderExtraFeatureCostAdd = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Deletes one extra feature cost line by its own id. The returned status and
        ''' RecordsAffected are the only signals the caller gets about whether a row was there.
        ''' </summary>
        Friend Shared Function Billing_OrderExtraFeatureCostDelete(ByRef Connection As SqlClient.SqlConnection, ByVal OrderExtraFeatureCostId_param As Integer, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderExtraFeatureCostDelete"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderExtraFeatureCostId", SqlDbType.Int).Value = OrderExtraFeatureCostId_param
            cmd.Parameters("@OrderExtraFeatureCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The same counting rules apply as in Billing_OrderDelete: -1 under NOCOUNT, otherwise
            ' the total rows touched.
            RecordsAffected = cmd.ExecuteNonQuery()
            Billing_OrderExtraFeatureCostDelete = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Reads one extra feature cost line by its id into a buffered reader that the caller must
        ''' close.
        ''' </summary>
        Friend Shared Function Billing_OrderExtraFeatureCostGet(ByRef Connection As SqlClient.SqlConnection, ByVal OrderExtraFeatureCostId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderExtraFeatureCostGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderExtraFeatureCostId", SqlDbType.Int).Value = OrderExtraFeatureCostId_param
            cmd.Parameters("@OrderExtraFeatureCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
            Billing_OrderExtraFeatureCostGet = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Lists extra feature cost lines using both an order plan cost id and an order id. Both
        ''' are always sent as plain Integer inputs, so how they narrow the result is decided by the
        ''' procedure.
        ''' </summary>
        Friend Shared Function Billing_OrderExtraFeatureCostsGet(ByRef Connection As SqlClient.SqlConnection, ByVal OrderPlanCostId_param As Integer, ByVal OrderId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderExtraFeatureCostsGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderPlanCostId", SqlDbType.Int).Value = OrderPlanCostId_param
            cmd.Parameters("@OrderPlanCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
            Billing_OrderExtraFeatureCostsGet = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Unlike the Add call, which sends only ids and a quantity, the update carries the pricing
        ''' itself: recurrence count and type, setup and recurring fees, a tax percentage, the
        ''' package extra feature id and a promotion code. Quantity is not among the inputs, so this
        ''' call cannot change it.
        ''' </summary>
        Friend Shared Function Billing_OrderExtraFeatureCostUpdate(ByRef Connection As SqlClient.SqlConnection, ByVal OrderExtraFeatureCostId_param As Integer, ByVal Recurrence_param As Integer, ByVal RecurrenceType_param As Integer, ByVal SetupFee_param As Decimal, ByVal RecurringFee_param As Decimal, ByVal TaxPercentage_param As Decimal, ByVal PackageExtraFeatureId_param As Integer, ByVal PromotionCode_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderExtraFeatureCostUpdate"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderExtraFeatureCostId", SqlDbType.Int).Value = OrderExtraFeatureCostId_param
            cmd.Parameters("@OrderExtraFeatureCostId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@Recurrence", SqlDbType.Int).Value = Recurrence_param
            cmd.Parameters("@Recurrence").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RecurrenceType", SqlDbType.Int).Value = RecurrenceType_param
            cmd.Parameters("@RecurrenceType").Direction = ParameterDirection.Input

            ' Both fees are sent as Money, with its four-decimal range. TaxPercentage is sent as
            ' Decimal with precision and scale taken from the value, so it is not held to four
            ' places the way the fees are.
            cmd.Parameters.Add("@SetupFee", SqlDbType.Money).Value = SetupFee_param
            cmd.Parameters("@SetupFee").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@RecurringFee", SqlDbType.Money).Value = RecurringFee_param
            cmd.Parameters("@RecurringFee").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@TaxPercentage", SqlDbType.Decimal).Value = TaxPercentage_param
            cmd.Parameters("@TaxPercentage").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@PackageExtraFeatureId", SqlDbType.Int).Value = PackageExtraFeatureId_param
            cmd.Parameters("@PackageExtraFeatureId").Direction = ParameterDirection.Input

            ' As in the domain registration calls, a PromotionCode_param of Nothing sends no value
            ' rather than SQL NULL.
            cmd.Parameters.Add("@PromotionCode", SqlDbType.NVarChar).Value = PromotionCode_param
            cmd.Parameters("@PromotionCode").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = cmd.ExecuteNonQuery()
            Billing_OrderExtraFeatureCostUpdate = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Reads one order by id into a buffered reader. Its domain registration lines and extra
        ''' feature cost lines come from the separate list calls above, so loading a whole order
        ''' takes several calls on the same connection.
        ''' </summary>
        Friend Shared Function Billing_OrderGet(ByRef Connection As SqlClient.SqlConnection, ByVal OrderId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer

            Dim cmd As New SqlCommand()
            cmd.Connection = Connection
            cmd.CommandText = "Billing_OrderGet"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            cmd.Parameters("@OrderId").Direction = ParameterDirection.Input

            cmd.Parameters.Add("@return", SqlDbType.Int)
            cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The status is taken from @return after BufferReader has returned. That order matters
            ' here for the same reason given in Billing_OrderDomainRegistrationGet.
            dr = Helm4DB.BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
            Billing_OrderGet = CType(cmd.Parameters("@return").Value, Integer)
            If (Not cmd Is Nothing) Then
                cmd.Parameters.Clear()
                cmd.Dispose()
            End If

        End Function


	End Class
End Namespace
