' Wraps SQL Server stored procedures for billing accounts: available credit and balance lookups,
' account deletion, per-account form-based payment gateways with their named properties,
' unaffiliated transactions, and active invoices. Each method builds a SqlCommand on the caller's
' connection and binds typed parameters by name. It adds a ReturnValue parameter, executes, copies
' any output values into ByRef arguments and returns the procedure's integer return code.
' Row-returning calls pass their reader through Helm4DB.BufferReader and hand it to the caller,
' while non-query calls report the row count through RecordsAffected. Nothing here opens, closes
' or commits the connection, and no exception is caught, so SqlClient errors reach the caller
' unchanged.
Imports System.Data
Imports System.Data.SqlClient

Imports SOLTAVIK
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Core.Messages
Imports SOLTAVIK.Helm.Security

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.ReportEngine
Imports SOLTAVIK.Language

Namespace Billing

    Partial Friend NotInheritable Class BillingDB

#Region " Account "

        '=========================================================================
        '       Billing_NotAffiliatedTransactionsGet - Get_NotAffiliatedTransactions
        '=========================================================================
        Friend Shared Function Billing_NotAffiliatedTransactionsGet _
                (ByRef Connection As SqlClient.SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByRef dr As IDataReader) As Int32

            ' Runs the unaffiliated-transactions procedure for one account and returns its rows
            ' through dr. The function result is the procedure's RETURN code, not a row count, so
            ' callers learn how many rows came back only by reading dr.
            Dim command As New SqlCommand()

            ' The command borrows the caller's connection, which must already be open. SqlCommand
            ' throws InvalidOperationException on a closed connection. No method in this class
            ' sets command.Transaction, so none of them can run while a SqlTransaction is pending
            ' on this connection, because SqlClient rejects such a command.
            command.Connection = Connection
            command.CommandText = "Billing_NotAffiliatedTransactionsGet"
            ' With StoredProcedure, CommandText is only the procedure name and SqlClient sends
            ' each parameter by its name. Every "@..." name below must therefore match the
            ' procedure's declared parameter exactly, and a misspelling fails at execution time,
            ' not at compile time.
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            ' A ReturnValue parameter takes the integer from the procedure's RETURN statement. A
            ' procedure that ends without RETURN yields 0, so 0 cannot tell an explicit success
            ' apart from a missing return.
            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The reader goes back to the caller, who owns it and must close it. Disposing the
            ' command below does not close the reader.
            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            ' SqlClient fills return and output parameters only after the underlying SqlDataReader
            ' has been closed, so this read must stay after the BufferReader call. Assigning to
            ' the function name sets the result without leaving the function, which lets the
            ' cleanup below still run.
            Billing_NotAffiliatedTransactionsGet = command.Parameters("@return").Value

            ' Clear detaches the parameter objects from this command before Dispose. Dispose
            ' releases only the command: the connection stays open for the caller, and the reader
            ' handed out above is unaffected.
            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '       Billing_AffiliatedTransactionsAdd - Add_Affiliated Transactions
        '=========================================================================
        Friend Shared Function Billing_AffiliatedTransactionAdd _
            (ByRef Connection As SqlClient.SqlConnection, _
            ByVal DebitId_param As Int32) As Int32

            ' Runs the affiliated-transactions procedure for a single debit id. Unlike most
            ' methods here, it takes no RecordsAffected argument, so the procedure's RETURN code
            ' is the only outcome the caller sees.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_AffiliatedTransactionsAdd"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@DebitId", SqlDbType.Int).Value = DebitId_param
            command.Parameters("@DebitId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The row count from ExecuteNonQuery is discarded here. Whether any transaction was
            ' actually linked can only be inferred from the return code.
            command.ExecuteNonQuery()

            Billing_AffiliatedTransactionAdd = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '       Billing_Account_Account_AvailableCreditGet
        '=========================================================================
        Friend Shared Function Billing_AccountAvailableCreditGet _
                (ByRef Connection As SqlClient.SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByRef AvailableCredit_param As Decimal, _
                ByRef RecordsAffected As Int32) As Int32

            ' Fetches an account's available credit as a scalar output parameter rather than a
            ' result set. That is why ExecuteNonQuery is used and no reader is returned.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_AccountAvailableCreditGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            ' InputOutput sends the caller's current AvailableCredit_param into the procedure as
            ' well, and the same argument receives the output afterwards. SqlDbType.Money travels
            ' as a .NET Decimal in both directions.
            command.Parameters.Add("@AvailableCredit", SqlDbType.Money).Value = AvailableCredit_param
            command.Parameters("@AvailableCredit").Direction = ParameterDirection.InputOutput

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' ExecuteNonQuery counts rows changed by INSERT, UPDATE and DELETE statements inside
            ' the procedure. A read-only procedure gives -1, and so does one with SET NOCOUNT ON,
            ' so -1 here is normal and does not mean failure.
            RecordsAffected = command.ExecuteNonQuery()

            ' The output value arrives as Object and is converted implicitly to Decimal. If the
            ' procedure leaves @AvailableCredit NULL, the value is DBNull and the conversion
            ' throws InvalidCastException, skipping the rest of the method.
            AvailableCredit_param = command.Parameters("@AvailableCredit").Value

            Billing_AccountAvailableCreditGet = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '       Billing_AccountBalanceGet
        '=========================================================================
        Friend Shared Function Billing_AccountBalanceGet _
                (ByRef Connection As SqlClient.SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByRef AccountBalance_param As Decimal, _
                ByRef RecordsAffected As Int32) As Int32

            ' Follows the same scalar-output pattern as the available-credit lookup, but for the
            ' account balance. The balance is returned through AccountBalance_param, and the
            ' function result is the procedure's RETURN code.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_AccountBalanceGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            ' The caller's incoming AccountBalance_param is also sent to the procedure, because
            ' the direction is InputOutput and not Output. Its starting value reaches the
            ' procedure, so it should be set deliberately.
            command.Parameters.Add("@AccountBalance", SqlDbType.Money).Value = AccountBalance_param
            command.Parameters("@AccountBalance").Direction = ParameterDirection.InputOutput

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = command.ExecuteNonQuery()

            ' A NULL balance from the procedure arrives as DBNull, and converting it to Decimal
            ' throws InvalidCastException before the return code is read.
            AccountBalance_param = command.Parameters("@AccountBalance").Value

            Billing_AccountBalanceGet = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function


        '=========================================================================
        '       Billing_Account_Delete
        '=========================================================================
        Friend Shared Function Billing_AccountDelete _
                (ByRef Connection As SqlClient.SqlConnection, _
                 ByVal AccountId_param As Int32, _
                  ByRef RecordsAffected As Int32) As Int32

            ' Deletes one account by id. Both the row count and the RETURN code come back to the
            ' caller, and what each return value means is decided inside the procedure.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_AccountDelete"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The count adds up every row touched by every data-changing statement in the
            ' procedure, including rows changed by triggers. For example, deleting one account row
            ' and three dependent rows reports 4, while SET NOCOUNT ON reports -1 regardless.
            RecordsAffected = command.ExecuteNonQuery()

            Billing_AccountDelete = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function


        '=========================================================================
        '       Billing_Account_FormBasedPaymentGateway_Add
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayAdd _
                (ByRef Connection As SqlClient.SqlConnection, _
                 ByVal AccountId_param As Int32, _
                 ByVal FormBasedPaymentGatewayId_param As Int32, _
                 ByVal DisplayName_param As String, _
                 ByVal Instructions_param As String, _
                 ByVal Enabled_param As Boolean, _
                 ByVal AuthorisedCallbackIP_param As String, _
                 ByVal TestMode_param As Boolean, _
                 ByVal CreationDate_param As Int64, _
                 ByRef AccountFormBasedPaymentGatewayId_param As Int32, _
                 ByRef RecordsAffected As Int32) As Int32

            ' Creates a gateway entry that links an account to a form-based gateway type id, with
            ' its display settings. The id the procedure assigns comes back through
            ' AccountFormBasedPaymentGatewayId_param.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayAdd"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@FormBasedPaymentGatewayId", SqlDbType.Int).Value = FormBasedPaymentGatewayId_param
            command.Parameters("@FormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            ' NVarChar parameters with no declared size take their length from the actual string,
            ' so long text is sent whole. A String argument that is Nothing leaves Value null,
            ' which SqlClient treats as not supplied rather than as SQL NULL. SQL NULL is sent
            ' only for DBNull.Value.
            command.Parameters.Add("@DisplayName", SqlDbType.NVarChar).Value = DisplayName_param
            command.Parameters("@DisplayName").Direction = ParameterDirection.Input

            command.Parameters.Add("@Instructions", SqlDbType.NVarChar).Value = Instructions_param
            command.Parameters("@Instructions").Direction = ParameterDirection.Input

            command.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
            command.Parameters("@Enabled").Direction = ParameterDirection.Input

            command.Parameters.Add("@AuthorisedCallbackIP", SqlDbType.NVarChar).Value = AuthorisedCallbackIP_param
            command.Parameters("@AuthorisedCallbackIP").Direction = ParameterDirection.Input

            command.Parameters.Add("@TestMode", SqlDbType.Bit).Value = TestMode_param
            command.Parameters("@TestMode").Direction = ParameterDirection.Input

            ' Dates travel as Int64 values in a BigInt column. This layer passes them through
            ' unchanged, and the caller's encoding decides what they mean.
            command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            command.Parameters("@CreationDate").Direction = ParameterDirection.Input

            ' InputOutput means the caller's starting value, for example 0, is sent in. After
            ' execution the same argument holds whatever the procedure wrote to
            ' @AccountFormBasedPaymentGatewayId.
            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.InputOutput

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = command.ExecuteNonQuery()

            ' The new id is read only after ExecuteNonQuery has finished. If the procedure never
            ' sets it and it comes back DBNull, the implicit Int32 conversion throws
            ' InvalidCastException.
            AccountFormBasedPaymentGatewayId_param = command.Parameters("@AccountFormBasedPaymentGatewayId").Value

            Billing_Account_FormBasedPaymentGatewayAdd = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '       Billing_Account_FormBasedPaymentGateway_Delete
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayDelete _
        (ByRef Connection As SqlClient.SqlConnection, _
         ByVal AccountFormBasedPaymentGatewayId_param As Int32, _
         ByRef RecordsAffected As Int32) As Int32


            ' Removes one account gateway by its own id, not by account id. The procedure alone
            ' decides whether the gateway's stored properties are removed too.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayDelete"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = command.ExecuteNonQuery()

            Billing_Account_FormBasedPaymentGatewayDelete = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '      Billing_Account_FormBasedPaymentGateway_Get 
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayGet _
        (ByRef Connection As SqlClient.SqlConnection, _
         ByVal AccountFormBasedPaymentGatewayId_param As Int32, _
         ByRef dr As IDataReader) As Int32

            ' Reads one gateway by its own id. The caller owns the returned reader and must
            ' close it.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            ' The return code is read after the reader has been handed on, for the same
            ' parameter-filling reason as in the other reader methods.
            Billing_Account_FormBasedPaymentGatewayGet = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function


        '=========================================================================
        '       Billing_Account_FormBasedPaymentGatewayProperties_Get
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayPropertiesGet _
                (ByRef Connection As SqlClient.SqlConnection, _
                 ByVal AccountFormBasedPaymentGatewayId_param As Int32, _
                 ByRef dr As IDataReader) As Int32

            ' Returns all stored properties of one account gateway as rows through dr. It pairs
            ' with the single-name lookup below, which uses the same gateway id plus a property
            ' name.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayPropertiesGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            Billing_Account_FormBasedPaymentGatewayPropertiesGet = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '       Billing_Account_FormBasedPaymentGatewayProperty_Add 
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayPropertyAdd _
                (ByRef Connection As SqlClient.SqlConnection, _
                 ByVal AccountFormBasedPaymentGatewayId_param As Int32, _
                 ByVal PropertyName_param As String, _
                 ByVal Value_param As String, _
                 ByVal CreationDate_param As Int64, _
                 ByRef RecordsAffected As Int32) As Int32

            ' Adds one named property to a gateway. A property is keyed by gateway id and
            ' PropertyName, and the same pair identifies it for the Get, Update and Delete
            ' methods. Whether a duplicate name is rejected is left to the procedure and shows up
            ' only in its return code.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayPropertyAdd"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            ' The property name is bound as VarChar, a non-Unicode type, while its value is
            ' NVarChar. Characters in the name that the server's code page cannot represent may be
            ' altered, whereas the value keeps full Unicode.
            command.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            command.Parameters("@PropertyName").Direction = ParameterDirection.Input

            command.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
            command.Parameters("@Value").Direction = ParameterDirection.Input

            command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            command.Parameters("@CreationDate").Direction = ParameterDirection.Input


            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = command.ExecuteNonQuery()

            Billing_Account_FormBasedPaymentGatewayPropertyAdd = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '       Billing_Account_FormBasedPaymentGatewayProperty_Delete
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayPropertyDelete _
        (ByRef Connection As SqlClient.SqlConnection, _
         ByVal AccountFormBasedPaymentGatewayId_param As Int32, _
         ByVal PropertyName_param As String, _
         ByRef RecordsAffected As Int32) As Int32


            ' Deletes a single property using the gateway id and property name key.
            ' RecordsAffected lets the caller see whether a matching row existed, unless the
            ' procedure suppresses counts.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayPropertyDelete"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            ' Uses the same VarChar binding as the add, get and update methods, so a name stored
            ' by one call is matched the same way by the others.
            command.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            command.Parameters("@PropertyName").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = command.ExecuteNonQuery()

            Billing_Account_FormBasedPaymentGatewayPropertyDelete = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '       Billing_Account_FormBasedPaymentGatewayProperty_Get 
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayPropertyGet _
        (ByRef Connection As SqlClient.SqlConnection, _
         ByVal AccountFormBasedPaymentGatewayId_param As Int32, _
         ByVal PropertyName_param As String, _
         ByRef dr As IDataReader) As Int32

            ' Looks up one property by gateway id and name and returns it through dr. A missing
            ' property shows up as an empty reader, not as an exception from this method.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayPropertyGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            command.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            command.Parameters("@PropertyName").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            Billing_Account_FormBasedPaymentGatewayPropertyGet = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function


        '=========================================================================
        '       Billing_Account_FormBasedPaymentGatewayProperty_Update
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayPropertyUpdate _
                (ByRef Connection As SqlClient.SqlConnection, _
                 ByVal AccountFormBasedPaymentGatewayId_param As Int32, _
                 ByVal PropertyName_param As String, _
                 ByVal Value_param As String, _
                 ByVal LastModifiedDate_param As Int64, _
                 ByRef RecordsAffected As Int32) As Int32

            ' Replaces a stored property's value and stamps LastModifiedDate rather than
            ' CreationDate. The property is found by the same gateway id and name pair used when
            ' it was added.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayPropertyUpdate"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            command.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            command.Parameters("@PropertyName").Direction = ParameterDirection.Input

            command.Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
            command.Parameters("@Value").Direction = ParameterDirection.Input

            command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A zero count can mean no property matched the key, but only when the procedure
            ' leaves row counting on. With NOCOUNT the value is -1 either way.
            RecordsAffected = command.ExecuteNonQuery()

            Billing_Account_FormBasedPaymentGatewayPropertyUpdate = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function


        '=========================================================================
        '       Billing_Account_FormBasedPaymentGatewaysGet
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewaysGet _
                (ByRef Connection As SqlClient.SqlConnection, _
                 ByVal AccountId_param As Int32, _
                 ByRef dr As IDataReader) As Int32

            ' Lists every gateway for one account and returns them through dr. Each row's gateway
            ' id is the key that the single-gateway, properties and update methods take.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewaysGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            Billing_Account_FormBasedPaymentGatewaysGet = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

        '=========================================================================
        '       Billing_Account_FormBasedPaymentGateway_Update
        '=========================================================================
        Friend Shared Function Billing_Account_FormBasedPaymentGatewayUpdate _
        (ByRef Connection As SqlClient.SqlConnection, _
         ByVal AccountFormBasedPaymentGatewayId_param As Int32, _
         ByVal DisplayName_param As String, _
         ByVal Instructions_param As String, _
         ByVal Enabled_param As Boolean, _
         ByVal AuthorisedCallbackIP_param As String, _
         ByVal TestMode_param As Boolean, _
         ByVal LastModifiedDate_param As Int64, _
         ByRef RecordsAffected As Int32) As Int32

            ' Updates an existing gateway's editable settings. The account id and gateway type id
            ' are not parameters here, so those links can only be set when the gateway is added.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_Account_FormBasedPaymentGatewayUpdate"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountFormBasedPaymentGatewayId", SqlDbType.Int).Value = AccountFormBasedPaymentGatewayId_param
            command.Parameters("@AccountFormBasedPaymentGatewayId").Direction = ParameterDirection.Input

            command.Parameters.Add("@DisplayName", SqlDbType.NVarChar).Value = DisplayName_param
            command.Parameters("@DisplayName").Direction = ParameterDirection.Input

            command.Parameters.Add("@Instructions", SqlDbType.NVarChar).Value = Instructions_param
            command.Parameters("@Instructions").Direction = ParameterDirection.Input

            command.Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
            command.Parameters("@Enabled").Direction = ParameterDirection.Input

            command.Parameters.Add("@AuthorisedCallbackIP", SqlDbType.NVarChar).Value = AuthorisedCallbackIP_param
            command.Parameters("@AuthorisedCallbackIP").Direction = ParameterDirection.Input

            command.Parameters.Add("@TestMode", SqlDbType.Bit).Value = TestMode_param
            command.Parameters("@TestMode").Direction = ParameterDirection.Input

            ' LastModifiedDate uses the same Int64 date encoding as CreationDate in the add method
            ' and passes through unchanged.
            command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = command.ExecuteNonQuery()

            Billing_Account_FormBasedPaymentGatewayUpdate = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

#End Region

        '=========================================================================
        '       Billing_ActiveInvoicesGet - Get_ActiveInvoices
        '=========================================================================
        Friend Shared Function Billing_ActiveInvoiceGet _
                (ByRef Connection As SqlClient.SqlConnection, _
                ByVal AccountId_param As Int32, _
               ByVal StartDate_param As Int64, _
                ByVal EndDate_param As Int64, _
                ByRef dr As IDataReader) As Int32

            ' Returns an account's active invoices within a date range through dr. StartDate and
            ' EndDate are Int64 values in the same encoding as the other dates, and the procedure
            ' decides whether the bounds are inclusive.
            Dim command As New SqlCommand()

            command.Connection = Connection
            command.CommandText = "Billing_ActiveInvoiceGet"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            command.Parameters("@AccountId").Direction = ParameterDirection.Input

            command.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
            command.Parameters("@StartDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
            command.Parameters("@EndDate").Direction = ParameterDirection.Input

            command.Parameters.Add("@return", SqlDbType.Int)
            command.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The buffered reader is handed to the caller, who must close it. The return code
            ' below is read only after this call, when SqlClient has filled it.
            dr = Helm4DB.BufferReader(command.ExecuteReader(CommandBehavior.Default))

            Billing_ActiveInvoiceGet = command.Parameters("@return").Value

            If Not (command Is Nothing) Then
                command.Parameters.Clear()
                command.Dispose()
            End If

        End Function

    End Class
End Namespace
