' Reads and writes domain registration transaction debit records for billing through
' stored-procedure wrappers on BillingDB, using a connection string from Data.BillingData. One
' shared instance from GetInstance offers Create, a single-row reader, a per-invoice reader, Save
' and Delete. Create builds a debit attached to an invoice and persists it through the debit's own
' Save, while both readers map result-set columns onto the debit's full constructor. Each method
' that queries the database opens its own SqlConnection, treats a zero return from the wrapper as
' success, and turns SqlException into an error Result instead of throwing. Results carry code 2
' on success, 3 on SQL failure and 1 on any failure inside Create.
Option Explicit On
Option Strict On

Imports System.Text
Imports System.Data.SqlClient

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Billing.Enumerators

Namespace Billing

    ''' <summary>
    ''' Encapsulates access to the data store for Domain Registration Transaction Debit.
    ''' </summary>
    Friend NotInheritable Class DomainRegistrationTransactionDebitEngine

#Region " Class Members "

        ''' <summary>
        ''' Holds the one instance handed out by GetInstance; it is created on the first request and
        ''' kept for as long as the type stays loaded.
        ''' </summary>
        Private Shared _engine As DomainRegistrationTransactionDebitEngine
        ''' <summary>
        ''' Passed as the class-name argument on every Log call in this class.
        ''' </summary>
        Private Const ClassName As String = "DomainRegistrationTransactionDebitEngine"

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private, so instances come only from GetInstance. The debug line is written only when
        ''' GetInstance finds _engine empty.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' Builds the shared engine lazily on the first call and returns that same object
        ''' afterwards. The engine holds no per-call state, and all working data lives in method
        ''' locals.
        ''' </summary>
        Friend Shared Function GetInstance() As DomainRegistrationTransactionDebitEngine
            If _engine Is Nothing Then
                _engine = New DomainRegistrationTransactionDebitEngine()
            End If
            Return _engine
        End Function

#End Region

#Region " Methods "

        ''' <summary>
        ''' Builds a new debit for the given invoice, inserts it by calling the debit's Save, and
        ''' hands the created object back through DomainRegistrationTransactionDebitRef. The invoice
        ''' supplies InvoiceId and AccountId. The caller supplies the registration ids, type,
        ''' description, status, gross amount, tax percentage, quantity and cost id. The returned
        ''' Result is whatever the debit's Save returns. If anything throws, including through a
        ''' Nothing InvoiceRef, an error Result with code 1 is returned instead.
        ''' </summary>
        Friend Function Create(ByRef InvoiceRef As Invoice, _
                               ByVal DomainRegistrationId As Integer, _
                               ByVal DomainRegistrationExtId As Integer, _
                               ByVal DomainRegistrationExtPeriodId As Integer, _
                               ByVal DomainRegistrationType As DomainRegistration.Enumerators.DomainRegistrationTypeEnum, _
                               ByVal Description As String, _
                               ByVal Status As Enumerators.TransactionDebitStatusEnum, _
                               ByVal GrossAmount As Decimal, _
                               ByVal TaxPercentage As Decimal, _
                               ByVal Quantity As Integer, _
                               ByVal CostId As Integer, _
                               ByRef DomainRegistrationTransactionDebitRef As DomainRegistrationTransactionDebit) As Response.Result
            ' Stays Nothing until either Save or the Catch block assigns it.
            Dim r As Response.Result = Nothing
            ' Read once, so the creation and last-modified dates passed to the constructor are the
            ' same UTC instant.
            Dim currDate As DateTime = DateTime.UtcNow
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Domain Registration Transaction Debit.")
            ' The constructor receives -1 as the debit id, before any database row exists. Net,
            ' tax and discount amounts and the discount percentage start at zero. The
            ' promotion-code slot gets a fixed marker string instead of a code. On the money side,
            ' only the gross amount and tax percentage come from the caller.
            Try
                ' The constructor only allows us to set these values...
                DomainRegistrationTransactionDebitRef = New DomainRegistrationTransactionDebit( _
                                                        -1, _
                                                        InvoiceRef.InvoiceId, _
                                                        DomainRegistrationId, _
                                                        DomainRegistrationExtId, _
                                                        DomainRegistrationExtPeriodId, _
                                                        DomainRegistrationType, _
                                                        Description, _
                                                        Status, _
                                                        decimal.Zero, _
                                                        decimal.Zero, _
                                                        decimal.Zero, _
                                                        GrossAmount, _
                                                        TaxPercentage, _
                                                        decimal.Zero, _
                                                        "!$%NULL%$!", _
                                                        InvoiceRef.AccountId, _
                                                        Quantity, _
                                                        CostId, _
                                                        currDate, _
                                                        currDate)
                ' Attaches the invoice as the debit's parent before Save is called.
                DomainRegistrationTransactionDebitRef.SetParent(InvoiceRef)

                ' Inserts the Domain Registration Transaction Debit object into the data store.
                r = DomainRegistrationTransactionDebitRef.Save()
                ' Success and failure are only logged here; the Result from Save is returned
                ' unchanged either way.
                If r.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Domain Registration Transaction Debit Id {0} for Invoice Id {1}.", DomainRegistrationTransactionDebitRef.DebitId, DomainRegistrationTransactionDebitRef.InvoiceId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Domain Registration Transaction Debit for Invoice Id {0}.", InvoiceRef.InvoiceId))
                End If
            Catch ex As Exception
                ' Catches every exception type, unlike the other methods, so failures in
                ' construction, SetParent or Save all come back as a Result.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create an Domain Registration Transaction Debit.", ex.Message))
                ' A fresh Result replaces anything Save may have returned. Code 1 tells this path
                ' apart from the SQL failure code 3 used by the other methods.
                r = New Response.Result()
                r.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The stack trace goes into AdvancedErrors, while the log line above records only
                ' the message.
                r.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Domain Registration Transaction Debit: {0}.", ex.StackTrace)
            End Try
            Return r
        End Function

        ''' <summary>
        ''' Loads one debit by DebitId and DomainRegistrationId. It assigns the debit to
        ''' DomainRegistrationTransactionDebitRef only when the wrapper returns zero and the reader
        ''' yields a row. When no row comes back, the ref keeps whatever it held on entry, yet the
        ''' Result still reports success, so callers must also check the ref. A non-zero return
        ''' leaves the Result as newly constructed, with no SetResponse call.
        ''' </summary>
        Friend Function GetTransactionDebit(ByVal DebitId As Integer, _
                                            ByVal DomainRegistrationId As Integer, _
                                            ByRef DomainRegistrationTransactionDebitRef As DomainRegistrationTransactionDebit) As Response.Result
            Dim r As New Response.Result()
            Dim conn As New SqlConnection()
            ' Starts as Nothing so the Finally block can tell whether the wrapper handed back a
            ' reader.
            Dim reader As IDataReader = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "Attempting to retrieve an Domain Registration Transaction Debit from the database.")
            ' Set outside the Try, so a failure while fetching the connection string is not
            ' handled by this method's Catch.
            conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
            Try
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", String.Format("Executing stored procedure Billing_DomainRegistrationTransactionDebitGet with parameters (@DebitId: {0}, @DomainRegistrationId: {1}).", DebitId, DomainRegistrationId))

                ' Attempt to execute the stored procedure...
                Dim output As Integer = BillingDB.Billing_DomainRegistrationTransactionDebitGet(conn, DebitId, DomainRegistrationId, reader)
                ' Zero is the only return treated as success. Any other value skips reading and
                ' the success log and falls straight through to Finally.
                If output = 0 Then

                    ' Instantiate the Domain Registration Transaction Debit object.
                    If reader.Read Then
                        ' Only the first row is read, and columns map by name onto the constructor
                        ' in parameter order. CreationDate and LastModifiedDate are stored as
                        ' Int64 tick counts and rebuilt as UTC, so a stored 864000000000 becomes
                        ' exactly one day after DateTime.MinValue. A DBNull in a column converted
                        ' with CInt or CDec throws InvalidCastException. That is not a
                        ' SqlException, so it leaves this method after Finally runs.
                        DomainRegistrationTransactionDebitRef = New DomainRegistrationTransactionDebit( _
                        CInt(reader.Item("DebitId")), _
                        CInt(reader.Item("InvoiceId")), _
                        CInt(reader.Item("DomainRegistrationId")), _
                        CInt(reader.Item("DomainRegistrationExtId")), _
                        CInt(reader.Item("DomainRegistrationExtPeriodId")), _
                        CType(reader.Item("DomainRegistrationType"), DomainRegistration.Enumerators.DomainRegistrationTypeEnum), _
                        CStr(reader.Item("Description")), _
                        CType(reader.Item("Status"), Enumerators.TransactionDebitStatusEnum), _
                        CDec(reader.Item("NetAmount")), _
                        CDec(reader.Item("TaxAmount")), _
                        CDec(reader.Item("DiscountAmount")), _
                        CDec(reader.Item("GrossAmount")), _
                        CDec(reader.Item("TaxPercentage")), _
                        CDec(reader.Item("DiscountPercentage")), _
                        CStr(reader.Item("PromotionCode")), _
                        CInt(reader.Item("AccountId")), _
                        CInt(reader.Item("Quantity")), _
                        CInt(reader.Item("CostId")), _
                        New DateTime(CLng(reader.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(reader.Item("LastModifiedDate")), DateTimeKind.Utc))
                    End If
                    ' Closes the reader once reading is done; the Finally block still disposes it.
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "The stored procedure Billing_DomainRegistrationTransactionDebitGet executed successfully.")
                    r.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                  "storedprocedurename=Billing_DomainRegistrationTransactionDebitGet")
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "The stored procedure Billing_DomainRegistrationTransactionDebitGet failed with the following exceptions...")
                ' Code 3 marks a SQL failure. The procedure name is passed as a key=value detail
                ' next to the identifier shared by every response in this class.
                r.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=Billing_DomainRegistrationTransactionDebitGet")
                ' One SqlException can carry several SqlError entries, and each one is logged with
                ' its procedure, number and message.
                For Each objError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                Next
                ' Records the requested DebitId together with the stack trace;
                ' DomainRegistrationId is not included.
                r.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Domain Registration Transaction Debit Id: {0}: {1}", DebitId, ex.StackTrace)
            Finally
                ' Disposes the reader whether or not it was closed above, including after an
                ' exception part way through reading.
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                ' Close and Dispose run only when the connection reached Open; if Open itself
                ' failed, neither call is made.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return r
        End Function

        ''' <summary>
        ''' Appends every debit row for InvoiceId to the caller's collection. The collection must
        ''' already exist, because Add is called on it directly and nothing here creates it. Items
        ''' already present are kept, so calling twice with the same collection yields duplicates.
        ''' An invoice with no rows still returns success and leaves the collection unchanged.
        ''' </summary>
        Friend Function GetTransactionDebits(ByVal InvoiceId As Integer, _
                                        ByRef DomainRegistrationTransactionDebitsRef As DomainRegistrationTransactionDebitCollection) As Response.Result
            Dim r As New Response.Result()
            Dim conn As New SqlConnection()
            Dim reader As IDataReader = Nothing
            ' The variable is reused across rows, but each iteration builds a fresh object before
            ' adding it, so entries never share one instance.
            Dim obj As DomainRegistrationTransactionDebit = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "Attempting to retrieve Domain Registration Transaction Debits from the database.")
            conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
            Try
                conn.Open()
                ' The InvoiceId is logged before the call runs, so it appears even when the
                ' procedure then fails.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", String.Format("Executing stored procedure Billing_DomainRegistrationTransactionDebitsGet with parameters (@InvoiceId: {0}).", InvoiceId))

                ' Attempt to execute the stored procedure...
                Dim output As Integer = BillingDB.Billing_DomainRegistrationTransactionDebitsGet(conn, InvoiceId, reader)
                ' As in the single-row read, only a zero return leads to reading rows and a
                ' success Result.
                If output = 0 Then

                    ' Instantiate the Domain Registration Transaction Debit object.
                    While reader.Read
                        ' Uses the same column-to-constructor mapping as GetTransactionDebit,
                        ' including the tick-based UTC dates; keep the two in step when columns
                        ' change.
                        obj = New DomainRegistrationTransactionDebit( _
                        CInt(reader.Item("DebitId")), _
                        CInt(reader.Item("InvoiceId")), _
                        CInt(reader.Item("DomainRegistrationId")), _
                        CInt(reader.Item("DomainRegistrationExtId")), _
                        CInt(reader.Item("DomainRegistrationExtPeriodId")), _
                        CType(reader.Item("DomainRegistrationType"), DomainRegistration.Enumerators.DomainRegistrationTypeEnum), _
                        CStr(reader.Item("Description")), _
                        CType(reader.Item("Status"), Enumerators.TransactionDebitStatusEnum), _
                        CDec(reader.Item("NetAmount")), _
                        CDec(reader.Item("TaxAmount")), _
                        CDec(reader.Item("DiscountAmount")), _
                        CDec(reader.Item("GrossAmount")), _
                        CDec(reader.Item("TaxPercentage")), _
                        CDec(reader.Item("DiscountPercentage")), _
                        CStr(reader.Item("PromotionCode")), _
                        CInt(reader.Item("AccountId")), _
                        CInt(reader.Item("Quantity")), _
                        CInt(reader.Item("CostId")), _
                        New DateTime(CLng(reader.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(reader.Item("LastModifiedDate")), DateTimeKind.Utc))
                        ' Each debit is added as soon as it is built. A cast failure on a later
                        ' row therefore leaves the earlier rows already in the collection.
                        DomainRegistrationTransactionDebitsRef.Add(obj)
                    End While
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "The stored procedure Billing_DomainRegistrationTransactionDebitsGet executed successfully.")
                    ' Success is set only after all rows have been read and the reader has been
                    ' closed.
                    r.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                  "storedprocedurename=Billing_DomainRegistrationTransactionDebitsGet")
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "The stored procedure Billing_DomainRegistrationTransactionDebitsGet failed with the following exceptions...")
                r.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=Billing_DomainRegistrationTransactionDebitsGet")
                For Each objError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                Next
                r.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Domain Registration Transaction Debit's for Invoice Id: {0}: {1}", InvoiceId, ex.StackTrace)
            Finally
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            Return r
        End Function

        ''' <summary>
        ''' Inserts or updates a debit according to its IsNew and IsDirty flags, and clears both
        ''' flags on success. A new object goes to the Add procedure, and an existing dirty object
        ''' goes to Update. An existing clean object never touches the database and gets back a
        ''' Result with no SetResponse applied. Only the debit id, the three registration ids and
        ''' the registration type are passed to either procedure; the other properties are not sent.
        ''' </summary>
        Friend Function Save(ByRef DomainRegistrationTransactionDebitRef As DomainRegistrationTransactionDebit) As Response.Result
            Dim r As New Response.Result()
            Dim conn As New SqlConnection()
            ' Builds parameter text for the debug log only; none of it is sent to the database.
            Dim sb As New StringBuilder()
            Dim DebitId As Integer
            ' Passed as the last argument to both the Add and Update wrappers and not read
            ' afterwards in this method.
            Dim ReturnValue As Integer
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save an Domain Registration Transaction Debit data to the database.")
            ' A new object takes the insert path whatever its IsDirty value.
            If DomainRegistrationTransactionDebitRef.IsNew Then

                ' New record. Insert a new record into the data store.
                conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
                Try
                    sb.AppendFormat("(@DebitId: {0}, @DomainRegistrationId: {1}, ", _
                                    DomainRegistrationTransactionDebitRef.DebitId, _
                                    DomainRegistrationTransactionDebitRef.DomainRegistrationId)
                    ' Each AppendFormat adds one parameter to the log string, and the whole string
                    ' is written in one Log.Debug call after the connection opens.
                    sb.AppendFormat("@DomainRegistrationExtId: {0})", _
                                    DomainRegistrationTransactionDebitRef.DomainRegistrationExtId)
                    sb.AppendFormat("@DomainRegistrationExtPeriodId: {0})", _
                                    DomainRegistrationTransactionDebitRef.DomainRegistrationExtPeriodId)
                    sb.AppendFormat("@DomainRegistrationType: {0})", _
                                    DomainRegistrationTransactionDebitRef.DomainRegistrationType)
                    conn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_DomainRegistrationTransactionDebitAdd with parameters {0}.", sb.ToString))

                    ' Attempt to execute the stored procedure...
                    Dim output As Integer = _
                    BillingDB.Billing_DomainRegistrationTransactionDebitAdd(conn, _
                                                DomainRegistrationTransactionDebitRef.DebitId, _
                                                DomainRegistrationTransactionDebitRef.DomainRegistrationId, _
                                                DomainRegistrationTransactionDebitRef.DomainRegistrationExtId, _
                                                DomainRegistrationTransactionDebitRef.DomainRegistrationExtPeriodId, _
                                                DomainRegistrationTransactionDebitRef.DomainRegistrationType, _
                                                ReturnValue)
                    ' The flags are cleared only on a zero return. A non-zero return or a
                    ' SqlException leaves IsNew True, so a later Save attempts the insert again.
                    If output = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DomainRegistrationTransactionDebitAdd executed successfully.")
                        r.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                      "storedprocedurename=Billing_DomainRegistrationTransactionDebitAdd")

                        ' Set the result integer.
                        r.SetInteger(DebitId)

                        ' Mark the object as saved.
                        DomainRegistrationTransactionDebitRef.IsNew = False

                        ' Mark the object as non dirty.
                        DomainRegistrationTransactionDebitRef.IsDirty = False
                    End If
                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DomainRegistrationTransactionDebitAdd failed with the following exceptions...")
                    r.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                  "storedprocedurename=Billing_DomainRegistrationTransactionDebitAdd")
                    For Each objError As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                    Next
                    r.AdvancedErrors = String.Format("An exception occurred while attempting to add an Domain Registration Transaction Debit: {0}", ex.StackTrace)
                Finally
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            Else
                ' An existing object that is not dirty skips the database entirely and gets back
                ' the untouched Result.
                If DomainRegistrationTransactionDebitRef.IsDirty Then
                    ' Updates the existing Domain Registration Transaction Debit in the data store.
                    conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
                    Try
                        ' The Update log text omits DomainRegistrationType, although the type is
                        ' still passed to the procedure below.
                        sb.AppendFormat("(@DebitId: {0}, @DomainRegistrationId: {1}, ", _
                                        DomainRegistrationTransactionDebitRef.DebitId, _
                                        DomainRegistrationTransactionDebitRef.DomainRegistrationId)
                        sb.AppendFormat("@DomainRegistrationExtId: {0})", _
                                        DomainRegistrationTransactionDebitRef.DomainRegistrationExtId)
                        sb.AppendFormat("@DomainRegistrationExtPeriodId: {0})", _
                                        DomainRegistrationTransactionDebitRef.DomainRegistrationExtPeriodId)
                        conn.Open()
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_DomainRegistrationTransactionDebitUpdate with parameters {0}.", sb.ToString))
                        ' Attempt to execute the stored procedure...
                        Dim output As Integer = _
                        BillingDB.Billing_DomainRegistrationTransactionDebitUpdate(conn, _
                                                    DomainRegistrationTransactionDebitRef.DebitId, _
                                                    DomainRegistrationTransactionDebitRef.DomainRegistrationId, _
                                                    DomainRegistrationTransactionDebitRef.DomainRegistrationExtId, _
                                                    DomainRegistrationTransactionDebitRef.DomainRegistrationExtPeriodId, _
                                                    DomainRegistrationTransactionDebitRef.DomainRegistrationType, _
                                                    ReturnValue)
                        ' On success, the result integer is the object's own DebitId and both
                        ' flags are cleared. IsNew is set False again even though this branch is
                        ' reached only when it already is.
                        If output = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DomainRegistrationTransactionDebitUpdate executed successfully.")
                            r.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                          "storedprocedurename=Billing_DomainRegistrationTransactionDebitUpdate")

                            ' Set the result integer.
                            r.SetInteger(DomainRegistrationTransactionDebitRef.DebitId)

                            ' Mark the object as not new any longer.
                            DomainRegistrationTransactionDebitRef.IsNew = False

                            ' Mark the object as non dirty.
                            DomainRegistrationTransactionDebitRef.IsDirty = False
                        End If
                    Catch ex As SqlException
                        ' Uses the same SQL error handling as the insert branch, but names the
                        ' Update procedure.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DomainRegistrationTransactionDebitUpdate failed with the following exceptions...")
                        r.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                      "storedprocedurename=Billing_DomainRegistrationTransactionDebitUpdate")
                        For Each objError As SqlError In ex.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                        Next
                        r.AdvancedErrors = String.Format("An exception occurred while attempting to update an Domain Registration Transaction Debit: {0}", ex.StackTrace)
                    Finally
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                            conn.Dispose()
                        End If
                    End Try
                End If
            End If
            ' Returns the Result from whichever branch ran, or the default one when nothing was
            ' saved.
            Return r
        End Function

        ''' <summary>
        ''' Removes the stored debit identified by its DebitId and DomainRegistrationId. The object
        ''' passed in is not modified: IsNew and IsDirty keep their values, so the caller decides
        ''' what happens to the instance afterwards. As in the other methods, a non-zero return
        ''' leaves the Result without any SetResponse.
        ''' </summary>
        Friend Function Delete(ByRef DomainRegistrationTransactionDebitRef As DomainRegistrationTransactionDebit) As Response.Result
            Dim r As New Response.Result()
            Dim conn As New SqlConnection()
            ' Passed to the Delete wrapper and not examined afterwards.
            Dim ReturnValue As Integer
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Domain Registration Transaction Debit from the database.")

            ' Deletes the Domain Registration Transaction Debit from the data store.
            conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
            Try
                Dim output As Integer
                conn.Open()
                ' Only DebitId is logged, although DomainRegistrationId is also passed to the
                ' procedure.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_DomainRegistrationTransactionDebitDelete with parameters (@DebitId: {0}).", DomainRegistrationTransactionDebitRef.DebitId.ToString))
                output = _
                BillingDB.Billing_DomainRegistrationTransactionDebitDelete(conn, _
                                            DomainRegistrationTransactionDebitRef.DebitId, _
                                            DomainRegistrationTransactionDebitRef.DomainRegistrationId, _
                                            ReturnValue)
                If output = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_DomainRegistrationTransactionDebitDelete executed successfully.")
                    r.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                  "storedprocedurename=Billing_DomainRegistrationTransactionDebitDelete")
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_DomainRegistrationTransactionDebitDelete failed with the following exceptions...")
                r.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                              "storedprocedurename=Billing_DomainRegistrationTransactionDebitDelete")
                For Each objError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                Next
                ' AdvancedErrors holds only the stack trace; the DebitId appears in the debug line
                ' written before the call.
                r.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Domain Registration Transaction Debit: {0}", ex.StackTrace)
            Finally
                ' Uses the same conditional cleanup as the other methods: the connection is closed
                ' and disposed only if it opened.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
            ' Callers must check the Status, because a SQL failure is reported in the Result and
            ' not thrown.
            Return r
        End Function

#End Region

    End Class

End Namespace
