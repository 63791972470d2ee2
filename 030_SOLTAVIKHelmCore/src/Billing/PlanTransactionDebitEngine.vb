' Loads, creates, saves and deletes plan transaction debits in the billing database through the
' BillingDB stored-procedure wrappers, and reports each outcome as a Response.Result. Callers
' reach the class only through GetInstance, which hands out one shared instance. Create builds a
' debit from invoice and plan values, parents it to the invoice and asks the debit to save itself.
' Save chooses the add or the update procedure from the object's IsNew and IsDirty flags. Each
' database method opens its own connection from BillingData's connection string, turns a
' SqlException into an error result and closes the connection in a Finally block.
#Region " Imports "

Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Core.Billing.Data

#End Region

Namespace Billing
    ''' <summary>
    ''' The engine for the PlanTransactionDebit object.
    ''' </summary>
    Friend NotInheritable Class PlanTransactionDebitEngine

#Region " Private "

        ''' <summary>
        ''' Holds the instance handed out by GetInstance; it stays Nothing until the first call.
        ''' </summary>
        Private Shared _engine As PlanTransactionDebitEngine
        'Name of this class
        Private Const ClassName As String = "PlanTransactionDebitEngine"
        ''' <summary>
        ''' Default constructor
        ''' </summary>
        Private Sub New() 'no one should be able to create a new instance of this class
            ' The constructor is private, so this message is written only when GetInstance finds
            ' no instance yet.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Gets an instance of the PlanTransactionDebitEngine.
        ''' </summary>
        ''' <returns>An instance of the PlanTransactionDebitEngine</returns>
        Friend Shared Function GetInstance() As PlanTransactionDebitEngine
            ' Lazy creation: the first caller builds the instance and every later call returns
            ' that same object. The class keeps no per-call state in fields, so callers share
            ' nothing but this reference.
            If _engine Is Nothing Then
                _engine = New PlanTransactionDebitEngine
            End If
            Return _engine
        End Function

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Creates a Transaction Debit object
        ''' </summary>
        ''' <remarks>Creates a transaction debit object, attaches it to the invoice and saves it</remarks>
        Friend Function Create(ByRef InvoiceRef As Invoice, ByVal PlanId As Integer, ByVal PackageId As Integer, ByVal DomainName As String, _
        ByVal OnlineServiceTypeCode As Integer, ByVal Recurrence As Integer, ByVal RecurrenceType As Core.Enumerators.CostIntervalTypeEnum, ByVal RecurringFee As Decimal, _
        ByVal RecurringTransactionId As Integer, ByVal Description As String, ByVal Status As TransactionDebitStatusEnum, ByVal GrossAmount As Decimal, ByVal TaxPercentage As Decimal, _
         ByVal Quantity As Integer, ByVal CostId As Integer, ByVal PromotionCode As String, ByVal PromotionAmount As Decimal, ByVal PromotionPercentage As Decimal, ByRef PlanTransactionDebitRef As PlanTransactionDebit) As Response.Result

            ' Stays Nothing until Save returns or the catch block builds an error result, so the
            ' caller gets one of those two.
            Dim result As Response.Result = Nothing
            ' Captured once, so the creation and last-modified stamps on the new debit are the
            ' same UTC instant.
            Dim rightNow As DateTime = DateTime.UtcNow
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Plan Transaction Debit.")
            ' Any exception in this block lands in the generic catch below instead of reaching the
            ' caller. That includes the NullReferenceException raised when InvoiceRef is Nothing.
            Try

                'Create the transaction debit object
                PlanTransactionDebitRef = New PlanTransactionDebit(-1, InvoiceRef.InvoiceId, PlanId, PackageId, DomainName, OnlineServiceTypeCode, Recurrence, RecurrenceType, RecurringFee, RecurringTransactionId, Description, Status, _
                GrossAmount, -777745684D, PromotionAmount, GrossAmount, TaxPercentage, PromotionPercentage, PromotionCode, Structures.VoidValue.VoidInteger, Quantity, CostId, rightNow, rightNow)

                'Add the Transaction Debit to the Invoice
                PlanTransactionDebitRef.SetParent(InvoiceRef)
                ' The debit was built with -1 as its id and the invoice id taken from InvoiceRef.
                ' GrossAmount fills both the net and the gross positions, and the promotion amount
                ' and percentage fill the discount positions. Structures.VoidValue.VoidInteger
                ' stands in the account position. The debit is parented to InvoiceRef before it
                ' saves itself.
                result = PlanTransactionDebitRef.Save()

                ' Success and failure are only logged here; the caller receives Save's result
                ' unchanged. PlanTransactionDebitRef keeps the new object even when the save
                ' failed.
                If result.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Plan Transaction Debit Id {0} for Invoice Id {1}.", PlanTransactionDebitRef.DebitId, PlanTransactionDebitRef.InvoiceId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Plan Transaction Debit for Invoice Id {0}.", InvoiceRef.InvoiceId))
                End If

            Catch exception As Exception
                ' Only the exception message goes to the log; the stack trace goes into the result
                ' below.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Plan Transaction Debit.", exception.Message))

                ' A fresh result replaces whatever Save returned. Code 1 marks this
                ' generic-exception path, while the other methods use 2 for success and 3 for SQL
                ' failures.
                result = New Response.Result
                result.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Transaction Debit: {0}.", exception.StackTrace)

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Gets an Transaction Debit from the database.
        ''' </summary>
        ''' <param name="DebitId">The Id of the Transaction Debit</param>
        ''' <param name="PlanId">The Id of the plan the transaction debit belongs to.</param>
        ''' <param name="PlanTransactionDebitRef">The Plan Transaction Debit object retrieved from the database.</param>
        Friend Function GetTransactionDebit(ByVal DebitId As Integer, ByVal PlanId As Integer, ByRef PlanTransactionDebitRef As PlanTransactionDebit) As Response.Result

            ' This result comes back exactly as constructed, with no SetResponse call, when the
            ' procedure returns any non-success code.
            Dim result As New Response.Result
            Dim conn As New SqlConnection
            ' Declared outside the Try so the Finally block can dispose it. The BillingDB call
            ' fills it.
            Dim dr As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "Attempting to retrieve a Plan Transaction Debit from the database.")

            ' Set outside the Try, so an exception while fetching the connection string goes
            ' straight to the caller and skips the SqlException handler.
            conn.ConnectionString = BillingData.GetInstance.GetConnStr

            Try
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", String.Format("Executing stored procedure Billing_PlanTransactionDebitGet with parameters (@DebitId: {0}, @PlanId: {1}).", DebitId, PlanId))
                ' The Success result code from BillingDB is the only gate for reading rows and
                ' reporting success.
                If BillingDB.Billing_PlanTransactionDebitGet(conn, DebitId, PlanId, dr) = BillingResultCodeEnum.Success Then
                    ' Only the first row is read. With no row, PlanTransactionDebitRef is left as
                    ' the caller passed it, yet the method still reports success.
                    If dr.Read Then
                        ' Columns are converted by name. RecurrenceType and Status go through
                        ' CByte, so a stored value above 255 raises an OverflowException. A DBNull
                        ' in any column fails its conversion with an InvalidCastException. Neither
                        ' is a SqlException, so both reach the caller after the Finally block
                        ' runs. CreationDate and LastModifiedDate hold tick counts: a stored
                        ' 864000000000 becomes one day after DateTime.MinValue, marked as UTC.
                        PlanTransactionDebitRef = New PlanTransactionDebit( _
                        CInt(dr.Item("DebitId")), _
                        CInt(dr.Item("InvoiceId")), _
                        CInt(dr.Item("PlanId")), _
                        CInt(dr.Item("PackageId")), _
                        CStr(dr.Item("Name")), _
                        CInt(dr.Item("OnlineServiceTypeCode")), _
                        CInt(dr.Item("Recurrence")), _
                            CType(CByte(dr.Item("RecurrenceType")), Core.Enumerators.CostIntervalTypeEnum), _
                            CDec(CInt(dr.Item("RecurringFee"))), _
                        CInt(dr.Item("RecurringTransactionId")), _
                        CStr(dr.Item("Description")), _
                            CType(CByte(dr.Item("Status")), TransactionDebitStatusEnum), _
                        CDec(dr.Item("NetAmount")), _
                        CDec(dr.Item("TaxAmount")), _
                        CDec(dr.Item("DiscountAmount")), _
                        CDec(dr.Item("GrossAmount")), _
                        CDec(dr.Item("TaxPercentage")), _
                        CDec(dr.Item("DiscountPercentage")), _
                        CStr(dr.Item("PromotionCode")), _
                        CInt(dr.Item("AccountId")), _
                        CInt(dr.Item("Quantity")), _
                        CInt(dr.Item("CostId")), _
                        New Date(CLng(dr.Item("CreationDate")), DateTimeKind.Utc), _
                        New Date(CLng(dr.Item("LastModifiedDate")), DateTimeKind.Utc))

                    End If
                    ' The reader is closed before success is recorded; the Finally block still
                    ' disposes it.
                    dr.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "The stored procedure Billing_PlanTransactionDebitGet executed successfully.")
                    ' Code 2 with the procedure name is the success response used by every
                    ' stored-procedure path in this class.
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitGet")
                End If
            Catch sqlException As SqlException
                ' The summary line and then each SqlError are logged separately, so every error in
                ' the collection is kept with its procedure name and number.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", "The stored procedure Billing_PlanTransactionDebitGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitGet")
                For Each sqlError As SqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                ' AdvancedErrors carries the requested DebitId and the stack trace, while the
                ' individual SQL messages went only to the log.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Plan Transaction Debit Id: {0}: {1}", DebitId, sqlException.StackTrace)
            Finally
                ' This cleanup runs on every path, including exceptions that the handler above
                ' does not catch.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
                ' The connection is closed and disposed only when it reached the Open state.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Gets Transaction Debits associated with the Plan.
        ''' </summary>
        ''' <returns>The collection of Transaction Debit objects.</returns>
        Friend Function GetTransactionDebits(ByVal PlanId As Integer, ByRef PlanTransactionDebitsRef As PlanTransactionDebitCollection) As Response.Result

            ' As in GetTransactionDebit, a non-success code from the procedure leaves this result
            ' without any SetResponse call.
            Dim result As New Response.Result
            Dim conn As New SqlConnection
            Dim dr As IDataReader = Nothing
            ' Reused across rows, but each pass assigns a new object before adding it, so earlier
            ' entries are not overwritten.
            Dim planTransactionDebitRef As PlanTransactionDebit = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "Attempting to retrieve Plan Transaction Debits from the database.")

            conn.ConnectionString = BillingData.GetInstance.GetConnStr

            Try
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", String.Format("Executing stored procedure Billing_PlanTransactionDebitsGet with parameters (@PlanId: {0}).", PlanId))
                ' PlanTransactionDebitsRef must already hold a collection, because rows are added
                ' to it directly. Nothing clears it first, so a collection that already has
                ' entries ends up mixing old and new ones.
                If BillingDB.Billing_PlanTransactionDebitsGet(conn, PlanId, dr) = BillingResultCodeEnum.Success Then
                    ' The leading Read followed by Do...Loop While handles every row: three rows
                    ' give three Add calls. With no rows the collection is left unchanged and
                    ' success is still reported.
                    If dr.Read Then
                        Do
                            ' This is the same column mapping as in GetTransactionDebit. A change
                            ' to the constructor or to the columns has to be made in both places.
                            planTransactionDebitRef = New PlanTransactionDebit( _
                            CInt(dr.Item("DebitId")), _
                            CInt(dr.Item("InvoiceId")), _
                            CInt(dr.Item("PlanId")), _
                            CInt(dr.Item("PackageId")), _
                            CStr(dr.Item("Name")), _
                            CInt(dr.Item("OnlineServiceTypeCode")), _
                            CInt(dr.Item("Recurrence")), _
                                CType(CByte(dr.Item("RecurrenceType")), Core.Enumerators.CostIntervalTypeEnum), _
                                CDec(CInt(dr.Item("RecurringFee"))), _
                            CInt(dr.Item("RecurringTransactionId")), _
                            CStr(dr.Item("Description")), _
                                CType(CByte(dr.Item("Status")), TransactionDebitStatusEnum), _
                            CDec(dr.Item("NetAmount")), _
                            CDec(dr.Item("TaxAmount")), _
                            CDec(dr.Item("DiscountAmount")), _
                            CDec(dr.Item("GrossAmount")), _
                            CDec(dr.Item("TaxPercentage")), _
                            CDec(dr.Item("DiscountPercentage")), _
                            CStr(dr.Item("PromotionCode")), _
                            CInt(dr.Item("AccountId")), _
                            CInt(dr.Item("Quantity")), _
                            CInt(dr.Item("CostId")), _
                            New Date(CLng(dr.Item("CreationDate")), DateTimeKind.Utc), _
                            New Date(CLng(dr.Item("LastModifiedDate")), DateTimeKind.Utc))

                            ' Each row is added as soon as it is built, so if a later row fails,
                            ' the rows before it stay in the caller's collection.
                            PlanTransactionDebitsRef.Add(planTransactionDebitRef)
                        Loop While dr.Read
                    End If
                    dr.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "The stored procedure Billing_PlanTransactionDebitsGet executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitsGet")
                End If
            Catch sqlException As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", "The stored procedure Billing_PlanTransactionDebitsGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitsGet")
                For Each sqlError As SqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTransactionDebits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                ' The message names the PlanId that was queried rather than a single debit.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plan Transaction Debit's for Plan Id: {0}: {1}", PlanId, sqlException.StackTrace)
            Finally
                ' The reader is disposed on every path, including a conversion error partway
                ' through the rows.
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Saves the Plan Transaction Debit to the database.
        ''' </summary>
        Friend Function Save(ByRef PlanTransactionDebitRef As PlanTransactionDebit) As Response.Result

            ' Returned untouched, with no SetResponse call, when the object is neither new nor
            ' dirty. An unchanged debit therefore costs no database round trip.
            Dim result As New Response.Result

            Dim conn As New SqlConnection
            ' The builder only formats part of the parameter list for the debug log; the values
            ' themselves go to BillingDB as separate arguments.
            Dim sql As Text.StringBuilder = New Text.StringBuilder
            Dim id As Integer
            Dim trigger As Integer
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Plan Transaction Debit data to the database.")
            ' IsNew takes precedence over IsDirty, so a new object goes through the add branch
            ' even when it is also dirty.
            If PlanTransactionDebitRef.IsNew Then 'Add

                'Sock it to the DB!, dare ya!
                conn.ConnectionString = BillingData.GetInstance.GetConnStr
                Try
                    ' Only the id, plan and package values reach the log text.
                    sql.AppendFormat("(@DebitId: {0}, @PlanId: {1}, ", PlanTransactionDebitRef.DebitId, PlanTransactionDebitRef.PlanId)
                    sql.AppendFormat("@PackageId: {0})", PlanTransactionDebitRef.PackageId, PlanTransactionDebitRef.CreationDateUTC.Ticks)

                    conn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_PlanTransactionDebitAdd with parameters {0}.", sql.ToString))
                    ' RecurrenceType is narrowed with CByte, which matches how the Get methods
                    ' read that column back through CByte.
                    If BillingDB.Billing_PlanTransactionDebitAdd(conn, _
                    PlanTransactionDebitRef.DebitId, _
                    PlanTransactionDebitRef.PlanId, _
                    PlanTransactionDebitRef.PackageId, _
                    PlanTransactionDebitRef.DomainName, _
                    PlanTransactionDebitRef.OnlineServiceTypeCode, _
                    PlanTransactionDebitRef.Recurrence, _
                    CByte(PlanTransactionDebitRef.RecurrenceType), _
                    PlanTransactionDebitRef.RecurringFee, _
                    PlanTransactionDebitRef.RecurringTransactionId, _
                    trigger) = BillingResultCodeEnum.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PlanTransactionDebitAdd executed successfully.")
                        result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitAdd")
                        result.SetInteger(id)
                        ' Clearing both flags sends later saves to the update branch and makes
                        ' Save do nothing until something sets IsDirty again.
                        PlanTransactionDebitRef.IsNew = False
                        PlanTransactionDebitRef.IsDirty = False
                    End If
                Catch sqlException As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PlanTransactionDebitAdd failed with the following exceptions...")
                    ' On failure the flags stay as they were, so a retry takes the same branch.
                    ' The same holds when the procedure returns a non-success code without
                    ' throwing.
                    result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitAdd")
                    For Each sqlError As SqlError In sqlException.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan Transaction Debit: {0} : {1}", sqlException.Message, sqlException.StackTrace)
                Finally
                    ' Close and Dispose run only for a connection that actually opened.
                    If conn.State = ConnectionState.Open Then

                        conn.Close()
                        conn.Dispose()

                    End If
                End Try

            ElseIf PlanTransactionDebitRef.IsDirty Then 'Update

                'Sock it to the DB!, dare ya!
                conn.ConnectionString = BillingData.GetInstance.GetConnStr
                Try
                    sql.AppendFormat("(@DebitId: {0}, @PlanId: {1}, ", PlanTransactionDebitRef.DebitId, PlanTransactionDebitRef.PlanId)
                    sql.AppendFormat("@PackageId: {0})", PlanTransactionDebitRef.PackageId, PlanTransactionDebitRef.CreationDateUTC.Ticks)
                    conn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_PlanTransactionDebitUpdate with parameters {0}.", sql.ToString))
                    ' The update sends the same arguments as the add. The branch choice rests on
                    ' the flags alone, not on the DebitId value.
                    If BillingDB.Billing_PlanTransactionDebitUpdate(conn, _
                    PlanTransactionDebitRef.DebitId, _
                    PlanTransactionDebitRef.PlanId, _
                    PlanTransactionDebitRef.PackageId, _
                    PlanTransactionDebitRef.DomainName, _
                    PlanTransactionDebitRef.OnlineServiceTypeCode, _
                    PlanTransactionDebitRef.Recurrence, _
                    CByte(PlanTransactionDebitRef.RecurrenceType), _
                    PlanTransactionDebitRef.RecurringFee, _
                    PlanTransactionDebitRef.RecurringTransactionId, _
                    trigger) = BillingResultCodeEnum.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PlanTransactionDebitUpdate executed successfully.")
                        result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitUpdate")
                        ' The result's integer carries the object's existing DebitId.
                        result.SetInteger(PlanTransactionDebitRef.DebitId)
                        PlanTransactionDebitRef.IsNew = False
                        PlanTransactionDebitRef.IsDirty = False
                    End If
                Catch sqlException As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PlanTransactionDebitUpdate failed with the following exceptions...")
                    result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitUpdate")
                    For Each sqlError As SqlError In sqlException.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next
                    ' This message joins the SQL message and the stack trace with a dash, while
                    ' the add branch uses a colon.
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Plan Transaction Debit: {0} - {1}", sqlException.Message, sqlException.StackTrace)

                Finally
                    If conn.State = ConnectionState.Open Then

                        conn.Close()
                        conn.Dispose()

                    End If
                End Try

            End If

            Return result

        End Function

        ''' <summary>
        ''' Deletes the Plan Transaction Debit from the database.
        ''' </summary>
        Friend Function Delete(ByRef PlanTransactionDebitRef As PlanTransactionDebit) As Response.Result

            ' As in the other methods, a non-success code from the procedure leaves this result
            ' without any SetResponse call.
            Dim result As New Response.Result
            Dim conn As New SqlConnection
            Dim trigger As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Plan Transaction Debit from the database.")

            ' Set outside the Try, so an exception while fetching the connection string reaches
            ' the caller directly.
            conn.ConnectionString = BillingData.GetInstance.GetConnStr
            Try
                conn.Open()

                'Sock it to the DB!, dare ya!
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_PlanTransactionDebitDelete with parameters (@DebitId: {0}).", PlanTransactionDebitRef.DebitId))
                ' Both DebitId and PlanId go to the procedure, though the log line above shows
                ' only DebitId. The in-memory object's IsNew and IsDirty flags are left unchanged
                ' here, so a later Save on the same object still follows them.
                If BillingDB.Billing_PlanTransactionDebitDelete(conn, PlanTransactionDebitRef.DebitId, PlanTransactionDebitRef.PlanId, trigger) = BillingResultCodeEnum.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_PlanTransactionDebitDelete executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitDelete")
                End If
            Catch sqlException As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_PlanTransactionDebitDelete failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanTransactionDebitDelete")
                For Each sqlError As SqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                ' Only the stack trace goes into AdvancedErrors; the per-error details were logged
                ' above.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan Transaction Debit: {0}", sqlException.StackTrace)
            Finally
                ' The connection is disposed only after a successful open, as in the other
                ' methods.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            ' The caller learns the outcome from this result alone; a SqlException is turned into
            ' an error result rather than thrown.
            Return result

        End Function

#End Region

    End Class

End Namespace
