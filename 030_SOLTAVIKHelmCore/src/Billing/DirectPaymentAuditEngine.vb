' Stores and loads direct payment audit records through stored procedure wrappers on BillingDB,
' and reports each outcome as a Response.Result instead of throwing. Create builds a new record
' from a credit card and hands it to the record's own Save. Save here inserts only records flagged
' as new and then clears their new and dirty flags. The two readers map each data row to a
' DirectPaymentAudit and rebuild its dates from stored tick counts as UTC. Each database method
' opens its own connection from the billing connection string and closes it in Finally, and in
' these methods a wrapper return code of 0 is the only path that marks a result as successful.
Imports System.Data.SqlClient

Imports SOLTAVIK.Helm.Core.Billing.Enumerators

Namespace Billing
    ''' <summary>
    ''' Every member is Shared, so callers use the class through its type and never create an
    ''' instance.
    ''' </summary>
    Friend NotInheritable Class DirectPaymentAuditEngine
#Region " Private Class Fields "
        Private Shared _engine As DirectPaymentAuditEngine
        Private Const ClassName As String = "DirectPaymentAuditEngine"
#End Region

        ''' <summary>
        ''' The shared constructor runs once, before the first shared member is used, so this debug
        ''' line is written once per application domain rather than once per call.
        ''' </summary>
        Shared Sub New()
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#Region " Public Methods "
        ''' <summary>
        ''' The new record gets id -1 until it is saved. It takes its card id, display number and
        ''' card type name from CreditCardRef. Any exception, including one from a null
        ''' CreditCardRef, becomes a Failure result with Exception_Unexpected and the stack trace in
        ''' AdvancedErrors. In that case DirectPaymentAuditRef may still be Nothing or may hold an
        ''' unsaved object.
        ''' </summary>
        Friend Shared Function Create(ByVal AccountId As Integer, ByRef CreditCardRef As CreditCard, ByVal Amount As Decimal, ByVal TransactionType As EnumDirectPaymentAuditTransactionType, ByVal Status As EnumDirectPaymentAuditStatus, _
         ByRef DirectPaymentAuditRef As DirectPaymentAudit) As Response.Result

            ' Captured once, so CreationDate and LastModifiedDate hold exactly the same value on
            ' the new record.
            Dim CurrentDateTime As Date = Date.UtcNow
            Dim res As Response.Result = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a DirectPaymentAudit.")

            Try
                ' The transaction time comes from Date.Now.Ticks, which is the local clock, while
                ' both audit dates use the UTC value captured above.
                DirectPaymentAuditRef = New DirectPaymentAudit(-1, AccountId, CreditCardRef.CreditCardId, CreditCardRef.DisplayCardNumber, CreditCardRef.CardTypeName, Date.Now.Ticks, Amount, TransactionType, Status, CurrentDateTime, CurrentDateTime)

                ' The result of the object's own Save is returned as it is, and its status only
                ' selects which debug line is written.
                res = DirectPaymentAuditRef.Save

                If res.Status = Response.ResponseStatus.Success Then
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created DirectPaymentAudit (Identity: {0}, for Account Id {1}.", DirectPaymentAuditRef.DirectPaymentAuditId, DirectPaymentAuditRef.AccountId))
                Else
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create DirectPaymentAudit Account Id {0}.", AccountId))
                End If
            Catch ex As Exception
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a DirectPaymentAudit.", ex.Message))

                res = New Response.Result
                res.SetResponse(Response.ResponseStatus.Failure, Response.ResponseId.Exception_Unexpected, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                res.AdvancedErrors = String.Format("The following exception occurred while attempting to create a DirectPaymentAudit: {0}.", ex.StackTrace)
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Loads one record by id into DirectPaymentAuditRef. When the procedure succeeds but
        ''' returns no row, the result is still Success and DirectPaymentAuditRef keeps whatever it
        ''' held before, so callers must check it for Nothing. A nonzero return code leaves res as a
        ''' fresh Result with no response set. Only SqlException is caught. A cast failure while
        ''' mapping a row, such as CInt on a DBNull column, reaches the caller after Finally has
        ''' released the reader and connection.
        ''' </summary>
        Friend Shared Function GetDirectPaymentAudit(ByVal DirectPaymentAuditId As Integer, ByRef DirectPaymentAuditRef As DirectPaymentAudit) As Response.Result
            Dim res As New Response.Result
            Dim cn As New System.Data.SqlClient.SqlConnection
            Dim dr As IDataReader = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudit", "Attempting to retrieve a DirectPaymentAudit from the database.")

            cn.ConnectionString = Billing.Data.BillingData.GetInstance.GetConnStr()

            Try
                cn.Open()

                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudit", String.Format("Executing stored procedure Billing_DirectPaymentAuditGet with parameters (@DirectPaymentAuditId: {0}).", DirectPaymentAuditId))

                ' The wrapper fills dr through its ByRef argument. A return code of 0 is the only
                ' case in which the reader is touched.
                Dim intRes As Integer = BillingDB.Billing_DirectPaymentAuditGet(cn, DirectPaymentAuditId, dr)
                If intRes = 0 Then
                    If dr.Read Then
                        ' TransactionType and Status come back as bytes and are cast to their
                        ' enums. CreationDate and LastModifiedDate are stored as Long ticks and
                        ' wrapped as UTC without conversion, so the tick count Save writes comes
                        ' back as the same UTC instant.
                        DirectPaymentAuditRef = New DirectPaymentAudit(CInt(dr("DirectPaymentAuditId")), _
                                                                        CInt(dr("AccountId")), _
                                                                        CInt(dr("CreditCardId")), _
                                                                        CStr(dr("CardNumber")), _
                                                                        CStr(dr("CardTypeName")), _
                                                                        CLng(dr("TransactionDateTime")), _
                                                                        CDec(dr("Amount")), _
                                                                        CType(CByte(dr("TransactionType")), EnumDirectPaymentAuditTransactionType), _
                                                                        CType(CByte(dr("Status")), EnumDirectPaymentAuditStatus), _
                                                                        New Date(CLng(dr("CreationDate")), DateTimeKind.Utc), _
                                                                        New Date(CLng(dr("LastModifiedDate")), DateTimeKind.Utc))

                    End If
                    ' Closed as soon as the single row is mapped. The Finally block still disposes
                    ' it, which covers the exception path where this line is skipped.
                    dr.Close()

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudit", "The stored procedure Billing_DirectPaymentAuditGet executed successfully.")

                    res.SetResponse(Response.ResponseStatus.Success, Response.ResponseId.DatabaseProcedureSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentAuditGet")
                End If
            Catch ex As SqlException

                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudit", "The stored procedure Billing_DirectPaymentAuditGet failed with the following exceptions...")

                res.SetResponse(Response.ResponseStatus.Failure, Response.ResponseId.DatabaseProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentAuditGet")

                Dim exError As SqlError
                ' One SqlException can carry several server errors, and each is logged on its own
                ' line with its procedure name and error number.
                For Each exError In ex.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exError.Procedure, exError.Number, exError.Message))
                Next

                ' AdvancedErrors receives the stack trace only, so the server error messages are
                ' available in the log alone.
                res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a DirectPaymentAudit Id: {0}: {1}", DirectPaymentAuditId, ex.StackTrace)
            Finally
                If Not dr Is Nothing Then
                    dr.Dispose()
                End If

                ' The connection is closed and disposed only when it reached the Open state.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Rows for the account are appended to DirectPaymentAuditsRef. A collection passed in is
        ''' not cleared, so calling twice with the same collection adds every record a second time.
        ''' An account with no rows gives Success and leaves the collection empty or unchanged. The
        ''' return code and exception rules are the same as in GetDirectPaymentAudit.
        ''' </summary>
        Friend Shared Function GetDirectPaymentAudits(ByVal AccountId As Integer, ByRef DirectPaymentAuditsRef As DirectPaymentAuditCollection) As Response.Result
            Dim res As New Response.Result
            Dim cn As New System.Data.SqlClient.SqlConnection
            Dim dr As IDataReader = Nothing
            Dim DirectPaymentAuditRef As DirectPaymentAudit = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudits", "Attempting to retrieve DirectPaymentAudits from the database.")

            ' A collection is created only when the caller passes Nothing, and the ByRef parameter
            ' hands that new collection back to the caller.
            If DirectPaymentAuditsRef Is Nothing Then
                DirectPaymentAuditsRef = New DirectPaymentAuditCollection
            End If

            cn.ConnectionString = Billing.Data.BillingData.GetInstance.GetConnStr()

            Try
                cn.Open()

                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudits", String.Format("Executing stored procedure Billing_DirectPaymentAuditsGet with parameters (@AccountId: {0}).", AccountId))

                Dim intRes As Integer = BillingDB.Billing_DirectPaymentAuditsGet(cn, AccountId, dr)
                If intRes = 0 Then
                    Do While dr.Read

                        ' Each row gets a new object, so no two entries in the collection share an
                        ' instance.
                        DirectPaymentAuditRef = New DirectPaymentAudit(CInt(dr("DirectPaymentAuditId")), _
                                                                        CInt(dr("AccountId")), _
                                                                        CInt(dr("CreditCardId")), _
                                                                        CStr(dr("CardNumber")), _
                                                                        CStr(dr("CardTypeName")), _
                                                                        CLng(dr("TransactionDateTime")), _
                                                                        CDec(dr("Amount")), _
                                                                        CType(CByte(dr("TransactionType")), EnumDirectPaymentAuditTransactionType), _
                                                                        CType(CByte(dr("Status")), EnumDirectPaymentAuditStatus), _
                                                                        New Date(CLng(dr("CreationDate")), DateTimeKind.Utc), _
                                                                        New Date(CLng(dr("LastModifiedDate")), DateTimeKind.Utc))

                        ' Add is called once per row read, in the order the procedure returns the
                        ' rows.
                        DirectPaymentAuditsRef.Add(DirectPaymentAuditRef)
                    Loop

                    dr.Close()

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudits", "The stored procedure Billing_DirectPaymentAuditsGet executed successfully.")

                    res.SetResponse(Response.ResponseStatus.Success, Response.ResponseId.DatabaseProcedureSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentAuditsGet")
                End If
            Catch ex As SqlException


                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudits", "The stored procedure Billing_DirectPaymentAuditsGet failed with the following exceptions...")
                res.SetResponse(Response.ResponseStatus.Failure, Response.ResponseId.DatabaseProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentAuditsGet")


                Dim exError As SqlError
                For Each exError In ex.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDirectPaymentAudits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exError.Procedure, exError.Number, exError.Message))

                Next

                res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DirectPaymentAudit's for Account Id: {0}: {1}", AccountId, ex.StackTrace)

            Finally
                If Not dr Is Nothing Then
                    dr.Dispose()
                End If
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

            Return res
        End Function
        ''' <summary>
        ''' Inserts only records whose IsNew flag is set. For any other record no connection is
        ''' opened and the returned Result has no response set. The new identity comes back through
        ''' RecordId and goes into the result with SetInteger. This method does not assign that
        ''' identity to DirectPaymentAuditRef.
        ''' </summary>
        Friend Shared Function Save(ByRef DirectPaymentAuditRef As DirectPaymentAudit) As Response.Result
            Dim res As New Response.Result
            Dim cn As New System.Data.SqlClient.SqlConnection
            Dim RecordId As Integer
            Dim sbProcParams As New System.Text.StringBuilder
            Dim pId As Integer = 0

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save DirectPaymentAudit data to the database.")

            If DirectPaymentAuditRef.IsNew Then
                cn.ConnectionString = Billing.Data.BillingData.GetInstance.GetConnStr()

                Try

                    'Note: Build the parameter string for logging purposes in case an error occurs.
                    sbProcParams.AppendFormat("(@AccountId: {0}, @CreditCardId: {1}, ", DirectPaymentAuditRef.AccountId, DirectPaymentAuditRef.CreditCardId)
                    ' The string is built before the connection opens, so it is ready for the
                    ' debug log and does not depend on a successful open.
                    sbProcParams.AppendFormat("@CardNumber: {0}, @CardTypeName: {1}, ", DirectPaymentAuditRef.CardNumber, DirectPaymentAuditRef.CardTypeName)
                    ' Dates travel to the database as tick counts, the same form the readers turn
                    ' back into UTC dates.
                    sbProcParams.AppendFormat("@TransactionDateTime: {0}, @Amount: {1}, ", DirectPaymentAuditRef.TransactionDateTimeUTC.Ticks, DirectPaymentAuditRef.Amount)
                    ' The enums are formatted by name here, but they are sent as bytes in the call
                    ' below.
                    sbProcParams.AppendFormat("@TransactionType: {0}, @Status: {1}, ", DirectPaymentAuditRef.TransactionType, DirectPaymentAuditRef.Status)
                    sbProcParams.AppendFormat("@CreationDate: {0})", DirectPaymentAuditRef.CreationDateUTC.Ticks)

                    cn.Open()

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_DirectPaymentAuditAdd with parameters {0}.", sbProcParams.ToString))

                    ' RecordId and pId are ByRef outputs filled by the wrapper. Only CreationDate
                    ' is passed, not LastModifiedDate.
                    Dim intRes As Integer = BillingDB.Billing_DirectPaymentAuditAdd(cn, DirectPaymentAuditRef.AccountId, DirectPaymentAuditRef.CreditCardId, DirectPaymentAuditRef.CardNumber, DirectPaymentAuditRef.CardTypeName, _
                    DirectPaymentAuditRef.TransactionDateTimeUTC.Ticks, DirectPaymentAuditRef.Amount, CByte(DirectPaymentAuditRef.TransactionType), CByte(DirectPaymentAuditRef.Status), DirectPaymentAuditRef.CreationDateUTC.Ticks, RecordId, pId)

                    If intRes = 0 Then

                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DirectPaymentAuditAdd executed successfully.")

                        res.SetResponse(Response.ResponseStatus.Success, Response.ResponseId.DatabaseProcedureSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentAuditAdd")

                        ' The identity is returned through the result. A caller that needs it must
                        ' read it from res, because the object is not updated here.
                        res.SetInteger(RecordId)

                        ' Clearing IsNew makes a repeated Save return without touching the
                        ' database, so it cannot insert a second row. On failure both flags stay
                        ' set and the insert can be attempted again.
                        DirectPaymentAuditRef.IsNew = False
                        DirectPaymentAuditRef.IsDirty = False
                    End If

                Catch ex As SqlException

                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DirectPaymentAuditAdd failed with the following exceptions...")
                    res.SetResponse(Response.ResponseStatus.Failure, Response.ResponseId.DatabaseProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentAuditAdd")

                    Dim exError As SqlError
                    For Each exError In ex.Errors
                        Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exError.Procedure, exError.Number, exError.Message))
                    Next

                    ' Unlike the readers, this message puts both the exception message and the
                    ' stack trace into AdvancedErrors.
                    res.AdvancedErrors = String.Format("An exception occurred while attempting to add a DirectPaymentAudit: {0}:- {1}", ex.Message, ex.StackTrace)

                Finally
                    ' The same close-only-if-open rule as the readers applies. Because this block
                    ' sits inside the IsNew check, it runs only when an insert was attempted.
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try

            End If

            Return res
        End Function

        ''' <summary>
        ''' Deletes by DirectPaymentAuditId whether or not the record is new, so a record built by
        ''' Create that was never saved sends id -1. The object is left untouched and its IsNew and
        ''' IsDirty flags do not change. Success depends only on the wrapper returning 0.
        ''' </summary>
        Friend Shared Function Delete(ByRef DirectPaymentAuditRef As DirectPaymentAudit) As Response.Result
            Dim res As New Response.Result
            Dim cn As New System.Data.SqlClient.SqlConnection
            Dim pId As Integer = 0

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a DirectPaymentAudit from the database.")

            cn.ConnectionString = Billing.Data.BillingData.GetInstance.GetConnStr()

            Try
                cn.Open()

                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_DirectPaymentAuditDelete with parameters (@DirectPaymentAuditId: {0}).", DirectPaymentAuditRef.DirectPaymentAuditId))

                ' pId is passed by reference but is not read afterwards.
                Dim intRes As Integer = BillingDB.Billing_DirectPaymentAuditDelete(cn, DirectPaymentAuditRef.DirectPaymentAuditId, pId)

                If intRes = 0 Then

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_DirectPaymentAuditDelete executed successfully.")

                    res.SetResponse(Response.ResponseStatus.Success, Response.ResponseId.DatabaseProcedureSuccess, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentAuditDelete")
                End If
            Catch ex As SqlException

                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_DirectPaymentAuditDelete failed with the following exceptions...")

                res.SetResponse(Response.ResponseStatus.Failure, Response.ResponseId.DatabaseProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentAuditDelete")

                Dim exError As SqlError
                For Each exError In ex.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exError.Procedure, exError.Number, exError.Message))
                Next
                ' Only the stack trace goes into AdvancedErrors. The individual server errors were
                ' logged above.
                res.AdvancedErrors = String.Format("An exception occurred while attempting to delete a DirectPaymentAudit: {0}", ex.StackTrace)
            Finally
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return res
        End Function

#End Region

    End Class
End Namespace
