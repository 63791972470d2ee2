' Provides the shared data-access routines for transaction credits: creating, loading, saving and
' deleting them, and adding, removing and listing the invoices and orders linked to a credit.
' Every database method follows the same sequence. It reads the connection string from
' BillingData, opens a new SqlConnection, calls one BillingDB stored-procedure wrapper and treats
' a return code of 0 as success. It then fills a Result with the status and a procedure name, and
' in a Finally block releases the reader and the connection. Date columns travel to and from the
' database as Int64 tick counts and are rebuilt as UTC DateTime values. Collections passed in by
' reference are appended to rather than replaced.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics.Log
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Core.Billing.Data

Namespace Billing
    ''' <summary>
    ''' Holds no instance state: every member is Shared, and each call opens and releases its own
    ''' connection, so no connection or reader is shared between calls.
    ''' </summary>
    Friend NotInheritable Class TransactionCreditEngine

#Region "Constants"

        ''' <summary>
        ''' Name of this class for logging purposes only.
        ''' </summary>
        Private Const ClassName As String = "TransactionCreditEngine"

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Shared constructor.
        ''' </summary>
        Shared Sub New()
            ' The shared constructor runs once, before the first use of any member of this class,
            ' so this message is logged once per application domain and not once per call.
            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region


#Region "Public Shared Methods"

#Region "Create"

        ''' <summary>
        ''' Create a Transaction Credit for an account.
        ''' </summary>
        ''' <param name="AccountRef">The account that this credit will apply to.</param>
        ''' <param name="Description">The description for the transaction.</param>
        ''' <param name="CreditType">The credit type for the credit.</param>
        ''' <param name="CreditCardId">The credit card identifier associated with this transaction credit.</param>
        ''' <param name="IsAuthorised">Whether or not the transaction has been authorised.</param>
        ''' <param name="Value">The value of this credit.</param>
        ''' <param name="PaymentRef">The payment reference associated with this transaction credit.</param>
        ''' <param name="IsRefunded">Whether or not the credit has been refunded.</param>
        ''' <param name="IsCancelled">Whether or not the credit has been cancelled.</param>
        ''' <param name="AuthorisationNumber">The authorisation number associated with this transaction credit.</param>
        ''' <param name="PaymentSource">The payment source.</param>
        ''' <param name="PaymentSourceType">The payment source type.</param>
        ''' <param name="PaymentSourceId">The payment source identifier.</param>
        ''' <param name="TransactionCreditRef">Stores a reference to the Transaction Credit just created.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function Create(ByRef AccountRef As Account, Description As String, CreditType As CreditTypeEnum, CreditCardId As Int32, IsAuthorised As Boolean, Value As Decimal, PaymentRef As String, IsRefunded As Boolean, IsCancelled As Boolean, AuthorisationNumber As String, PaymentSource As String, PaymentSourceType As Enumerators.TransactionCreditPaymentSourceType, PaymentSourceId As Int32, ByRef TransactionCreditRef As Helm.Core.Billing.TransactionCredit) As Result
            ' Stays Nothing until either the object's Save returns a Result or the catch block
            ' builds one, so every path that reaches the Return has assigned it.
            Dim ReturnValue As Result = Nothing
            ' Read once so that the creation date and the last-modified date passed to the
            ' constructor below are identical, down to the tick.
            Dim DateTimeNow As DateTime = DateTime.UtcNow

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Transaction Credit.")

            Try
                ' The identifier is passed as -1 because the row does not yet exist. The real
                ' identifier comes from the database insert. TransactionCreditRef is assigned
                ' before Save runs, so the caller holds the new object even when the save fails or
                ' throws.
                TransactionCreditRef = New Helm.Core.Billing.TransactionCredit(-1, AccountRef.AccountId, Description, CreditType, CreditCardId, IsAuthorised, Value, PaymentRef, IsRefunded, IsCancelled, AuthorisationNumber, PaymentSource, PaymentSourceType, PaymentSourceId, DateTimeNow, DateTimeNow)
                ' Persistence goes through the object's own Save method, and its Result is
                ' returned unchanged to the caller. This method adds only logging and exception
                ' handling around it.
                ReturnValue = TransactionCreditRef.Save()
                ' Only the status decides which message is logged. The Result itself passes
                ' through untouched in both branches.
                If ReturnValue.Status = Helm.Response.ResponseStatus.Success Then
                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Transaction Credit Id {0} for Account Id {1}.", TransactionCreditRef.TransactionCreditId, TransactionCreditRef.AccountId))
                Else
                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Transaction Credit for Account Id {0}.", AccountRef.AccountId))
                End If
            Catch ex As Exception
                ' Unlike the other methods in this class, which catch only SqlException, this
                ' handler catches every exception type. Any failure during construction or saving
                ' is therefore turned into a SystemError Result instead of propagating to the
                ' caller.
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Transaction Credit.", ex.Message))

                ReturnValue = New Result()
                ReturnValue.SetResponse(ResponseStatus.SystemError, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' Stores the stack trace, not the message, in AdvancedErrors. The message appears
                ' only in the log entry written above.
                ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Transaction Credit: {0}.", ex.StackTrace)
            End Try

            ' The caller must check the Result status before trusting TransactionCreditRef,
            ' because the object is assigned even when saving it failed.
            Return ReturnValue
        End Function

#End Region

#Region "Get Transaction Credit"

        ''' <summary>
        ''' Retrieves an existing transaction credit from the database.
        ''' </summary>
        ''' <param name="TransactionCreditId">The transaction credit being retrieved.</param>
        ''' <param name="TransactionCreditRef">The object which will house the transaction credit data.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function GetTransactionCredit(TransactionCreditId As Int32, ByRef TransactionCreditRef As Helm.Core.Billing.TransactionCredit) As Result
            ' Starts as a new Result with no response set. If the stored procedure returns a
            ' non-zero code, no response is ever set, and the caller receives the Result in
            ' whatever state its constructor leaves it.
            Dim ReturnValue As New Result()
            Dim Reader As IDataReader = Nothing
            Dim sqlConn As New SqlClient.SqlConnection()
            Dim ReturnCode As Integer

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredit", "Attempting to retrieve a Transaction Credit from the database.")

            ' Open the connection.
            sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                ' Opening inside the Try means a SqlException raised by Open is handled by the
                ' same catch block as a failure in the stored procedure.
                sqlConn.Open()

                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredit", String.Format("Executing stored procedure Billing_TransactionCreditGet with parameters (@TransactionCreditId: {0}).", TransactionCreditId))

                ' Reader is Nothing before this call and is read straight afterwards, so the
                ' wrapper must hand back the reader through its last, by-reference argument.
                ReturnCode = BillingDB.Billing_TransactionCreditGet(sqlConn, TransactionCreditId, Reader)

                ' Process the records...
                If ReturnCode = 0 Then

                    Dim ReturnedTransactionCreditId As Int32
                    Dim AccountId As Int32
                    Dim Description As String
                    Dim CreditType As Byte
                    Dim CreditCardId As Int32
                    Dim IsAuthorised As Boolean
                    Dim Value As Decimal
                    Dim PaymentRef As String
                    Dim IsRefunded As Boolean
                    Dim IsCancelled As Boolean
                    Dim AuthorisationNumber As String
                    Dim PaymentSource As String
                    Dim PaymentSourceType As Byte
                    Dim PaymentSourceId As Int32
                    Dim CreationDate As DateTime
                    Dim LastModifiedDate As DateTime

                    ' Only the first row is read. If the procedure returns no rows,
                    ' TransactionCreditRef keeps whatever value the caller passed in, and the
                    ' method still reports Success, so an empty result cannot be told apart from a
                    ' found row by status alone.
                    If Reader.Read Then
                        ' The CInt, CStr, CBool and CDec conversions throw InvalidCastException if
                        ' a column holds DBNull. That exception is not a SqlException, so it
                        ' passes out to the caller after the Finally block has released the reader
                        ' and the connection.
                        ReturnedTransactionCreditId = CInt(Reader.Item("TransactionCreditId"))
                        AccountId = CInt(Reader.Item("AccountId"))
                        Description = CStr(Reader.Item("Description"))
                        CreditType = CByte(Reader.Item("CreditType"))
                        CreditCardId = CInt(Reader.Item("CreditCardId"))
                        IsAuthorised = CBool(Reader.Item("IsAuthorised"))
                        Value = CDec(Reader.Item("Value"))
                        PaymentRef = CStr(Reader.Item("PaymentRef"))
                        IsRefunded = CBool(Reader.Item("IsRefunded"))
                        IsCancelled = CBool(Reader.Item("IsCancelled"))
                        AuthorisationNumber = CStr(Reader.Item("AuthorisationNumber"))
                        PaymentSource = CStr(Reader.Item("PaymentSource"))
                        PaymentSourceType = CByte(Reader.Item("PaymentSourceType"))
                        PaymentSourceId = CInt(Reader.Item("PaymentSourceId"))
                        ' The column holds a tick count, the number of 100-nanosecond intervals
                        ' since 0001-01-01. For example, 10,000,000 ticks rebuilds as one second
                        ' past midnight on that date. DateTimeKind.Utc marks the value as UTC to
                        ' match the UtcNow values that were saved.
                        CreationDate = New DateTime(CLng(Reader.Item("CreationDate")), DateTimeKind.Utc)
                        LastModifiedDate = New DateTime(CLng(Reader.Item("LastModifiedDate")), DateTimeKind.Utc)

                        ' CType from Byte to each enum does no range check. A stored byte that has
                        ' no named enum member still produces an enum value holding that number.
                        TransactionCreditRef = New Helm.Core.Billing.TransactionCredit(ReturnedTransactionCreditId, AccountId, Description, CType(CreditType, CreditTypeEnum), CreditCardId, IsAuthorised, Value, PaymentRef, IsRefunded, IsCancelled, AuthorisationNumber, PaymentSource, CType(PaymentSourceType, TransactionCreditPaymentSourceType), PaymentSourceId, CreationDate, LastModifiedDate)
                    End If

                    ' The reader is closed before the success response is set. The Finally block
                    ' still disposes it, which also covers the paths where an exception skipped
                    ' this line.
                    Reader.Close()

                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredit", "The stored procedure Billing_TransactionCreditGet executed successfully.")
                    ' The numbers passed to SetResponse follow one pattern throughout this class:
                    ' 2 with Success, 3 with a SystemError from a SqlException, and 1 only in the
                    ' general catch in Create.
                    ReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditGet")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredit", "The stored procedure Billing_TransactionCreditGet failed with the following exceptions...")
                ' A SqlException from Open, from the stored procedure or from reading rows lands
                ' here. Each entry in ex.Errors is logged separately, so a batch raising several
                ' SQL errors produces one log line per error.
                ReturnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditGet")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' The identifier that was asked for is included alongside the stack trace, so the
                ' failing lookup can be identified from AdvancedErrors alone.
                ReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Transaction Credit Id: {0}: {1}", TransactionCreditId, ex.StackTrace)
            Finally
                ' Reader is still Nothing if Open or the stored procedure call failed before
                ' assigning it, so the check prevents a NullReferenceException inside Finally.
                If Reader IsNot Nothing Then
                    Reader.Dispose()
                End If

                ' Close and Dispose run only when the connection reached the Open state. If Open
                ' itself threw, neither is called on this connection object.
                If sqlConn.State = ConnectionState.Open Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

#End Region

#Region "Get Transaction Credits"

        ''' <summary>
        ''' Retrieves Transaction Credits.
        ''' </summary>
        ''' <param name="AccountRef">The Account Ref.</param>
        ''' <param name="TransactionCreditsRef">The Transaction Credit object which will now store the current object data.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function GetTransactionCredits(ByRef AccountRef As Account, ByRef TransactionCreditsRef As Helm.Core.Billing.TransactionCreditCollection) As Result
            ' Rows are added to the collection the caller supplies. That collection must not be
            ' Nothing, because Add is called on it without a check, unlike GetOrders, which
            ' creates one. Calling this method twice with the same collection adds every credit
            ' twice.
            Dim ReturnValue As New Result()
            Dim Reader As IDataReader = Nothing
            Dim sqlConn As New SqlClient.SqlConnection()
            Dim ReturnCode As Integer

            ' These locals are declared once, outside the loop, and overwritten for each row. Each
            ' row still produces its own TransactionCredit, so no object is shared between entries
            ' in the collection.
            Dim TransactionCreditId As Int32
            Dim AccountId As Int32
            Dim Description As String
            Dim CreditType As Byte
            Dim CreditCardId As Int32
            Dim IsAuthorised As Boolean
            Dim Value As Decimal
            Dim PaymentRef As String
            Dim IsRefunded As Boolean
            Dim IsCancelled As Boolean
            Dim AuthorisationNumber As String
            Dim PaymentSource As String
            Dim PaymentSourceType As Byte
            Dim PaymentSourceId As Int32
            Dim CreationDate As DateTime
            Dim LastModifiedDate As DateTime

            Dim TransactionCreditRef As TransactionCredit = Nothing

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredits", "Attempting to retrieve Transaction Credits from the database.")

            ' Open the connection.
            sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                sqlConn.Open()

                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredits", String.Format("Executing stored procedure Billing_TransactionCreditsGet with parameters (@AccountId: {0}).", AccountRef.AccountId))

                ' The account's identifier is the only filter sent to the procedure. AccountRef is
                ' passed ByRef but is never reassigned in this method.
                ReturnCode = BillingDB.Billing_TransactionCreditsGet(sqlConn, AccountRef.AccountId, Reader)

                ' Process the record...
                If ReturnCode = 0 Then


                    ' Reads until the reader reports no more rows. An account with no credits
                    ' leaves the collection unchanged and still results in Success.
                    Do While Reader.Read
                        TransactionCreditId = CInt(Reader.Item("TransactionCreditId"))
                        AccountId = CInt(Reader.Item("AccountId"))
                        Description = CStr(Reader.Item("Description"))
                        CreditType = CByte(Reader.Item("CreditType"))
                        CreditCardId = CInt(Reader.Item("CreditCardId"))
                        IsAuthorised = CBool(Reader.Item("IsAuthorised"))
                        Value = CDec(Reader.Item("Value"))
                        PaymentRef = CStr(Reader.Item("PaymentRef"))
                        IsRefunded = CBool(Reader.Item("IsRefunded"))
                        IsCancelled = CBool(Reader.Item("IsCancelled"))
                        AuthorisationNumber = CStr(Reader.Item("AuthorisationNumber"))
                        PaymentSource = CStr(Reader.Item("PaymentSource"))
                        PaymentSourceType = CByte(Reader.Item("PaymentSourceType"))
                        PaymentSourceId = CInt(Reader.Item("PaymentSourceId"))
                        CreationDate = New DateTime(CLng(Reader.Item("CreationDate")), DateTimeKind.Utc)
                        LastModifiedDate = New DateTime(CLng(Reader.Item("LastModifiedDate")), DateTimeKind.Utc)

                        ' Column handling matches GetTransactionCredit: the two dates are rebuilt
                        ' from UTC ticks, and both byte columns are cast to their enums without a
                        ' range check.
                        TransactionCreditRef = New Helm.Core.Billing.TransactionCredit(TransactionCreditId, AccountId, Description, CType(CreditType, CreditTypeEnum), CreditCardId, IsAuthorised, Value, PaymentRef, IsRefunded, IsCancelled, AuthorisationNumber, PaymentSource, CType(PaymentSourceType, TransactionCreditPaymentSourceType), PaymentSourceId, CreationDate, LastModifiedDate)
                        ' If a conversion fails partway through, the credits from earlier rows
                        ' stay in the caller's collection, because rows are added one at a time.
                        TransactionCreditsRef.Add(TransactionCreditRef)
                    Loop

                    ' Closed inside the success branch. The Finally block disposes the reader on
                    ' every path, including paths where this line was skipped.
                    Reader.Close()

                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredits", "The stored procedure Billing_TransactionCreditsGet executed successfully.")
                    ReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditsGet")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredits", "The stored procedure Billing_TransactionCreditsGet failed with the following exceptions...")
                ReturnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditsGet")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionCredits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' Unlike the single-item lookup, the account identifier, not a credit identifier,
                ' is written into AdvancedErrors together with the stack trace.
                ReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Transaction Credit's for Account Id: {0}: {1}", AccountRef.AccountId, ex.StackTrace)
            Finally
                If Reader IsNot Nothing Then
                    Reader.Dispose()
                End If

                If sqlConn.State = ConnectionState.Open Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

#End Region

#Region "Save"

        ''' <summary>
        ''' Inserts or updates credit data.
        ''' </summary>
        ''' <param name="TransactionCreditRef">The Transaction Credit being saved.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function Save(ByRef TransactionCreditRef As TransactionCredit) As Result
            ' Chooses between insert and update from the object's flags. IsNew leads to an insert.
            ' Otherwise an update runs only when IsDirty is set. A credit that is neither new nor
            ' dirty is not sent to the database at all. On success both flags are cleared, so an
            ' immediate second Save does nothing.
            Dim returnValue As New Result()
            Dim sqlConn As New SqlClient.SqlConnection()
            Dim sbParams As New StringBuilder()
            Dim outTransactionCreditId As Int32
            Dim returnCode As Int32

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Transaction Credit data to the database.")

            ' Perform the INSERT...
            If TransactionCreditRef.IsNew Then
                ' The connection string is assigned separately in each branch. On the path that
                ' skips the database, the connection object is created but never configured or
                ' opened.
                sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

                Try
                    ' Build up the param string here in case of exception.
                    sbParams.AppendFormat("(@AccountId: {0}, @Description: {1}, ", TransactionCreditRef.AccountId, TransactionCreditRef.Description)
                    ' AppendFormat writes the CreditType enum by its member name, whereas the
                    ' stored procedure call below receives CByte of the same value, so the log and
                    ' the database show different forms of it.
                    sbParams.AppendFormat("@CreditType: {0}, @CreditCardId: {1}, ", TransactionCreditRef.CreditType, TransactionCreditRef.CreditCardId)
                    sbParams.AppendFormat("@IsAuthorised: {0}, @Value: {1}, ", TransactionCreditRef.IsAuthorised, TransactionCreditRef.Value)
                    sbParams.AppendFormat("@PaymentRef: {0}, @IsRefunded: {1}, ", TransactionCreditRef.PaymentRef, TransactionCreditRef.IsRefunded)
                    sbParams.AppendFormat("@IsCancelled: {0}, @AuthorisationNumber: {1}, ", TransactionCreditRef.IsCancelled, TransactionCreditRef.AuthorisationNumber)
                    sbParams.AppendFormat("@PaymentSource: {0}, @PaymentSourceType: {1}, ", TransactionCreditRef.PaymentSource, TransactionCreditRef.PaymentSourceType)
                    ' Only CreationDateUTC is logged and sent on insert. LastModifiedDateUTC is
                    ' not passed to the add procedure.
                    sbParams.AppendFormat("@PaymentSourceId: {0}, @CreationDate: {1})", TransactionCreditRef.PaymentSourceId, TransactionCreditRef.CreationDateUTC.Ticks)

                    sqlConn.Open()
                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TransactionCreditAdd with parameters {0}.", sbParams.ToString()))
                    ' outTransactionCreditId receives the identifier of the inserted row through
                    ' the wrapper's out-style argument. It stays 0, its default, if the procedure
                    ' does not set it. CByte on the two enums is required because Option Strict
                    ' forbids implicit narrowing.
                    returnCode = BillingDB.Billing_TransactionCreditAdd(sqlConn, TransactionCreditRef.AccountId, TransactionCreditRef.Description, CByte(TransactionCreditRef.CreditType), TransactionCreditRef.CreditCardId, TransactionCreditRef.IsAuthorised, TransactionCreditRef.Value, TransactionCreditRef.PaymentRef, TransactionCreditRef.IsRefunded, TransactionCreditRef.IsCancelled, TransactionCreditRef.AuthorisationNumber, TransactionCreditRef.PaymentSource, CByte(TransactionCreditRef.PaymentSourceType), TransactionCreditRef.PaymentSourceId, TransactionCreditRef.CreationDateUTC.Ticks, outTransactionCreditId, Nothing)

                    ' A non-zero return code leaves the Result without a response and leaves IsNew
                    ' set. A later Save therefore tries the insert again rather than an update.
                    If returnCode = 0 Then
                        Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TransactionCreditAdd executed successfully.")
                        returnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditAdd")
                        ' The new identifier is reported to the caller through the Result's
                        ' integer value. This method does not write it back into
                        ' TransactionCreditRef.
                        returnValue.SetInteger(outTransactionCreditId)
                        ' Both flags are cleared only after a confirmed insert. The next Save then
                        ' takes the update branch, and only if something marks the object dirty
                        ' again.
                        TransactionCreditRef.IsNew = False
                        TransactionCreditRef.IsDirty = False
                    End If

                Catch ex As SqlClient.SqlException
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TransactionCreditAdd failed with the following exceptions...")
                    returnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditAdd")
                    For Each sqlError As SqlClient.SqlError In ex.Errors
                        [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next

                    returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to add a Transaction Credit: {0}", ex.StackTrace)
                Finally
                    If sqlConn.State = ConnectionState.Open Then
                        sqlConn.Close()
                        sqlConn.Dispose()
                    End If
                End Try

            Else ' Perform an UPDATE if Dirty...
                ' With IsNew False and IsDirty False, neither branch runs, and the method returns
                ' the freshly constructed Result with no response set.
                If TransactionCreditRef.IsDirty Then
                    ' The connection string is assigned here rather than before the If, so a clean
                    ' object costs no configuration lookup.
                    sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

                    Try
                        ' Build up the param string here in case of exception.
                        sbParams.AppendFormat("(@TransactionCreditId: {0}, @AccountId: {1}, ", TransactionCreditRef.TransactionCreditId, TransactionCreditRef.AccountId)
                        sbParams.AppendFormat("@Description: {0}, @CreditType: {1}, ", TransactionCreditRef.Description, TransactionCreditRef.CreditType)
                        sbParams.AppendFormat("@CreditCardId: {0}, @IsAuthorised: {1}, ", TransactionCreditRef.CreditCardId, TransactionCreditRef.IsAuthorised)
                        ' The label in this log line reads Payment, but the value logged is
                        ' PaymentRef.
                        sbParams.AppendFormat("@Value: {0}, @Payment: {1}, ", TransactionCreditRef.Value, TransactionCreditRef.PaymentRef)
                        sbParams.AppendFormat("@IsRefunded: {0}, @IsCancelled: {1}, ", TransactionCreditRef.IsRefunded, TransactionCreditRef.IsCancelled)
                        sbParams.AppendFormat("@AuthorisationNumber: {0}, @PaymentSource: {1}, ", TransactionCreditRef.AuthorisationNumber, TransactionCreditRef.PaymentSource)
                        sbParams.AppendFormat("@PaymentSourceType: {0}, @PaymentSourceId: {1}, ", TransactionCreditRef.PaymentSourceType, TransactionCreditRef.PaymentSourceId)
                        ' On update, LastModifiedDateUTC is the only date sent. The creation date
                        ' is not passed, so the update procedure cannot change it through this
                        ' call.
                        sbParams.AppendFormat("@LastModifiedDate: {0})", TransactionCreditRef.LastModifiedDateUTC.Ticks)

                        sqlConn.Open()
                        Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TransactionCreditUpdate with parameters {0}.", sbParams.ToString()))
                        ' The identifier is passed first and selects the row to change. Every
                        ' other field is sent in full, not only the fields that changed.
                        returnCode = BillingDB.Billing_TransactionCreditUpdate(sqlConn, TransactionCreditRef.TransactionCreditId, TransactionCreditRef.AccountId, TransactionCreditRef.Description, CByte(TransactionCreditRef.CreditType), TransactionCreditRef.CreditCardId, TransactionCreditRef.IsAuthorised, TransactionCreditRef.Value, TransactionCreditRef.PaymentRef, TransactionCreditRef.IsRefunded, TransactionCreditRef.IsCancelled, TransactionCreditRef.AuthorisationNumber, TransactionCreditRef.PaymentSource, CByte(TransactionCreditRef.PaymentSourceType), TransactionCreditRef.PaymentSourceId, TransactionCreditRef.LastModifiedDateUTC.Ticks, Nothing)

                        If returnCode = 0 Then
                            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TransactionCreditUpdate executed successfully.")
                            returnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditUpdate")
                            ' The existing identifier is placed in the Result, so callers read the
                            ' identifier the same way after an insert or an update.
                            returnValue.SetInteger(TransactionCreditRef.TransactionCreditId)
                            TransactionCreditRef.IsNew = False
                            TransactionCreditRef.IsDirty = False
                        End If

                    Catch ex As SqlClient.SqlException
                        [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TransactionCreditUpdate failed with the following exceptions...")
                        returnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditUpdate")
                        For Each sqlError As SqlClient.SqlError In ex.Errors
                            [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                        Next

                        returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to update a Transaction Credit: {0}", ex.StackTrace)
                    Finally
                        ' This Finally belongs to the update branch only. The insert branch has
                        ' its own, so each path closes exactly the connection it opened.
                        If sqlConn.State = ConnectionState.Open Then
                            sqlConn.Close()
                            sqlConn.Dispose()
                        End If
                    End Try

                End If
            End If

            ' When neither branch ran, or a call returned a non-zero code, the Result has no
            ' response set by this method.
            Return returnValue
        End Function

#End Region


#Region "Delete"

        ''' <summary>
        ''' Delete a transaction credit from the database.
        ''' </summary>
        ''' <param name="TransactionCreditRef">The Transaction Credit being deleted.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function Delete(ByRef TransactionCreditRef As TransactionCredit) As Result
            ' Deletes by identifier alone. The other fields of TransactionCreditRef are not used,
            ' and neither its flags nor the reference itself are changed, so the caller's object
            ' is left as it was after the row is removed.
            Dim returnValue As New Result()
            Dim sqlConn As New SqlClient.SqlConnection()
            Dim returnCode As Int32

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Transaction Credit from the database.")

            sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                sqlConn.Open()

                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_TransactionCreditDelete with parameters (@TransactionCreditId: {0}).", TransactionCreditRef.TransactionCreditId))

                ' Only the return code is used to decide success, so the procedure's own handling
                ' of a missing identifier decides whether a nonexistent credit counts as deleted.
                returnCode = BillingDB.Billing_TransactionCreditDelete(sqlConn, TransactionCreditRef.TransactionCreditId, Nothing)

                ' Process the record...
                If returnCode = 0 Then
                    ' Success is reported only for a return code of 0. Any other code leaves the
                    ' Result without a response.
                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TransactionCreditDelete executed successfully.")
                    returnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditDelete")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TransactionCreditDelete failed with the following exceptions...")
                returnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCreditDelete")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Transaction Credit: {0}", ex.StackTrace)
            Finally
                ' Disposal follows the same rule as elsewhere in this class: it happens only if
                ' the connection actually opened.
                If sqlConn.State = ConnectionState.Open Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If
            End Try

            Return returnValue
        End Function

#End Region

#Region "Delete Transaction Credit Invoice"

        ''' <summary>
        ''' Removes a TransactionCredit Invoice from the database.
        ''' </summary>
        ''' <param name="TransactionCreditRef">The TransactionCredit to remove.</param>
        ''' <param name="InvoiceRef">The Invoice to remove.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function DeleteTransactionCreditInvoice(ByRef TransactionCreditRef As TransactionCredit, ByRef InvoiceRef As Invoice) As Result
            ' Removes the link between one credit and one invoice, identified by the pair of
            ' identifiers. Neither object is deleted or modified; only the two identifiers are
            ' read from them.
            Dim ReturnValue As New Result()
            Dim SqlConnection As New SqlClient.SqlConnection()
            Dim sbLogParams As New StringBuilder
            Dim ReturnCode As Int32

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditInvoice", "Attempting to delete Transaction Credit Invoice data from the database.")
            SqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                ' Built before Open so the log line can be formed without touching the database.
                ' The string starts with an opening bracket and ends with a trailing comma and
                ' space.
                sbLogParams.AppendFormat("(@TransactionCreditId: {0}, @InvoiceId: {1}, ", TransactionCreditRef.TransactionCreditId, InvoiceRef.InvoiceId)

                SqlConnection.Open()
                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditInvoice", String.Format("Executing stored procedure Billing_TransactionCredit_InvoiceDelete with parameters {0}.", sbLogParams.ToString()))
                ' The pair of identifiers is the whole key of the link. Invoice and credit objects
                ' that carry the same identifiers select the same link, whatever their other
                ' fields hold.
                ReturnCode = BillingDB.Billing_TransactionCredit_InvoiceDelete(SqlConnection, TransactionCreditRef.TransactionCreditId, InvoiceRef.InvoiceId, Nothing)

                If ReturnCode = 0 Then
                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditInvoice", "The stored procedure Billing_TransactionCredit_InvoiceDelete executed successfully.")
                    ReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_InvoiceDelete")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditInvoice", "The stored procedure Billing_TransactionCredit_InvoiceDelete failed with the following exceptions...")
                ReturnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_InvoiceDelete")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditInvoice", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' Unlike the loaders, this handler records both the exception message and the
                ' stack trace in AdvancedErrors.
                ReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Transaction Credit Invoice: {0}:- {1}", ex.Message, ex.StackTrace)
            Finally
                If SqlConnection.State = ConnectionState.Open Then
                    SqlConnection.Close()
                    SqlConnection.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

#End Region

#Region "Delete Transaction Credit Order"

        ''' <summary>
        ''' Removes a TransactionCredit Order from the database.
        ''' </summary>
        ''' <param name="TransactionCreditRef">The TransactionCredit.</param>
        ''' <param name="OrderRef">The Order to remove.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function DeleteTransactionCreditOrder(ByRef TransactionCreditRef As TransactionCredit, ByRef OrderRef As Order) As Result
            ' Mirrors DeleteTransactionCreditInvoice, with an order in place of the invoice: only
            ' the credit and order identifiers are read, and both objects are left unchanged.
            Dim ReturnValue As New Result()
            Dim SqlConnection As New SqlClient.SqlConnection()
            Dim sbLogParams As New StringBuilder
            Dim ReturnCode As Int32

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditOrder", "Attempting to delete Transaction Credit Order data from the database.")
            SqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                sbLogParams.AppendFormat("(@TransactionCreditId: {0}, @OrderId: {1}, ", TransactionCreditRef.TransactionCreditId, OrderRef.OrderId)
                SqlConnection.Open()
                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditOrder", String.Format("Executing stored procedure Billing_TransactionCredit_OrderDelete with parameters {0}.", sbLogParams.ToString()))
                ' A return code of 0 is the only success signal. Any other code leaves the Result
                ' with no response.
                ReturnCode = BillingDB.Billing_TransactionCredit_OrderDelete(SqlConnection, TransactionCreditRef.TransactionCreditId, OrderRef.OrderId, Nothing)

                If ReturnCode = 0 Then
                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditOrder", "The stored procedure Billing_TransactionCredit_OrderDelete executed successfully.")
                    ReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_OrderDelete")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditOrder", "The stored procedure Billing_TransactionCredit_OrderDelete failed with the following exceptions...")
                ReturnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_OrderDelete")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTransactionCreditOrder", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Transaction Credit Order: {0}:- {1}", ex.Message, ex.StackTrace)
            Finally
                If SqlConnection.State = ConnectionState.Open Then
                    SqlConnection.Close()
                    SqlConnection.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

#End Region

#Region "Create Transaction Credit Invoice"

        ''' <summary>
        ''' Inserts Transaction Credit Invoice data.
        ''' </summary>
        ''' <param name="TransactionCreditRef">The Transaction Credit.</param>
        ''' <param name="InvoiceRef">The Invoice.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function CreateTransactionCreditInvoice(ByRef TransactionCreditRef As TransactionCredit, ByRef InvoiceRef As Invoice) As Result
            ' Records a link between a credit and an invoice, stamped with the current UTC time as
            ' ticks. Both objects are expected to have their database identifiers already, because
            ' only those identifiers are sent.
            Dim ReturnValue As New Result()
            Dim SqlConnection As New SqlClient.SqlConnection()
            Dim sbLogParams As New StringBuilder
            Dim ReturnCode As Int32

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditInvoice", "Attempting to save Transaction Credit Invoice data to the database.")
            SqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                sbLogParams.AppendFormat("(@TransactionCreditId: {0}, @InvoiceId: {1}, ", TransactionCreditRef.TransactionCreditId, InvoiceRef.InvoiceId)
                ' DateTime.UtcNow is read here for the log and again in the procedure call, so the
                ' logged creation date can differ from the stored one by a few ticks.
                sbLogParams.AppendFormat("@CreationDate: {0})", DateTime.UtcNow.Ticks)

                SqlConnection.Open()
                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditInvoice", String.Format("Executing stored procedure Billing_TransactionCredit_InvoiceAdd with parameters {0}.", sbLogParams.ToString()))
                ' This is the tick value actually stored, taken at the moment of the call rather
                ' than when the log text was built.
                ReturnCode = BillingDB.Billing_TransactionCredit_InvoiceAdd(SqlConnection, TransactionCreditRef.TransactionCreditId, InvoiceRef.InvoiceId, DateTime.UtcNow.Ticks, Nothing)

                If ReturnCode = 0 Then
                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditInvoice", "The stored procedure Billing_TransactionCredit_InvoiceAdd executed successfully.")
                    ReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_InvoiceAdd")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditInvoice", "The stored procedure Billing_TransactionCredit_InvoiceAdd failed with the following exceptions...")
                ReturnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_InvoiceAdd")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditInvoice", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to add a Transaction Credit Invoice: {0}:- {1}", ex.Message, ex.StackTrace)
            Finally
                If SqlConnection.State = ConnectionState.Open Then
                    SqlConnection.Close()
                    SqlConnection.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

#End Region

#Region "Create Transaction Credit Order"

        ''' <summary>
        ''' Inserts Transaction Credit Order data.
        ''' </summary>
        ''' <param name="TransactionCreditRef">The Transaction Credit.</param>
        ''' <param name="OrderRef">The Order.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function CreateTransactionCreditOrder(ByRef TransactionCreditRef As TransactionCredit, ByRef OrderRef As Order) As Result
            ' Mirrors CreateTransactionCreditInvoice for orders: it records the credit and order
            ' identifiers with a UTC tick timestamp, and leaves both objects unchanged.
            Dim ReturnValue As New Result()
            Dim SqlConnection As New SqlClient.SqlConnection()
            Dim sbLogParams As New StringBuilder
            Dim ReturnCode As Int32

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditOrder", "Attempting to save Transaction Credit Order data to the database.")
            SqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                sbLogParams.AppendFormat("(@TransactionCreditId: {0}, @OrderId: {1}, ", TransactionCreditRef.TransactionCreditId, OrderRef.OrderId)
                sbLogParams.AppendFormat("@CreationDate: {0})", DateTime.UtcNow.Ticks)

                SqlConnection.Open()
                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditOrder", String.Format("Executing stored procedure Billing_TransactionCredit_OrderAdd with parameters {0}.", sbLogParams.ToString()))
                ' As with the invoice link, the timestamp is read anew here, so it can differ
                ' slightly from the value written to the log.
                ReturnCode = BillingDB.Billing_TransactionCredit_OrderAdd(SqlConnection, TransactionCreditRef.TransactionCreditId, OrderRef.OrderId, DateTime.UtcNow.Ticks, Nothing)

                If ReturnCode = 0 Then
                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditOrder", "The stored procedure Billing_TransactionCredit_OrderAdd executed successfully.")
                    ReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_OrderAdd")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditOrder", "The stored procedure Billing_TransactionCredit_OrderAdd failed with the following exceptions...")
                ReturnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_OrderAdd")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTransactionCreditOrder", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to add a Transaction Credit Order: {0}:- {1}", ex.Message, ex.StackTrace)
            Finally
                If SqlConnection.State = ConnectionState.Open Then
                    SqlConnection.Close()
                    SqlConnection.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

#End Region

#Region "Get Invoices"

        ''' <summary>
        ''' Retrieves a collection of Invoice objects for the specified Transaction Credit Id.
        ''' </summary>
        ''' <param name="TransactionCreditId">The Transaction Credit to retrieve Invoice data for.</param>
        ''' <param name="InvoicesRef">The Invoices object which will store the invoice data.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function GetInvoices(TransactionCreditId As Int32, ByRef InvoicesRef As Helm.Core.Billing.InvoiceCollection) As Result
            ' Appends the invoices linked to one credit to the caller's collection, without
            ' clearing it first. InvoicesRef must not be Nothing, because Add is called on it
            ' without a check.
            Dim ReturnValue As New Result()
            Dim SqlConnection As New SqlClient.SqlConnection()
            Dim Reader As IDataReader = Nothing
            Dim Invoice As Invoice = Nothing
            Dim ReturnCode As Integer

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "Attempting to retrieve TransactionCredit Invoices from the database.")

            ' Open the connection.
            SqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                SqlConnection.Open()

                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", String.Format("Executing stored procedure Billing_TransactionCredit_InvoicesGet with parameters (@TransactionCreditId: {0}).", TransactionCreditId))
                ' Reader is filled through the last argument and read only when the return code is
                ' 0. The Finally block disposes it either way.
                ReturnCode = BillingDB.Billing_TransactionCredit_InvoicesGet(SqlConnection, TransactionCreditId, Reader)

                ' Process the records...
                If ReturnCode = 0 Then
                    Dim InvoiceId As Int32
                    Dim InvoiceReferenceNumber As Int32
                    Dim InvoiceReferenceText As String
                    Dim DueDate As DateTime
                    Dim NetAmount As Decimal
                    Dim TaxAmount As Decimal
                    Dim DiscountAmount As Decimal
                    Dim GrossAmount As Decimal
                    Dim DiscountPercentage As Decimal
                    Dim PromotionCode As String
                    Dim PromotionAccountId As Int32
                    Dim PromotionAmount As Decimal
                    Dim PromotionPercentage As Decimal
                    Dim TaxApplies As Boolean
                    Dim TaxBandName As String
                    Dim TaxRate As Decimal
                    Dim IsPaid As Boolean
                    Dim LastPaymentReminderDate As DateTime
                    Dim AccountId As Int32
                    Dim CreationDate As DateTime
                    Dim LastModifiedDate As DateTime

                    ' Each row becomes one new Invoice. A credit with no linked invoices leaves
                    ' the collection untouched and still reports Success.
                    Do While Reader.Read
                        InvoiceId = CInt(Reader.Item("InvoiceId"))
                        AccountId = CInt(Reader.Item("AccountId"))
                        InvoiceReferenceNumber = CInt(Reader.Item("InvoiceReferenceNumber"))
                        InvoiceReferenceText = CStr(Reader.Item("InvoiceReferenceText"))
                        ' DueDate, LastPaymentReminderDate, CreationDate and LastModifiedDate are
                        ' all stored as ticks and rebuilt as UTC. A stored 0 rebuilds as
                        ' 0001-01-01 rather than as an empty value.
                        DueDate = New DateTime(CLng(Reader.Item("DueDate")), DateTimeKind.Utc)
                        NetAmount = CDec(Reader.Item("NetAmount"))
                        TaxAmount = CDec(Reader.Item("TaxAmount"))
                        DiscountAmount = CDec(Reader.Item("DiscountAmount"))
                        GrossAmount = CDec(Reader.Item("GrossAmount"))
                        DiscountPercentage = CDec(Reader.Item("DiscountPercentage"))
                        PromotionCode = CStr(Reader.Item("PromotionCode"))
                        PromotionAccountId = CInt(Reader.Item("PromotionAccountId"))
                        PromotionAmount = CDec(Reader.Item("PromotionAmount"))
                        PromotionPercentage = CDec(Reader.Item("PromotionPercentage"))
                        TaxApplies = CBool(Reader.Item("TaxApplies"))
                        TaxBandName = CStr(Reader.Item("TaxBandName"))
                        TaxRate = CDec(Reader.Item("TaxRate"))
                        IsPaid = CBool(Reader.Item("IsPaid"))
                        LastPaymentReminderDate = New DateTime(CLng(Reader.Item("LastPaymentReminderDate")), DateTimeKind.Utc)
                        CreationDate = New DateTime(CLng(Reader.Item("CreationDate")), DateTimeKind.Utc)
                        LastModifiedDate = New DateTime(CLng(Reader.Item("LastModifiedDate")), DateTimeKind.Utc)

                        ' The columns are read by name, so their order in the result set does not
                        ' matter. The order of the constructor arguments, though, must match the
                        ' Invoice constructor exactly.
                        Invoice = New Invoice(InvoiceId, AccountId, InvoiceReferenceNumber, InvoiceReferenceText, DueDate, NetAmount, TaxAmount, DiscountAmount, GrossAmount, DiscountPercentage, PromotionCode, PromotionAccountId, PromotionAmount, PromotionPercentage, TaxApplies, TaxBandName, TaxRate, IsPaid, LastPaymentReminderDate, CreationDate, LastModifiedDate)
                        InvoicesRef.Add(Invoice)
                    Loop

                    Reader.Close()


                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "The stored procedure Billing_TransactionCredit_InvoicesGet executed successfully.")
                    ReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_InvoicesGet")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", "The stored procedure Billing_TransactionCredit_InvoicesGet failed with the following exceptions...")
                ReturnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_InvoicesGet")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetInvoices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Invoices for Transaction Credit Id {0}): {1}", TransactionCreditId, ex.StackTrace)
            Finally
                If Reader IsNot Nothing Then
                    Reader.Dispose()
                End If

                If SqlConnection.State = ConnectionState.Open Then
                    SqlConnection.Close()
                    SqlConnection.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

#End Region

#Region "Get Orders"

        ''' <summary>
        ''' Retrieves a collection of Order objects for the specified TransactionCredit Id.
        ''' </summary>
        ''' <param name="TransactionCreditId">The Transaction Credit to retrieve Order data for.</param>
        ''' <param name="OrdersRef">The Orders collection which is going to receive order data.</param>
        ''' <returns>A result object containing the results of the operation.</returns>
        Friend Shared Function GetOrders(TransactionCreditId As Int32, ByRef OrdersRef As Helm.Core.Billing.OrderCollection) As Result
            ' Appends the orders linked to one credit to OrdersRef. Unlike the other loaders, it
            ' creates the collection when the caller passes Nothing, and because the parameter is
            ' ByRef, the caller's variable then points to the new collection.
            Dim ReturnValue As New Result()
            Dim SqlConnection As New SqlClient.SqlConnection()
            Dim Reader As IDataReader = Nothing
            Dim Order As Order = Nothing
            Dim ReturnCode As Integer

            Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", "Attempting to retrieve Transaction Credit Orders from the database.")

            ' Open the connection.
            SqlConnection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                ' Done inside the Try and before Open, so the caller gets a collection back even
                ' if the database call later fails.
                If OrdersRef Is Nothing Then
                    OrdersRef = New OrderCollection()
                End If

                SqlConnection.Open()

                Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", String.Format("Executing stored procedure Billing_TransactionCredit_OrdersGet with parameters (@TransactionCreditId: {0}).", TransactionCreditId))
                ' The same success rule as the other loaders applies: rows are read only for a
                ' return code of 0.
                ReturnCode = BillingDB.Billing_TransactionCredit_OrdersGet(SqlConnection, TransactionCreditId, Reader)

                ' Process the records...
                If ReturnCode = 0 Then
                    Dim OrderId As Int32
                    Dim ResellerId As Int32
                    Dim AccountId As Int32
                    Dim FriendlyName As String
                    Dim Status As Byte
                    Dim NetAmount As Decimal
                    Dim DiscountAmount As Decimal
                    Dim DiscountPercentage As Decimal
                    Dim PromotionCode As String
                    Dim PromotionAmount As Decimal
                    Dim PromotionPercentage As Decimal
                    Dim TaxBandName As String
                    Dim TaxRate As Decimal
                    Dim TaxAmount As Decimal
                    Dim GrossAmount As Decimal
                    Dim CreationDate As DateTime
                    Dim LastModifiedDate As DateTime

                    Do While Reader.Read
                        OrderId = CInt(Reader.Item("OrderId"))
                        ResellerId = CInt(Reader.Item("ResellerId"))
                        AccountId = CInt(Reader.Item("AccountId"))
                        FriendlyName = CStr(Reader.Item("FriendlyName"))
                        ' Status is read as a byte and later cast to OrderStatus without a range
                        ' check, so an unnamed stored value passes through as a bare number.
                        Status = CByte(Reader.Item("Status"))
                        NetAmount = CDec(Reader.Item("NetAmount"))
                        DiscountAmount = CDec(Reader.Item("DiscountAmount"))
                        DiscountPercentage = CDec(Reader.Item("DiscountPercentage"))
                        PromotionCode = CStr(Reader.Item("PromotionCode"))
                        PromotionAmount = CDec(Reader.Item("PromotionAmount"))
                        PromotionPercentage = CDec(Reader.Item("PromotionPercentage"))
                        TaxBandName = CStr(Reader.Item("TaxBandName"))
                        TaxRate = CDec(Reader.Item("TaxRate"))
                        TaxAmount = CDec(Reader.Item("TaxAmount"))
                        GrossAmount = CDec(Reader.Item("GrossAmount"))
                        CreationDate = New DateTime(CLng(Reader.Item("CreationDate")), DateTimeKind.Utc)
                        LastModifiedDate = New DateTime(CLng(Reader.Item("LastModifiedDate")), DateTimeKind.Utc)

                        ' The order of the constructor arguments must match the Order constructor,
                        ' because the columns are matched by name only when they are read.
                        Order = New Order(OrderId, ResellerId, AccountId, FriendlyName, CType(Status, OrderStatus), NetAmount, DiscountAmount, DiscountPercentage, PromotionCode, PromotionAmount, PromotionPercentage, TaxBandName, TaxRate, TaxAmount, GrossAmount, CreationDate, LastModifiedDate)
                        OrdersRef.Add(Order)
                    Loop

                    Reader.Close()

                    Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", "The stored procedure Billing_TransactionCredit_OrdersGet executed successfully.")
                    ReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_OrdersGet")
                End If

            Catch ex As SqlClient.SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", "The stored procedure Billing_TransactionCredit_OrdersGet failed with the following exceptions...")
                ReturnValue.SetResponse(ResponseStatus.SystemError, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TransactionCredit_OrdersGet")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetOrders", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' This message names deferred payment orders, while the procedure being run is the
                ' transaction-credit orders lookup named in the log line above.
                ReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Deferred Payment Orders for Transaction Credit Id: {0}: {1}", TransactionCreditId, ex.StackTrace)
            Finally
                If Reader IsNot Nothing Then
                    Reader.Dispose()
                End If

                If SqlConnection.State = ConnectionState.Open Then
                    SqlConnection.Close()
                    SqlConnection.Dispose()
                End If
            End Try

            ' On success, OrdersRef holds every earlier entry plus one Order per returned row. On
            ' a SqlException, any orders added before the failure remain in the collection.
            Return ReturnValue
        End Function

#End Region

#End Region

    End Class
End Namespace
