' Keeps one shared engine that moves direct payment gateway records between DirectPaymentGateway
' objects and the database through BillingDB stored-procedure wrappers. Delete, the two readers
' and Save each build their own SqlConnection from HelmData's connection string and call one
' BillingDB routine. A zero return becomes a Success Result with code 2, and a SqlException
' becomes a Failure Result with code 3 plus one log line per SqlError. The Finally block closes
' the connection. Reads rebuild objects from reader columns and turn stored Long tick counts into
' UTC DateTime values. Save picks an add or update procedure from the object's IsNew and IsDirty
' flags. Create builds a fresh object and hands persistence to that object's own Save.
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics.Log
Imports SOLTAVIK.Helm.Response
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Text
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Data

Namespace Billing

    Public Class DirectPaymentGatewayEngine

        Private Const CLASS_NAME As String = "DirectPaymentGatewayEngine"
        ''' <summary>
        ''' Holds the instance handed out by GetInstance; it is Nothing until GetInstance is first
        ''' called.
        ''' </summary>
        Private Shared _engine As DirectPaymentGatewayEngine

        ''' <summary>
        ''' Friend, so code outside this assembly gets the engine only through GetInstance;
        ''' construction does nothing but write a debug log entry.
        ''' </summary>
        Friend Sub New()
            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' Creates the instance on the first call and returns that same object on every later call.
        ''' </summary>
        Public Shared Function GetInstance() As DirectPaymentGatewayEngine
            If (_engine Is Nothing) Then
                _engine = New DirectPaymentGatewayEngine()
            End If
            Return _engine
        End Function

        ''' <summary>
        ''' Sets DirectPaymentGatewayRef before saving, so the caller holds the new object even when
        ''' Save fails or throws. The returned Result is whatever the object's own Save reports.
        ''' </summary>
        Public Function Create(ByVal AccountId As Integer, ByVal DirectPaymentGatewayId As Integer, _
                               ByVal DisplayName As String, ByVal GatewayGuid As String, _
                               ByVal Enabled As Boolean, ByRef DirectPaymentGatewayRef As DirectPaymentGateway) As Result
            Dim Ret As Result = Nothing
            ' Read once so CreationDate and LastModifiedDate get identical values rather than
            ' values a few ticks apart.
            Dim dtNow As DateTime = DateTime.UtcNow

            Try
                DirectPaymentGatewayRef = New DirectPaymentGateway(AccountId, DirectPaymentGatewayId, DisplayName, GatewayGuid, Enabled, dtNow, dtNow)
                Ret = DirectPaymentGatewayRef.[Save]()
                ' Only the log message differs between the two outcomes; the Result from the
                ' object's Save is returned as it came back.
                If (Ret.Status = ResponseStatus.Success) Then
                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created DirectPaymentGateway '{0}'.", DirectPaymentGatewayId))
                Else
                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create DirectPaymentGateway '{0}'.", DirectPaymentGatewayId))
                End If
            Catch e As Exception
                ' Any exception type lands here, not only SqlException, and becomes a Failure
                ' Result with code 1. The message goes to the log and the stack trace to
                ' AdvancedErrors.
                [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a DirectPaymentGateway.", e.Message))
                Ret = New Result()
                Ret.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                Ret.AdvancedErrors = String.Format("The following exception occurred while attempting to create a DirectPaymentGateway: {0}.", e.StackTrace)
            End Try

            Return Ret
        End Function

        ''' <summary>
        ''' Deletes by DirectPaymentGatewayId alone; no other property of the passed object is read
        ''' and the object is not changed. Success is set only when the BillingDB call returns 0;
        ''' for any other return the Result comes back as New Result() left it. Only SqlException is
        ''' caught, so other exceptions reach the caller after Finally runs.
        ''' </summary>
        Public Function Delete(ByRef DirectPaymentGatewayRef As DirectPaymentGateway) As Result
            Dim Ret As New Result()
            Dim cn As New SqlConnection()
            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a DirectPaymentGateway from the database.")
            ' The connection string is fetched from the HelmData singleton on every call, so each
            ' call works on its own short-lived connection.
            cn.ConnectionString = HelmData.GetInstance.GetConnStr()
            Try
                cn.Open()
                Dim retVal As Integer
                Dim nRets As Integer
                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure Billing_DirectPaymenGatewayDelete with parameters (@DirectPaymentGatewayId: {0}).", DirectPaymentGatewayRef.DirectPaymentGatewayId))
                nRets = BillingDB.Billing_DirectPaymentGatewayDelete(cn, DirectPaymentGatewayRef.DirectPaymentGatewayId, retVal)

                If (nRets = 0) Then
                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_DirectPaymenGatewayDelete executed successfully.")
                    Ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymenGatewayDelete")
                End If

            Catch e As SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_DirectPaymenGatewayDelete failed with the following exceptions...")
                Ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymenGatewayDelete")
                Dim sqlErr As SqlError
                ' A SqlException can carry several SqlError entries; each is logged separately
                ' with its procedure, number and message.
                For Each sqlErr In e.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next
                Ret.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Order: {0}", e.StackTrace)
            Finally
                ' Runs on success, on SqlException and on any other exception; Close and Dispose
                ' are called only when State is Open.
                If (cn.State = ConnectionState.Open) Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Fetches one gateway by id and builds it from the first reader row only. If the procedure
        ''' returns 0 but yields no row, the status is still Success and DirectPaymentGatewayRef
        ''' keeps whatever the caller passed in, so Success alone does not show that a gateway was
        ''' found.
        ''' </summary>
        Public Function GetDirectPaymentGateway(ByVal DirectPaymentGatewayId_param As Integer, ByRef DirectPaymentGatewayRef As DirectPaymentGateway) As Result
            Dim Ret As New Result()
            Dim cn As New SqlConnection()
            Dim dr As IDataReader = Nothing

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateway", "Attempting to retrieve Form Based Payment Gateways from the database.")
            cn.ConnectionString = HelmData.GetInstance.GetConnStr()
            Try
                Dim nRets As Integer

                cn.Open()
                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateway", String.Format("Executing stored procedure Billing_DirectPaymentGatewayGet with parameters - FormPasedPaymentGatewayId {0}", DirectPaymentGatewayId_param))
                ' dr is filled through a ByRef argument of the wrapper; it stays Nothing if the
                ' call throws before setting it, which the Finally check allows for.
                nRets = BillingDB.Billing_DirectPaymentGatewayGet(cn, DirectPaymentGatewayId_param, dr)
                If (nRets = 0) Then
                    If (dr.Read()) Then
                        ' The dates are stored as Long tick counts (100-nanosecond units since
                        ' DateTime.MinValue) and rebuilt with DateTimeKind.Utc. For example,
                        ' 864000000000 ticks is 86,400 seconds times 10,000,000, exactly one day
                        ' after MinValue. CType on a DBNull column throws InvalidCastException,
                        ' which is not a SqlException and so propagates.
                        DirectPaymentGatewayRef = New DirectPaymentGateway( _
                            CType(dr("AccountID"), Integer), _
                            CType(dr("DirectPaymentGatewayId"), Integer), _
                            CType(dr("DisplayName"), String), _
                            CType(dr("GatewayGuid"), String), _
                            CType(dr("Enabled"), Boolean), _
                            New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc), _
                            New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' Closed here only when a row was read; the Dispose in Finally covers the
                        ' reader on every path.
                        dr.Close()
                    End If
                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateway", "The stored procedure Billing_DirectPaymentGatewayGet executed successfully.")
                    Ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentGatewayGet")
                End If

            Catch e As SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateway", "The stored procedure Billing_DirectPaymentGatewayGet failed with the following exceptions...")
                Ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentGatewayGet")
                Dim sqlErr As SqlError
                For Each sqlErr In e.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateway", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next
                Ret.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DirectPaymentGateway (DirectPaymentGatewayId: {0} : {1}", DirectPaymentGatewayId_param, e.StackTrace)
            Finally
                ' The reader is released before its connection closes; dr is still Nothing when
                ' the wrapper threw before handing one back.
                If Not dr Is Nothing Then
                    dr.Dispose()
                End If
                If (cn.State = ConnectionState.Open) Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Forwards -1 as AccountId to the account-taking overload; which rows that value selects
        ''' is decided by the BillingDB call it reaches.
        ''' </summary>
        Public Function GetDirectPaymentGateways(ByRef DirectPaymentGatewaysRef As DirectPaymentGatewayCollection) As Result
            Return GetDirectPaymentGateways(-1, DirectPaymentGatewaysRef)
        End Function

        ''' <summary>
        ''' Appends one new DirectPaymentGateway per returned row to the caller's collection. The
        ''' collection must already exist because Add is called on it directly. Existing items are
        ''' kept, so two calls with the same collection leave each row in it twice. Zero rows still
        ''' give Success with the collection unchanged.
        ''' </summary>
        Public Function GetDirectPaymentGateways(ByVal AccountId As Integer, ByRef DirectPaymentGatewaysRef As DirectPaymentGatewayCollection) As Result
            Dim Ret As New Result()
            Dim cn As New SqlConnection()
            Dim gatewayItem As DirectPaymentGateway
            Dim dr As IDataReader = Nothing

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateways", "Attempting to retrieve Orders from the database.")
            cn.ConnectionString = HelmData.GetInstance.GetConnStr()
            Try
                Dim nRets As Integer

                cn.Open()
                Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateways", String.Format("Executing stored procedure Billing_OrdersGet with No parameters."))
                nRets = BillingDB.Billing_DirectPaymentGatewaysGet(cn, AccountId, dr)
                If (nRets = 0) Then
                    ' Each row uses the same column mapping and tick-to-UTC conversion as
                    ' GetDirectPaymentGateway.
                    While (dr.Read())
                        gatewayItem = New DirectPaymentGateway( _
                            CType(dr("AccountID"), Integer), _
                            CType(dr("DirectPaymentGatewayId"), Integer), _
                            CType(dr("DisplayName"), String), _
                            CType(dr("GatewayGuid"), String), _
                            CType(dr("Enabled"), Boolean), _
                            New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc), _
                            New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' If a cast throws partway through, the rows added before it stay in the
                        ' collection.
                        DirectPaymentGatewaysRef.Add(gatewayItem)
                    End While
                    dr.Close()
                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateways", "The stored procedure Billing_OrdersGet executed successfully.")
                    Ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OrdersGet")
                End If

            Catch e As SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateways", "The stored procedure Billing_OrdersGet failed with the following exceptions...")
                Ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrdersGet")
                Dim sqlErr As SqlError
                For Each sqlErr In e.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDirectPaymentGateways", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next
                Ret.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DirectPaymentGateways: {0}", e.StackTrace)
            Finally
                If Not dr Is Nothing Then
                    dr.Dispose()
                End If
                If (cn.State = ConnectionState.Open) Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Saves the current state of the DirectPaymentGateway object to the database.
        ''' </summary>
        ''' <returns></returns>
        Public Function Save(ByRef DirectPaymentGatewayRef As DirectPaymentGateway) As Result
            ' IsNew selects the add procedure; otherwise IsDirty selects the update procedure.
            ' When neither flag is set, no connection is opened and the Result comes back with no
            ' response set. pRets only builds parameter text for the debug log.
            Dim Ret As New Result()
            Dim cn As New SqlConnection()
            Dim pRets As New StringBuilder()

            Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save DirectPaymentGateway data to the database.")

            ' IsNew is tested first, so an object that is both new and dirty is inserted, not
            ' updated.
            If (DirectPaymentGatewayRef.IsNew) Then
                cn.ConnectionString = HelmData.GetInstance.GetConnStr()
                Try
                    Dim pDirectPaymentGatewayId As Integer
                    Dim retVal As Integer
                    Dim nRets As Integer

                    ' The log text includes DirectPaymentGatewayId although the add call does not
                    ' send it; the id comes back from the call through pDirectPaymentGatewayId.
                    pRets.AppendFormat("(@DirectPaymentGatewayId: {0}, @AccountId: {1}, @DisplayName: {2}, @GatewayGuid {3}, @Enabled {4} ", _
                                                            DirectPaymentGatewayRef.DirectPaymentGatewayId, _
                                                            DirectPaymentGatewayRef.AccountId, _
                                                            DirectPaymentGatewayRef.DisplayName, _
                                                            DirectPaymentGatewayRef.GatewayGuid, _
                                                            DirectPaymentGatewayRef.Enabled)
                    pRets.AppendFormat("CreationDate: {0})", _
                                       DirectPaymentGatewayRef.CreationDateUTC.Ticks)
                    cn.Open()
                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_DirectPaymentGatewayAdd with parameters {0}.", pRets.ToString))

                    ' The literal False fills the Boolean parameter after Enabled. CreationDateUTC
                    ' is sent as its Long Ticks, the same form the readers turn back into a UTC
                    ' DateTime.
                    nRets = BillingDB.Billing_DirectPaymentGatewayAdd( _
                        cn, _
                        DirectPaymentGatewayRef.AccountId, _
                        DirectPaymentGatewayRef.DisplayName, _
                        DirectPaymentGatewayRef.GatewayGuid, _
                        DirectPaymentGatewayRef.Enabled, _
                        False, _
                        DirectPaymentGatewayRef.CreationDateUTC.Ticks, _
                        pDirectPaymentGatewayId, _
                        retVal)

                    If (nRets = 0) Then
                        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_DirectPaymentGatewayAdd executed successfully.")
                        Ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentGatewayAdd")
                        ' The new id reaches the caller only through the Result's integer, because
                        ' the object's own DirectPaymentGatewayId is not assigned here.
                        Ret.SetInteger(pDirectPaymentGatewayId)
                        ' The flags are cleared only on a 0 return, so a failed insert leaves the
                        ' object marked new and a later Save tries the insert again.
                        DirectPaymentGatewayRef.IsNew = False
                        DirectPaymentGatewayRef.IsDirty = False
                    End If

                Catch e As SqlException
                    [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_DirectPaymentGatewayAdd failed with the following exceptions...")
                    Ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentGatewayAdd")
                    Dim sqlErr As SqlError
                    For Each sqlErr In e.Errors
                        [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                    Next
                    Ret.AdvancedErrors = String.Format("An exception occurred while attempting to add an DirectPaymentGateway: {0}", e.StackTrace)
                Finally
                    If (cn.State = ConnectionState.Open) Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try

            ElseIf (DirectPaymentGatewayRef.IsDirty) Then
                ' Reached only for an object that is not new but is marked dirty.
                cn.ConnectionString = HelmData.GetInstance.GetConnStr()
                Try
                    Dim retVal As Integer
                    Dim nRets As Integer

                    pRets.AppendFormat("(@DirectPaymentGatewayId: {0}, @AccountId: {1}, @DisplayName: {2}, @GatewayGuid {3}, @Enabled {4} ", _
                                                            DirectPaymentGatewayRef.DirectPaymentGatewayId, _
                                                            DirectPaymentGatewayRef.AccountId, _
                                                            DirectPaymentGatewayRef.DisplayName, _
                                                            DirectPaymentGatewayRef.GatewayGuid, _
                                                            DirectPaymentGatewayRef.Enabled)
                    pRets.AppendFormat("CreationDate: {0})", _
                                       DirectPaymentGatewayRef.CreationDateUTC.Ticks)
                    cn.Open()
                    Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_DirectPaymentGatewayUpdate with parameters {0}.", pRets.ToString))

                    ' The row is found by DirectPaymentGatewayId, and AccountId and CreationDate
                    ' are not sent. The object's own LastModifiedDateUTC ticks are sent, so this
                    ' method sets no fresh modification time itself.
                    nRets = BillingDB.Billing_DirectPaymentGatewayUpdate( _
                        cn, _
                        DirectPaymentGatewayRef.DirectPaymentGatewayId, _
                        DirectPaymentGatewayRef.DisplayName, _
                        DirectPaymentGatewayRef.GatewayGuid, _
                        DirectPaymentGatewayRef.Enabled, _
                        False, _
                        DirectPaymentGatewayRef.LastModifiedDateUTC.Ticks, _
                        retVal)

                    If (nRets = 0) Then
                        Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_DirectPaymentGatewayUpdate executed successfully.")
                        Ret.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentGatewayUpdate")
                        ' Echoes the existing id, so both branches return the gateway id in the
                        ' Result's integer on success.
                        Ret.SetInteger(DirectPaymentGatewayRef.DirectPaymentGatewayId)
                        DirectPaymentGatewayRef.IsNew = False
                        ' As in the add branch, both flags stay set unless the call returned 0,
                        ' which leaves the pending change in place for another Save.
                        DirectPaymentGatewayRef.IsDirty = False
                    End If
                Catch e As SqlException
                    [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_DirectPaymentGatewayUpdate failed with the following exceptions...")
                    Ret.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DirectPaymentGatewayUpdate")
                    Dim sqlErr As SqlError
                    For Each sqlErr In e.Errors
                        [Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                    Next
                    Ret.AdvancedErrors = String.Format("An exception occurred while attempting to update an DirectPaymentGateway: {0}", e.StackTrace)
                Finally
                    If (cn.State = ConnectionState.Open) Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try
            End If
            Return Ret
        End Function
    End Class
End Namespace
