' Loads, stores and removes form-based payment gateway records through BillingDB stored
' procedures, and reports each outcome as a Result instead of throwing. GetInstance hands out one
' shared engine. Every data method opens its own SqlConnection from HelmData's connection string,
' calls one stored procedure, treats a return code of 0 as success, and passes each row's columns
' to the FormBasedPaymentGateway constructor. Save chooses between insert and update from the
' object's IsNew and IsDirty flags and clears both flags on success. Dates go to and from the
' database as UTC tick counts stored as Long.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Namespace Billing
''' <summary>
''' Keeps no per-call state. The cached instance is the only shared field, so one engine object
''' serves every caller of GetInstance.
''' </summary>
Public Class FormBasedPaymentGatewayEngine

    'a private static reference to the singleton instance of the object
    Private Shared _engine As FormBasedPaymentGatewayEngine

    'the class name to be used in logging
    Private Const CLASS_NAME As String = "FormBasedPaymentGatewayEngine"

    ''' <summary>
    ''' Friend limits construction to this assembly, so callers outside it must go through
    ''' GetInstance.
    ''' </summary>
    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
    End Sub

    Public Shared Function GetInstance() As FormBasedPaymentGatewayEngine

        ' The instance is built on the first request and kept in _engine, so every later call
        ' returns that same object.
        If (_engine Is Nothing) Then
            _engine = New FormBasedPaymentGatewayEngine()
        End If
        GetInstance = _engine

    End Function

    ''' <summary>
    ''' Builds a gateway object from the arguments and asks that object to persist itself. The new
    ''' object is handed back through FormBasedPaymentGatewayRef even when saving fails. Any
    ''' exception, not only a SqlException, is caught and turned into a Failure Result, so this
    ''' method does not throw for errors raised inside the Try.
    ''' </summary>
    Public Function Create(ByVal AccountId As Integer, ByVal FormBasedPaymentGatewayId As Integer, ByVal GatewayName As String, _
                           ByVal GatewayURL As String, ByVal GatewayTestURL As String, ByVal SuccessField As String, _
                           ByVal SuccessValue As String, ByVal TransactionCodeField As String, _
                           ByVal GatewayType As String, ByVal PlugInGuid As Guid, ByVal DllRequired As Boolean, ByVal ReturnedPaymentRefField As String, ByRef FormBasedPaymentGatewayRef As FormBasedPaymentGateway) As Result

        Dim Result As Result = Nothing
        ' Read once and passed as both the creation and the last-modified date, so a new gateway
        ' starts with the two timestamps equal.
        Dim newCreationDate As DateTime = DateTime.UtcNow

        Try
            ' PlugInGuid is passed in its string form, which matches the read methods, where the
            ' PlugInGuid column is cast to String.
            FormBasedPaymentGatewayRef = New FormBasedPaymentGateway(AccountId, FormBasedPaymentGatewayId, GatewayName, GatewayURL, GatewayTestURL, SuccessField, SuccessValue, _
                                                                     TransactionCodeField, GatewayType, PlugInGuid.ToString, DllRequired, ReturnedPaymentRefField, newCreationDate, newCreationDate)
            ' The outcome is decided by the object's own Save, and its Result is returned
            ' unchanged apart from the log line below.
            Result = FormBasedPaymentGatewayRef.Save()

            If (Result.Status = ResponseStatus.Success) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created FormBasedPaymentGateway '{0}'.", FormBasedPaymentGatewayId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create FormBasedPaymentGateway '{0}'.", FormBasedPaymentGatewayId))
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a FormBasedPaymentGateway.", ex.Message))
            ' A fresh Result is built here because the exception may come from the constructor,
            ' before Save has returned anything.
            Result = New Result()
            Result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            ' The log line above records only the exception message, while the full stack trace
            ' goes back to the caller in AdvancedErrors.
            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a FormBasedPaymentGateway: {0}.", ex.StackTrace)
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Removes one gateway by its FormBasedPaymentGatewayId. Only a SqlException is caught. Other
    ''' exceptions reach the caller, although the Finally block still closes the connection.
    ''' </summary>
    Public Function Delete(ByRef FormBasedPaymentGatewayRef As FormBasedPaymentGateway) As Result

        Dim Result As New Result
        Dim Connection1 As New SqlConnection, retVal As Integer
        Dim myError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a FormBasedPaymentGateway from the database.")

        ' The connection string is assigned outside the Try, so an exception raised while getting
        ' it is not turned into a Result.
        Connection1.ConnectionString = HelmData.GetInstance.GetConnStr()
        Try
            Connection1.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure Billing_FormBasedPaymenGatewayDelete with parameters (@FormBasedPaymentGatewayId: {0}).", _
                FormBasedPaymentGatewayRef.Name))
            ' Only a return code of 0 sets a response. Any other code matches no Case, so the
            ' Result is returned as New Result made it, with no SetResponse call. retVal is filled
            ' by the call but is not read here.
            Select Case BillingDB.Billing_FormBasedPaymentGatewayDelete(Connection1, FormBasedPaymentGatewayRef.FormBasedPaymentGatewayId, retVal)

                Case 0
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_FormBasedPaymenGatewayDelete executed successfully.")
                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                "storedprocedurename=Billing_FormBasedPaymenGatewayDelete")
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_FormBasedPaymenGatewayDelete failed with the following exceptions...")
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                               "storedprocedurename=Billing_FormBasedPaymenGatewayDelete")
            ' Every SqlError in the exception is logged on its own, so several server errors
            ' raised together all appear in the log.
            For Each myError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, _
                            myError.Number, myError.Message))
            Next

            ' AdvancedErrors carries only the stack trace. The individual SqlError details go to
            ' the log, not to the caller.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Order: {0}", ex.StackTrace)

        Finally
            ' The connection is closed and disposed only when it is open at this point, which
            ' covers success and failures after Open returned.
            If (Connection1.State = ConnectionState.Open) Then
                Connection1.Close()
                Connection1.Dispose()
            End If
        End Try

        Delete = Result

    End Function

    ''' <summary>
    ''' Reads one gateway by id into FormBasedPaymentGatewayRef. A return code other than 0 leaves
    ''' both the Result and the reference untouched.
    ''' </summary>
    Public Function GetFormBasedPaymentGateway(ByVal FormBasedPaymentGatewayId_param As Integer, ByRef FormBasedPaymentGatewayRef As FormBasedPaymentGateway) As Result

        Dim Result As New Result
        Dim Connection1 As New SqlConnection
        Dim Reader1 As IDataReader = Nothing
        Dim myError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateway", "Attempting to retrieve Form Based Payment Gateways from the database.")


        Connection1.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            Connection1.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateway", _
                      String.Format("Executing stored procedure Billing_FormBasedPaymentGatewayGet with parameters - FormPasedPaymentGatewayId {0}", FormBasedPaymentGatewayId_param))
            ' Reader1 is filled by the BillingDB call and stays Nothing if the call throws first.
            ' The Finally block checks for Nothing for this reason.
            Select Case BillingDB.Billing_FormBasedPaymentGatewayGet(Connection1, FormBasedPaymentGatewayId_param, Reader1)

                Case 0
                    ' Try to read the record.
                    If Reader1.Read Then
                        ' Only the first row is read. If no row comes back, the method still
                        ' reports Success and FormBasedPaymentGatewayRef keeps whatever the caller
                        ' passed in. The dates are stored as Long tick counts and rebuilt as UTC.
                        ' For example, 864000000000 ticks is exactly one day after
                        ' DateTime.MinValue (10,000,000 ticks per second times 86,400 seconds). A
                        ' NULL in any column makes CType throw InvalidCastException. The
                        ' SqlException handler does not catch that, so it reaches the caller after
                        ' Finally runs.
                        FormBasedPaymentGatewayRef = New FormBasedPaymentGateway(CType(Reader1("AccountId"), Integer), CType(Reader1("FormBasedPaymentGatewayId"), Integer), _
                                                                                CType(Reader1("GatewayName"), String), CType(Reader1("GatewayURL"), String), _
                                                                                CType(Reader1("GatewayTestURL"), String), CType(Reader1("SuccessField"), String), _
                                                                                CType(Reader1("SuccessValue"), String), CType(Reader1("TransactionCodeField"), String), _
                                                                                CType(Reader1("GatewayType"), String), CType(Reader1("PlugInGuid"), String), _
                                                                                CType(Reader1("DllRequired"), Boolean), CType(Reader1("ReturnedPaymentRefField"), String), _
                                                                                New DateTime(CType(Reader1("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(Reader1("LastModifiedDate"), Long), DateTimeKind.Utc))

                        ' The reader is closed here once its row has been taken. The Finally block
                        ' still disposes it, which also covers the no-row case where this line is
                        ' skipped.
                        Reader1.Close()
                    End If
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateway", "The stored procedure Billing_FormBasedPaymentGatewayGet executed successfully.")
                    ' Success is reported whenever the procedure returned 0, whether or not a row
                    ' was found.
                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                "storedprocedurename=Billing_FormBasedPaymentGatewayGet")
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateway", "The stored procedure Billing_FormBasedPaymentGatewayGet failed with the following exceptions...")
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                               "storedprocedurename=Billing_FormBasedPaymentGatewayGet")
            For Each myError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateway", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, _
                            myError.Number, myError.Message))
            Next
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve FormBasedPaymentGateway (FormBasedPaymentGatewayId: {0} : {1}", FormBasedPaymentGatewayId_param, _
                            ex.StackTrace)
        Finally
            ' Disposing the reader before the connection releases it on every path, including
            ' exceptions that are not SqlException.
            If (Reader1 IsNot Nothing) Then
                Reader1.Dispose()
            End If
            If (Connection1.State = ConnectionState.Open) Then
                Connection1.Close()
                Connection1.Dispose()
            End If
        End Try

        GetFormBasedPaymentGateway = Result

    End Function

    ''' <summary>
    ''' Passes -1 as the account id. Which gateways that selects is decided by the
    ''' Billing_FormBasedPaymentGatewaysGet stored procedure.
    ''' </summary>
    Public Function GetFormBasedPaymentGateways(ByRef FormBasedPaymentGatewaysRef As FormBasedPaymentGatewayCollection) As Result

        Return GetFormBasedPaymentGateways(-1, FormBasedPaymentGatewaysRef)

    End Function


    ''' <summary>
    ''' Appends one gateway per returned row to the caller's collection, which must already exist.
    ''' Items already in the collection are kept, so calling twice with the same collection holds
    ''' both result sets.
    ''' </summary>
    Public Function GetFormBasedPaymentGateways(ByVal AccountId As Integer, ByRef FormBasedPaymentGatewaysRef As FormBasedPaymentGatewayCollection) As Result

        Dim Result As New Result
        Dim Connection1 As New SqlConnection
        Dim Reader1 As IDataReader = Nothing, myFormBasedPaymentGateway As FormBasedPaymentGateway
        Dim myError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateways", "Attempting to retrieve Orders from the database.")


        Connection1.ConnectionString = HelmData.GetInstance.GetConnStr()
        Try
            Connection1.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateways", _
                      String.Format("Executing stored procedure Billing_OrdersGet with No parameters."))
            ' As in the single-row read, a non-zero return code leaves the Result without a
            ' response and adds nothing to the collection.
            Select Case BillingDB.Billing_FormBasedPaymentGatewaysGet(Connection1, AccountId, Reader1)

                Case 0
                    ' Each row is built exactly as in GetFormBasedPaymentGateway. If a
                    ' SqlException occurs partway through, the gateways already added stay in the
                    ' collection while the Result reports Failure.
                    While Reader1.Read
                        myFormBasedPaymentGateway = New FormBasedPaymentGateway(CType(Reader1("AccountId"), Integer), CType(Reader1("FormBasedPaymentGatewayId"), Integer), _
                                                                                CType(Reader1("GatewayName"), String), CType(Reader1("GatewayURL"), String), _
                                                                                CType(Reader1("GatewayTestURL"), String), CType(Reader1("SuccessField"), String), _
                                                                                CType(Reader1("SuccessValue"), String), CType(Reader1("TransactionCodeField"), String), _
                                                                                CType(Reader1("GatewayType"), String), CType(Reader1("PlugInGuid"), String), _
                                                                                CType(Reader1("DllRequired"), Boolean), CType(Reader1("ReturnedPaymentRefField"), String), _
                                                                                New DateTime(CType(Reader1("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(Reader1("LastModifiedDate"), Long), DateTimeKind.Utc))

                        FormBasedPaymentGatewaysRef.Add(myFormBasedPaymentGateway)

                    End While
                    ' The reader is closed explicitly after the last row, and the Finally block
                    ' disposes it as well.
                    Reader1.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateways", "The stored procedure Billing_OrdersGet executed successfully.")
                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                "storedprocedurename=OrdersGet")
            End Select

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateways", "The stored procedure Billing_OrdersGet failed with the following exceptions...")
            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                               "storedprocedurename=Billing_OrdersGet")
            For Each myError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGateways", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, _
                            myError.Number, myError.Message))
            Next
            ' The message carries only the stack trace. The individual server errors are in the
            ' log lines written above.
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve FormBasedPaymentGateways: {0}", ex.StackTrace)
        Finally
            ' The cleanup order matches the single-row read: reader first, then the connection,
            ' and the connection only if it is still open.
            If (Reader1 IsNot Nothing) Then
                Reader1.Dispose()
            End If
            If (Connection1.State = ConnectionState.Open) Then
                Connection1.Close()
                Connection1.Dispose()
            End If
        End Try

        GetFormBasedPaymentGateways = Result

    End Function

    ''' <summary>
    ''' Writes the gateway to the database. An insert is done when IsNew is set, an update when only
    ''' IsDirty is set. If neither flag is set, no connection is opened and the Result comes back
    ''' with no SetResponse call. On success, both flags are cleared so that a repeat call does
    ''' nothing.
    ''' </summary>
    Public Function Save(ByRef FormBasedPaymentGatewayRef As FormBasedPaymentGateway) As Result

        Dim result As New Result
        Dim Connection1 As New SqlConnection()
        ' paramSyntax is built only for the debug log and is never passed to a stored procedure.
        Dim paramSyntax As New StringBuilder
        Dim retVal As Integer
        Dim newId As Integer
        Dim myError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save FormBasedPaymentGateway data to the database.")

        ' IsNew is checked first, so a new object is always inserted, whatever its IsDirty value.
        If (FormBasedPaymentGatewayRef.IsNew) Then
            Connection1.ConnectionString = HelmData.GetInstance.GetConnStr()
            Try
                paramSyntax.AppendFormat("(@FormBasedPaymentGatewayId: {0}, @GatewayName: {1}, @GatewayURL {2}, @SuccessField {3}, SuccessValue {4}, @TransactionCodeField {5} ", _
                                         FormBasedPaymentGatewayRef.FormBasedPaymentGatewayId, FormBasedPaymentGatewayRef.Name, FormBasedPaymentGatewayRef.GatewayURL, FormBasedPaymentGatewayRef.SuccessField, FormBasedPaymentGatewayRef.SuccessValue, _
                                         FormBasedPaymentGatewayRef.TransactionCodeField)
                paramSyntax.AppendFormat("CreationDate: {0})", FormBasedPaymentGatewayRef.CreationDateUTC.Ticks)

                Connection1.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_FormBasedPaymentGatewayAdd with parameters {0}.", paramSyntax.ToString))
                ' The insert does not pass FormBasedPaymentGatewayId or GatewayType. The id
                ' assigned by the database comes back through newId. retVal is filled but not read
                ' here.
                Select Case BillingDB.Billing_FormBasedPaymentGatewayAdd(Connection1, FormBasedPaymentGatewayRef.Name, FormBasedPaymentGatewayRef.GatewayURL, _
                                                                         FormBasedPaymentGatewayRef.GatewayTestURL, FormBasedPaymentGatewayRef.SuccessField, _
                                                                         FormBasedPaymentGatewayRef.SuccessValue, FormBasedPaymentGatewayRef.TransactionCodeField, _
                                                                        FormBasedPaymentGatewayRef.AccountId, FormBasedPaymentGatewayRef.PlugInGuid, FormBasedPaymentGatewayRef.DllRequired, FormBasedPaymentGatewayRef.ReturnedPaymentRefField, _
                                                                        FormBasedPaymentGatewayRef.CreationDateUTC.Ticks, newId, retVal)
                    Case 0
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_FormBasedPaymentGatewayAdd executed successfully.")
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                               "storedprocedurename=Billing_FormBasedPaymentGatewayAdd")
                        ' The new id is returned only inside the Result. The object's
                        ' FormBasedPaymentGatewayId property is not changed by this method, so
                        ' callers needing the stored id must read it from the Result.
                        result.SetInteger(newId)
                        ' Set IsNew to false as we have now successfully added the gateway details to the database.
                        FormBasedPaymentGatewayRef.IsNew = False
                        ' Set Dirty to false as we have now successfully saved the gateway details in the database.
                        FormBasedPaymentGatewayRef.IsDirty = False
                End Select

            Catch ex As SqlException
                ' 2627 and 2601 are SQL Server's duplicate-key error numbers, raised for a unique
                ' constraint and a unique index. Either one is reported with the
                ' BillingFormBasedPaymentGatewayError response instead of the Generic one.
                If (ex.Number = 2627) Or (ex.Number = 2601) Then
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Tried to add a duplicate formbasedpaymentgateway")
                    ' The duplicate path skips the per-error logging and leaves AdvancedErrors
                    ' unset. Callers can only tell the cases apart by the response type, since
                    ' both are Failure with code 3.
                    result.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError", "storedprocedurename=Billing_FormBasedPaymentGatewayAdd")
                Else
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_FormBasedPaymentGatewayAdd failed with the following exceptions...")
                    result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                       "storedprocedurename=Billing_FormBasedPaymentGatewayAdd")
                    For Each myError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, _
                                    myError.Number, myError.Message))
                    Next
                    ' Unlike the read and delete methods, this message includes ex.Message as well
                    ' as the stack trace.
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add an FormBasedPaymentGateway: {0} :- {1}", ex.Message, ex.StackTrace)
                End If

            Finally
                ' As in the other methods, cleanup runs only when the connection reached the open
                ' state.
                If Connection1.State = ConnectionState.Open Then
                    Connection1.Close()
                    Connection1.Dispose()
                End If
            End Try

        ElseIf (FormBasedPaymentGatewayRef.IsDirty) Then

            ' This branch is reached only for a gateway that is already stored and has been
            ' changed since it was loaded or last saved.
            Connection1.ConnectionString = HelmData.GetInstance.GetConnStr()
            Try
                ' The logged parameters are a subset of those sent below and exist only for the
                ' debug message.
                paramSyntax.AppendFormat("(@FormBasedPaymentGatewayId: {0}, @GatewayName: {1}, @TransactionCodeField {2} ", FormBasedPaymentGatewayRef.FormBasedPaymentGatewayId, _
                                         FormBasedPaymentGatewayRef.Name, FormBasedPaymentGatewayRef.TransactionCodeField)

                paramSyntax.AppendFormat("CreationDate: {0})", FormBasedPaymentGatewayRef.CreationDateUTC.Ticks)

                Connection1.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_FormBasedPaymentGatewayUpdate with parameters {0}.", paramSyntax.ToString))
                ' The update sends the object's current LastModifiedDateUTC ticks, which this
                ' method neither sets nor refreshes. AccountId, GatewayType, PlugInGuid and
                ' CreationDate are not passed, so this call cannot change them.
                Select Case BillingDB.Billing_FormBasedPaymentGatewayUpdate(Connection1, FormBasedPaymentGatewayRef.FormBasedPaymentGatewayId, FormBasedPaymentGatewayRef.Name, _
                                                                             FormBasedPaymentGatewayRef.TransactionCodeField, FormBasedPaymentGatewayRef.GatewayURL, _
                                                                             FormBasedPaymentGatewayRef.GatewayTestURL, FormBasedPaymentGatewayRef.SuccessField, _
                                                                             FormBasedPaymentGatewayRef.SuccessValue, FormBasedPaymentGatewayRef.DllRequired, FormBasedPaymentGatewayRef.ReturnedPaymentRefField, _
                                                                            FormBasedPaymentGatewayRef.LastModifiedDateUTC.Ticks, retVal)
                    Case 0
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_FormBasedPaymentGatewayUpdate executed successfully.")
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                               "storedprocedurename=Billing_FormBasedPaymentGatewayUpdate")
                        ' The existing id is placed in the Result, so callers read it from the
                        ' same place after an update as after an insert.
                        result.SetInteger(FormBasedPaymentGatewayRef.FormBasedPaymentGatewayId)
                        ' Set IsNew to false as the gateway details are now stored in the database.
                        FormBasedPaymentGatewayRef.IsNew = False
                        ' Set Dirty to false as we have now successfully updated the gateway details in the database.
                        FormBasedPaymentGatewayRef.IsDirty = False
                End Select

            Catch ex As SqlException
                ' Only 2627 is checked in this branch. Any other number, 2601 included, takes the
                ' generic path, which logs every SqlError.
                If ex.Number = 2627 Then
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Tried to add a duplicate formbasedpaymentgateway")
                    result.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError", "storedprocedurename=Billing_FormBasedPaymentGatewayUpdate")
                Else
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_FormBasedPaymentGatewayUpdate failed with the following exceptions...")
                    result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                       "storedprocedurename=Billing_FormBasedPaymentGatewayUpdate")
                    For Each myError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, _
                                    myError.Number, myError.Message))
                    Next

                    ' Both the exception message and the stack trace are returned, matching the
                    ' insert branch.
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update a FormBasedPaymentGateway: {0} :- {1}", ex.Message, ex.StackTrace)
                End If

            Finally
                If Connection1.State = ConnectionState.Open Then
                    Connection1.Close()
                    Connection1.Dispose()
                End If
            End Try
        End If
        ' When neither flag was set, this returns the untouched Result created at the top of the
        ' method.
        Save = result
    End Function

End Class
End Namespace
