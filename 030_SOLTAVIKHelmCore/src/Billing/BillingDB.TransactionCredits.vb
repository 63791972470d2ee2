' Wraps SQL Server stored procedures for tax rules, tax settings, transaction credits and the
' links between credits and invoices or orders, with one shared function per procedure in this
' part of BillingDB. Each function builds a SqlCommand of type StoredProcedure on the caller's
' connection, binds its arguments as named parameters plus a ReturnValue parameter, runs it, and
' returns the procedure's RETURN status as its result. Read functions hand rows back through the
' ByRef dr after passing them through Helm4DB.BufferReader. Write functions report the
' ExecuteNonQuery row count through RecordsAffected, and the credit add also returns the new
' credit id through an InputOutput parameter. No function opens or closes the connection, so its
' lifetime and the order of calls across these functions stay with the caller.
#Region "   Imports "

Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports SOLTAVIK.Helm.DataObjects
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Helm.Core.Licensing
Imports SOLTAVIK.Helm.Core.Security
Imports SOLTAVIK.Helm.Core.ReportEngine
Imports SOLTAVIK.Helm.Core.Broker

#End Region

Namespace Billing

    Partial Friend NotInheritable Class BillingDB

#Region "   Internal Methods - Data Methods:TaxRule"

        ''' <summary>
        ''' Every method in this class follows one pattern: build a stored procedure call on the
        ''' caller's Connection, run it, and hand back the procedure's RETURN status as the function
        ''' result. Connection must already be open, or the execute call throws
        ''' InvalidOperationException. The command is never given a SqlTransaction, so the caller
        ''' must not have a local transaction pending on Connection, or the execute call throws as
        ''' well. This method leaves dr open, and the caller owns it and must close it.
        ''' </summary>
        Friend Shared Function Billing_TaxRuleGet( _
                       ByRef Connection As SqlConnection, _
                       ByVal TaxRuleId_param As Int32, _
                       ByRef dr As IDataReader) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ' With CommandType.StoredProcedure, SqlClient sends CommandText as a procedure name
            ' rather than as SQL text, so it must match the database object exactly. The
            ' parameters added below are bound to the procedure's parameters by name, not by
            ' position.
            ms.CommandText = "Billing_TaxRuleGet"
            ms.CommandType = CommandType.StoredProcedure

            ' The id goes to the procedure unchanged, with no range check here. Zero or a negative
            ' id is passed through as is, and the procedure alone decides what an id with no
            ' matching row returns.
            ms.Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
            ms.Parameters("@TaxRuleId").Direction = ParameterDirection.Input

            ' The name of a ReturnValue parameter is not matched against the procedure. This slot
            ' only receives the integer from the procedure's RETURN statement, and a procedure
            ' that ends without an explicit RETURN yields 0.
            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' CommandBehavior.Default means closing dr leaves Connection open for the caller to
            ' reuse or close.
            dr = Helm4DB.BufferReader(ms.ExecuteReader(CommandBehavior.Default))
            ' For a SqlDataReader, ADO.NET fills output and return-value parameters only after
            ' that reader is closed. The value read here therefore depends on Helm4DB.BufferReader
            ' having finished with the reader it was given, so this line must stay after that
            ' call.
            Billing_TaxRuleGet = ms.Parameters("@return").Value

            ' Cleanup is reached only when the execute call returns normally. An exception from
            ' ExecuteReader or ExecuteNonQuery propagates straight to the caller, so no status
            ' code and no dr or RecordsAffected value is produced in that case.
            If Not ms Is Nothing Then
                ' Emptying the collection before Dispose releases the SqlParameter objects from
                ' this command, which is discarded here and never reused.
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' This returns the tax rules for one account and follows the same reader rules as
        ''' Billing_TaxRuleGet: the caller closes dr.
        ''' </summary>
        Friend Shared Function Billing_TaxRulesGet( _
                       ByRef Connection As SqlConnection, _
                       ByVal AccountId_param As Int32, _
                       ByRef dr As IDataReader) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ' AccountId is the only filter sent. Which rules belong to the account, and their row
            ' order, are set entirely by the procedure.
            ms.CommandText = "Billing_TaxRulesGet"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            ms.Parameters("@AccountId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' This follows the same pattern as Billing_TaxRuleGet. The function result is the
            ' RETURN status, not a row count, so callers learn how many rules exist only by
            ' reading dr to its end.
            dr = Helm4DB.BufferReader(ms.ExecuteReader(CommandBehavior.Default))
            Billing_TaxRulesGet = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Sends both an account id and a tax rule id to Billing_TaxRuleUnavailableCountrysGet and
        ''' returns that procedure's rows through dr. As in the other read functions, the caller
        ''' must close dr, and the function result is the procedure's RETURN status.
        ''' </summary>
        Friend Shared Function Billing_TaxRuleUnavailableCountrysGet( _
                       ByRef Connection As SqlConnection, _
                       ByVal AccountId_param As Int32, _
                       ByVal TaxRuleId_param As Int32, _
                       ByRef dr As IDataReader) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TaxRuleUnavailableCountrysGet"
            ms.CommandType = CommandType.StoredProcedure

            ' Both ids are sent as separate named Int parameters. Because binding is by name, the
            ' order of these two Add calls does not matter to the procedure.
            ms.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            ms.Parameters("@AccountId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
            ms.Parameters("@TaxRuleId").Direction = ParameterDirection.Input


            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = Helm4DB.BufferReader(ms.ExecuteReader(CommandBehavior.Default))
            ' This is the same status read as in Billing_TaxRuleGet, and it carries the same
            ' dependency on Helm4DB.BufferReader having finished with the reader.
            Billing_TaxRuleUnavailableCountrysGet = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Apart from the procedure name, which differs by one letter from the function above, this
        ''' function is identical to it. The name must match the database object exactly, so it
        ''' cannot be aligned with its sibling in code alone.
        ''' </summary>
        Friend Shared Function Billing_TaxRuleUnavailableCountysGet( _
                       ByRef Connection As SqlConnection, _
                       ByVal AccountId_param As Int32, _
                       ByVal TaxRuleId_param As Int32, _
                       ByRef dr As IDataReader) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ' The spelling here selects the database procedure. Changing it, or confusing it with
            ' Billing_TaxRuleUnavailableCountrysGet, calls a different procedure or one that does
            ' not exist, which makes ExecuteReader throw SqlException.
            ms.CommandText = "Billing_TaxRuleUnavailableCountysGet"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            ms.Parameters("@AccountId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
            ms.Parameters("@TaxRuleId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' Rows come back through dr, which the caller must close, exactly as in the other read
            ' functions.
            dr = Helm4DB.BufferReader(ms.ExecuteReader(CommandBehavior.Default))
            Billing_TaxRuleUnavailableCountysGet = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Sends every field of one tax rule, keyed by TaxRuleId and AccountId, to
        ''' Billing_TaxRuleUpdate. The function returns the RETURN status, and RecordsAffected
        ''' receives the row count that ExecuteNonQuery reports. The two values are independent, so
        ''' callers check whichever one the procedure's contract relies on.
        ''' </summary>
        Friend Shared Function Billing_TaxRuleUpdate( _
                       ByRef Connection As SqlConnection, _
                       ByVal TaxRuleId_param As Int32, _
                       ByVal AccountId_param As Int32, _
                       ByVal Name_param As String, _
                       ByVal HasTaxCode_param As Byte, _
                       ByVal TaxBandId_param As Int32, _
                       ByVal CountryOrCounty_param As Int32, _
                       ByVal CountryCode_param As String, _
                       ByVal LastModifiedDate_param As Int64, _
                       ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TaxRuleUpdate"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
            ms.Parameters("@TaxRuleId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            ms.Parameters("@AccountId").Direction = ParameterDirection.Input

            ' NVarChar is added with no size, so SqlClient infers the size from the string's
            ' length. A Name_param of Nothing leaves the parameter value null, and SqlClient then
            ' omits the parameter, so the procedure uses its default or fails if it declares none.
            ms.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
            ms.Parameters("@Name").Direction = ParameterDirection.Input

            ' The Byte argument maps onto TinyInt, so every value from 0 to 255 fits without
            ' conversion.
            ms.Parameters.Add("@HasTaxCode", SqlDbType.TinyInt).Value = HasTaxCode_param
            ms.Parameters("@HasTaxCode").Direction = ParameterDirection.Input

            ms.Parameters.Add("@TaxBandId", SqlDbType.Int).Value = TaxBandId_param
            ms.Parameters("@TaxBandId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@CountryOrCounty", SqlDbType.Int).Value = CountryOrCounty_param
            ms.Parameters("@CountryOrCounty").Direction = ParameterDirection.Input

            ' VarChar is a non-Unicode type. Characters in CountryCode_param that the column's
            ' code page cannot represent are replaced when they are stored, unlike the NVarChar
            ' name above.
            ms.Parameters.Add("@CountryCode", SqlDbType.VarChar).Value = CountryCode_param
            ms.Parameters("@CountryCode").Direction = ParameterDirection.Input

            ' The Int64 goes to BigInt unchanged. Whatever comparison the procedure makes against
            ' the stored modification value happens on the server, and its outcome shows up only
            ' in the status or the row count.
            ms.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            ms.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' ExecuteNonQuery returns the number of rows changed by the procedure's insert, update
            ' and delete statements. It returns -1 when the procedure runs with SET NOCOUNT ON, so
            ' 0 and -1 mean different things to a caller.
            RecordsAffected = ms.ExecuteNonQuery()
            ' With ExecuteNonQuery there is no open reader, so the return-value parameter is
            ' already filled when this line runs.
            Billing_TaxRuleUpdate = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

#End Region

#Region "   Internal Methods - Data Methods:TaxSetting"

        ''' <summary>
        ''' Deletes the tax settings for one account through Billing_TaxSettingsDelete. Integer and
        ''' Int32 are the same type in Visual Basic, so this signature matches the Int32 ids used
        ''' elsewhere.
        ''' </summary>
        Friend Shared Function Billing_TaxSettingsDelete( _
                        ByRef Connection As SqlConnection, _
                        ByVal AccountId_param As Integer, _
                        ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TaxSettingsDelete"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            ms.Parameters("@AccountId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A delete that matches nothing does not throw. It reports 0 rows, or -1 under SET
            ' NOCOUNT ON, and the status still comes from the procedure.
            RecordsAffected = ms.ExecuteNonQuery()
            Billing_TaxSettingsDelete = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

#End Region

#Region "   Internal Methods - Data Methods:TransactionCredit"

        ''' <summary>
        ''' Inserts one transaction credit through Billing_TransactionCreditAdd. The credit id the
        ''' procedure writes into its InputOutput parameter is copied back into
        ''' TransactionCreditId_param, so a caller links invoices or orders to the credit only after
        ''' this call has returned its id.
        ''' </summary>
        Friend Shared Function Billing_TransactionCreditAdd( _
                       ByRef Connection As SqlConnection, _
                       ByVal AccountId_param As Int32, _
                       ByVal Description_param As String, _
                       ByVal CreditType_param As Byte, _
                       ByVal CreditCardId_param As Int32, _
                       ByVal IsAuthorised_param As Boolean, _
                       ByVal Value_param As Decimal, _
                       ByVal PaymentRef_param As String, _
                       ByVal IsRefunded_param As Boolean, _
                       ByVal IsCancelled_param As Boolean, _
                       ByVal AuthorisationNumber_param As String, _
                       ByVal PaymentSource_param As String, _
                       ByVal PaymentSourceType_param As Int32, _
                       ByVal PaymentSourceId_param As Int32, _
                       ByVal CreationDate_param As Int64, _
                       ByRef TransactionCreditId_param As Int32, _
                       ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TransactionCreditAdd"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            ms.Parameters("@AccountId").Direction = ParameterDirection.Input

            ' Description is sent as NVarChar with an inferred size, and a value of Nothing is
            ' omitted from the call in the same way as Name in Billing_TaxRuleUpdate.
            ms.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
            ms.Parameters("@Description").Direction = ParameterDirection.Input

            ' CreditType is a Byte sent as TinyInt, so it ranges from 0 to 255. What each value
            ' means is defined outside this file.
            ms.Parameters.Add("@CreditType", SqlDbType.TinyInt).Value = CreditType_param
            ms.Parameters("@CreditType").Direction = ParameterDirection.Input

            ms.Parameters.Add("@CreditCardId", SqlDbType.Int).Value = CreditCardId_param
            ms.Parameters("@CreditCardId").Direction = ParameterDirection.Input

            ' Each Boolean maps to Bit, with True sent as 1 and False as 0. The same mapping
            ' applies to IsRefunded and IsCancelled below.
            ms.Parameters.Add("@IsAuthorised", SqlDbType.Bit).Value = IsAuthorised_param
            ms.Parameters("@IsAuthorised").Direction = ParameterDirection.Input

            ' SQL money keeps four decimal places and a range of about plus or minus 922 trillion.
            ' A Decimal with more precision or magnitude than that cannot be stored exactly, so
            ' Value_param should already fit those limits.
            ms.Parameters.Add("@Value", SqlDbType.[Money]).Value = Value_param
            ms.Parameters("@Value").Direction = ParameterDirection.Input

            ' PaymentRef, AuthorisationNumber and PaymentSource are all non-Unicode VarChar
            ' parameters, sized from their values.
            ms.Parameters.Add("@PaymentRef", SqlDbType.VarChar).Value = PaymentRef_param
            ms.Parameters("@PaymentRef").Direction = ParameterDirection.Input

            ms.Parameters.Add("@IsRefunded", SqlDbType.Bit).Value = IsRefunded_param
            ms.Parameters("@IsRefunded").Direction = ParameterDirection.Input

            ms.Parameters.Add("@IsCancelled", SqlDbType.Bit).Value = IsCancelled_param
            ms.Parameters("@IsCancelled").Direction = ParameterDirection.Input

            ms.Parameters.Add("@AuthorisationNumber", SqlDbType.VarChar).Value = AuthorisationNumber_param
            ms.Parameters("@AuthorisationNumber").Direction = ParameterDirection.Input

            ms.Parameters.Add("@PaymentSource", SqlDbType.VarChar).Value = PaymentSource_param
            ms.Parameters("@PaymentSource").Direction = ParameterDirection.Input

            ms.Parameters.Add("@PaymentSourceType", SqlDbType.Int).Value = PaymentSourceType_param
            ms.Parameters("@PaymentSourceType").Direction = ParameterDirection.Input

            ms.Parameters.Add("@PaymentSourceId", SqlDbType.Int).Value = PaymentSourceId_param
            ms.Parameters("@PaymentSourceId").Direction = ParameterDirection.Input

            ' The Int64 creation value is passed through as BigInt without any conversion here.
            ms.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            ms.Parameters("@CreationDate").Direction = ParameterDirection.Input

            ' InputOutput means the caller's current value is sent as input, and whatever the
            ' procedure assigns comes back. For example, a caller passing 0 whose procedure sets
            ' the output to 57 finds TransactionCreditId_param equal to 57 after the call.
            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.InputOutput

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = ms.ExecuteNonQuery()
            ' The output parameter is filled once ExecuteNonQuery returns. If the procedure leaves
            ' it NULL, its Value is DBNull, and the implicit conversion to Int32 throws
            ' InvalidCastException before the status is read.
            TransactionCreditId_param = ms.Parameters("@TransactionCreditId").Value()
            ' The status is read after the id, so a failed id conversion means the caller receives
            ' neither value.
            Billing_TransactionCreditAdd = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Removes one credit by id. Any invoice or order links for that credit are handled by the
        ''' procedure or by database constraints, not by this code; if the database refuses the
        ''' delete, the error arrives as SqlException.
        ''' </summary>
        Friend Shared Function Billing_TransactionCreditDelete( _
                        ByRef Connection As SqlConnection, _
                        ByVal TransactionCreditId_param As Integer, _
                        ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TransactionCreditDelete"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The row count can include rows that the procedure or its triggers touch beyond the
            ' credit itself, because ExecuteNonQuery totals every affected row the server reports.
            RecordsAffected = ms.ExecuteNonQuery()
            Billing_TransactionCreditDelete = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' This reads one credit by id into dr, with the same reader rules as Billing_TaxRuleGet:
        ''' the caller closes dr.
        ''' </summary>
        Friend Shared Function Billing_TransactionCreditGet( _
                       ByRef Connection As SqlConnection, _
                       ByVal TransactionCreditId_param As Int32, _
                       ByRef dr As IDataReader) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ' A single id is the only filter sent. An unknown id yields whatever the procedure
            ' returns for no match, typically an empty result rather than an exception from this
            ' code.
            ms.CommandText = "Billing_TransactionCreditGet"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The status is read after Helm4DB.BufferReader, which brings the same reader-closing
            ' dependency described in Billing_TaxRuleGet.
            dr = Helm4DB.BufferReader(ms.ExecuteReader(CommandBehavior.Default))
            Billing_TransactionCreditGet = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' This reads all credits for one account into dr, and the caller closes dr. An account
        ''' with no credits yields a reader with no rows, not an error.
        ''' </summary>
        Friend Shared Function Billing_TransactionCreditsGet( _
                       ByRef Connection As SqlConnection, _
                       ByVal AccountId_param As Int32, _
                       ByRef dr As IDataReader) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ' Only the account id is sent. Row order and any filtering, such as leaving out
            ' cancelled credits, are decided by the procedure.
            ms.CommandText = "Billing_TransactionCreditsGet"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            ms.Parameters("@AccountId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A caller that needs both the rows and the status should rely on the status only as
            ' far as that reader dependency allows.
            dr = Helm4DB.BufferReader(ms.ExecuteReader(CommandBehavior.Default))
            Billing_TransactionCreditsGet = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Sends a full set of credit fields for an existing TransactionCreditId. Unlike the add,
        ''' it has no CreationDate and no output id, and sends LastModifiedDate instead. Which
        ''' columns actually change is decided by the procedure.
        ''' </summary>
        Friend Shared Function Billing_TransactionCreditUpdate( _
                       ByRef Connection As SqlConnection, _
                       ByVal TransactionCreditId_param As Int32, _
                       ByVal AccountId_param As Int32, _
                       ByVal Description_param As String, _
                       ByVal CreditType_param As Byte, _
                       ByVal CreditCardId_param As Int32, _
                       ByVal IsAuthorised_param As Boolean, _
                       ByVal Value_param As Decimal, _
                       ByVal PaymentRef_param As String, _
                       ByVal IsRefunded_param As Boolean, _
                       ByVal IsCancelled_param As Boolean, _
                       ByVal AuthorisationNumber_param As String, _
                       ByVal PaymentSource_param As String, _
                       ByVal PaymentSourceType_param As Int32, _
                       ByVal PaymentSourceId_param As Int32, _
                       ByVal LastModifiedDate_param As Int64, _
                       ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TransactionCreditUpdate"
            ms.CommandType = CommandType.StoredProcedure

            ' Here the id is input only, because the row must already exist. The procedure, not
            ' this code, decides what happens when it does not.
            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            ms.Parameters("@AccountId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
            ms.Parameters("@Description").Direction = ParameterDirection.Input

            ms.Parameters.Add("@CreditType", SqlDbType.TinyInt).Value = CreditType_param
            ms.Parameters("@CreditType").Direction = ParameterDirection.Input

            ms.Parameters.Add("@CreditCardId", SqlDbType.Int).Value = CreditCardId_param
            ms.Parameters("@CreditCardId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@IsAuthorised", SqlDbType.Bit).Value = IsAuthorised_param
            ms.Parameters("@IsAuthorised").Direction = ParameterDirection.Input

            ' The same money limits as in the add apply here: four decimal places and a bounded
            ' range.
            ms.Parameters.Add("@Value", SqlDbType.[Money]).Value = Value_param
            ms.Parameters("@Value").Direction = ParameterDirection.Input

            ms.Parameters.Add("@PaymentRef", SqlDbType.VarChar).Value = PaymentRef_param
            ms.Parameters("@PaymentRef").Direction = ParameterDirection.Input

            ms.Parameters.Add("@IsRefunded", SqlDbType.Bit).Value = IsRefunded_param
            ms.Parameters("@IsRefunded").Direction = ParameterDirection.Input

            ms.Parameters.Add("@IsCancelled", SqlDbType.Bit).Value = IsCancelled_param
            ms.Parameters("@IsCancelled").Direction = ParameterDirection.Input

            ms.Parameters.Add("@AuthorisationNumber", SqlDbType.VarChar).Value = AuthorisationNumber_param
            ms.Parameters("@AuthorisationNumber").Direction = ParameterDirection.Input

            ms.Parameters.Add("@PaymentSource", SqlDbType.VarChar).Value = PaymentSource_param
            ms.Parameters("@PaymentSource").Direction = ParameterDirection.Input

            ms.Parameters.Add("@PaymentSourceType", SqlDbType.Int).Value = PaymentSourceType_param
            ms.Parameters("@PaymentSourceType").Direction = ParameterDirection.Input

            ms.Parameters.Add("@PaymentSourceId", SqlDbType.Int).Value = PaymentSourceId_param
            ms.Parameters("@PaymentSourceId").Direction = ParameterDirection.Input

            ' The modification value is sent as BigInt, and its use, whether stored or compared,
            ' rests with the procedure.
            ms.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            ms.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' Callers that need to detect an update that changed no row can check RecordsAffected
            ' for 0, provided the procedure does not set NOCOUNT.
            RecordsAffected = ms.ExecuteNonQuery()
            Billing_TransactionCreditUpdate = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

#End Region

#Region "   Internal Methods - Data Methods:TransactionCredit_Invoice"

        ''' <summary>
        ''' Creates one link between a credit and an invoice. Both ids must refer to rows the
        ''' procedure accepts, so the credit id usually comes from Billing_TransactionCreditAdd.
        ''' </summary>
        Friend Shared Function Billing_TransactionCredit_InvoiceAdd( _
                        ByRef Connection As SqlConnection, _
                        ByVal TransactionCreditId_param As Int32, _
                        ByVal InvoiceId_param As Int32, _
                        ByVal CreationDate_param As Int64, _
                        ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TransactionCredit_InvoiceAdd"
            ms.CommandType = CommandType.StoredProcedure

            ' Both ids are plain inputs. Whether a duplicate pair is rejected depends on the
            ' procedure and table constraints, and an error the procedure raises at severity above
            ' 10 surfaces here as SqlException.
            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            ms.Parameters("@InvoiceId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            ms.Parameters("@CreationDate").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' No output id is returned for the link, so the pair of ids alone identifies it for
            ' Billing_TransactionCredit_InvoiceDelete.
            RecordsAffected = ms.ExecuteNonQuery()
            Billing_TransactionCredit_InvoiceAdd = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Removes the link identified by the credit id and invoice id pair. Neither the credit nor
        ''' the invoice is touched by this call unless the procedure does more.
        ''' </summary>
        Friend Shared Function Billing_TransactionCredit_InvoiceDelete( _
                        ByRef Connection As SqlConnection, _
                        ByVal TransactionCreditId_param As Integer, _
                        ByVal InvoiceId_param As Integer, _
                        ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TransactionCredit_InvoiceDelete"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@InvoiceId", SqlDbType.Int).Value = InvoiceId_param
            ms.Parameters("@InvoiceId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' A pair with no existing link reports 0 affected rows rather than throwing, unless
            ' the procedure raises an error itself.
            RecordsAffected = ms.ExecuteNonQuery()
            Billing_TransactionCredit_InvoiceDelete = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' This lists the invoice links for one credit in dr. The caller closes dr.
        ''' </summary>
        Friend Shared Function Billing_TransactionCredit_InvoicesGet( _
                       ByRef Connection As SqlConnection, _
                       ByVal TransactionCreditId_param As Int32, _
                       ByRef dr As IDataReader) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ' Lists the invoice links for one credit, the reverse direction of
            ' Billing_TransactionCredit_InvoiceAdd.
            ms.CommandText = "Billing_TransactionCredit_InvoicesGet"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The buffered reader is handed to the caller, and the status is read after it.
            dr = Helm4DB.BufferReader(ms.ExecuteReader(CommandBehavior.Default))
            Billing_TransactionCredit_InvoicesGet = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

#End Region

#Region "   Internal Methods - Data Methods:TransactionCredit_Order"

        ''' <summary>
        ''' Mirrors Billing_TransactionCredit_InvoiceAdd for orders. It takes the same credit id and
        ''' creation value, with an order id in place of the invoice id.
        ''' </summary>
        Friend Shared Function Billing_TransactionCredit_OrderAdd( _
                        ByRef Connection As SqlConnection, _
                        ByVal TransactionCreditId_param As Int32, _
                        ByVal OrderId_param As Int32, _
                        ByVal CreationDate_param As Int64, _
                        ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TransactionCredit_OrderAdd"
            ms.CommandType = CommandType.StoredProcedure

            ' The credit id is input only, so it must already exist, as it does after a successful
            ' Billing_TransactionCreditAdd.
            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            ms.Parameters("@OrderId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            ms.Parameters("@CreationDate").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' Duplicate or invalid pairs are left to the procedure and the database, as with
            ' invoice links.
            RecordsAffected = ms.ExecuteNonQuery()
            Billing_TransactionCredit_OrderAdd = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Removes one credit-to-order link by its id pair, mirroring
        ''' Billing_TransactionCredit_InvoiceDelete.
        ''' </summary>
        Friend Shared Function Billing_TransactionCredit_OrderDelete( _
                        ByRef Connection As SqlConnection, _
                        ByVal TransactionCreditId_param As Integer, _
                        ByVal OrderId_param As Integer, _
                        ByRef RecordsAffected As Int32) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TransactionCredit_OrderDelete"
            ms.CommandType = CommandType.StoredProcedure

            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@OrderId", SqlDbType.Int).Value = OrderId_param
            ms.Parameters("@OrderId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The row count reflects only what the procedure deleted. A missing link shows up as
            ' 0, not as an error.
            RecordsAffected = ms.ExecuteNonQuery()
            Billing_TransactionCredit_OrderDelete = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Lists the order links for one credit and returns them through dr, which the caller must
        ''' close, as in the other read functions.
        ''' </summary>
        Friend Shared Function Billing_TransactionCredit_OrdersGet( _
                       ByRef Connection As SqlConnection, _
                       ByVal TransactionCreditId_param As Int32, _
                       ByRef dr As IDataReader) As Int32
            '************ Local Variables *****************************************
            Dim ms As New SqlCommand
            '************ Code Section ********************************************
            ms.Connection = Connection
            ms.CommandText = "Billing_TransactionCredit_OrdersGet"
            ms.CommandType = CommandType.StoredProcedure

            ' The credit id is the only filter. A credit with no order links yields whatever the
            ' procedure returns for no rows.
            ms.Parameters.Add("@TransactionCreditId", SqlDbType.Int).Value = TransactionCreditId_param
            ms.Parameters("@TransactionCreditId").Direction = ParameterDirection.Input

            ms.Parameters.Add("@return", SqlDbType.Int)
            ms.Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The reader goes through Helm4DB.BufferReader before it is handed out, the same as in
            ' every read function here.
            dr = Helm4DB.BufferReader(ms.ExecuteReader(CommandBehavior.Default))
            ' The status read depends on Helm4DB.BufferReader having finished with the reader, as
            ' described in Billing_TaxRuleGet.
            Billing_TransactionCredit_OrdersGet = ms.Parameters("@return").Value

            If Not ms Is Nothing Then
                ms.Parameters.Clear()
                ms.Dispose()
            End If

        End Function

#End Region

    End Class

End Namespace
