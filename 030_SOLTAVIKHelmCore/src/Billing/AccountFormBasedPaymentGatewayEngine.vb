' Stores and loads an account's form-based payment gateway settings through the stored procedures
' wrapped by BillingDB, all through one shared engine instance from GetInstance. Each data method
' opens its own SqlConnection from the HelmData connection string, calls one BillingDB procedure,
' and treats a return of 0 as success. The outcome goes back in a Response.Result, and SQL errors
' are not rethrown. Create builds a new entity stamped with the current UTC time and calls the
' entity's own Save. Save in this class validates the entity's callback IP addresses, then adds or
' updates it according to its IsNew and IsDirty flags. Dates are stored as Int64 tick counts and
' are rebuilt as UTC values when read back.
Imports System.Text
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Net

Namespace Billing
Public Class AccountFormBasedPaymentGatewayEngine
    ''' <summary>
    ''' Shared engine instance, created on the first GetInstance call and returned by every call
    ''' after that.
    ''' </summary>
    Private Shared _engine As AccountFormBasedPaymentGatewayEngine
    Private Const CLASS_NAME As String = "AccountFormBasedPaymentGatewayEngine"

    ''' <summary>
    ''' Private, so callers can get the engine only through GetInstance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Creates the engine on first use and hands back the same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As AccountFormBasedPaymentGatewayEngine
        If _engine Is Nothing Then
            _engine = New AccountFormBasedPaymentGatewayEngine()
        End If

        Return _engine
    End Function


#Region "General"

    ''' <summary>
    ''' Builds a gateway entity from the arguments and persists it through the entity's own Save,
    ''' handing the new object back through the ByRef parameter. The gateway name is passed as an
    ''' empty string. Any exception, not only SQL ones, is turned into an error result.
    ''' </summary>
    Public Function Create(ByVal AccountFormBasedPaymentGatewayId As Integer, ByVal AccountId As Integer, ByVal FormBasedPaymentGatewayId As Integer, ByVal DisplayName As String, ByVal Instructions As String, ByVal Enabled As Boolean, ByVal AuthorisedCallbackIP As String, ByVal TestMode As Boolean, ByRef AccountFormBasedPaymentGatewayRef As AccountFormBasedPaymentGateway) As Response.Result
        Dim result As Response.Result = Nothing
        ' One value fills both the creation and last-modified dates, so a newly created record
        ' starts with equal timestamps.
        Dim dateNow As DateTime = DateTime.UtcNow

        Try
            ' The reference is assigned before Save runs, so the caller gets the object back even
            ' when saving fails.
            AccountFormBasedPaymentGatewayRef = New AccountFormBasedPaymentGateway(AccountFormBasedPaymentGatewayId, AccountId, FormBasedPaymentGatewayId, DisplayName, Instructions, Enabled, AuthorisedCallbackIP, "", TestMode, dateNow, dateNow)
            result = AccountFormBasedPaymentGatewayRef.Save()

            ' Only the log message depends on the status; the Save result is returned unchanged
            ' either way.
            If result.Status = Response.ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created AccountFormBasedPaymentGateway '{0}'.", AccountFormBasedPaymentGatewayId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create AccountFormBasedPaymentGateway '{0}'.", AccountFormBasedPaymentGatewayId))
            End If
        Catch ex As Exception
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a AccountFormBasedPaymentGateway.", ex.Message))
            result = New Response.Result()
            ' Status code 1 marks the general exception path; the SQL failure paths in this class
            ' use 3, and their successes use 2.
            result.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a AccountFormBasedPaymentGateway: {0}.", ex.StackTrace)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only the entity's AccountFormBasedPaymentGatewayId is read; the entity itself is not
    ''' changed, and the caller's reference stays as it was after the row is removed.
    ''' </summary>
    Public Function Delete(ByRef AccountFormBasedPaymentGatewayRef As AccountFormBasedPaymentGateway) As Response.Result
        Dim result As New Response.Result()
        Dim costAccountFormBasedPaymentGatewayId As Integer
        Dim dbConn As New SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a AccountFormBasedPaymentGateway from the database.")
        ' Each call builds a fresh connection string and connection, so no connection is shared
        ' between calls or methods.
        dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            dbConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure Billing_FormBasedPaymenGatewayDelete with parameters (@AccountFormBasedPaymentGatewayId: {0}).", AccountFormBasedPaymentGatewayRef.AccountFormBasedPaymentGatewayId))

            ' Only a return of 0 leads to a success response. For any other value no SetResponse
            ' is made, and the result keeps the state of a new Response.Result.
            Dim sqlResult As Integer = BillingDB.Billing_Account_FormBasedPaymentGatewayDelete(dbConn, AccountFormBasedPaymentGatewayRef.AccountFormBasedPaymentGatewayId, costAccountFormBasedPaymentGatewayId)

            If sqlResult = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_FormBasedPaymenGatewayDelete executed successfully.")
                result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymenGatewayDelete")
            End If
        Catch sqlEx As SqlException
            ' Only SqlException is caught here, so any other exception reaches the caller after
            ' the Finally block has run.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_FormBasedPaymenGatewayDelete failed with the following exceptions...")
            result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymenGatewayDelete")

            For Each sqlErr As SqlError In sqlEx.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Order: {0}", sqlEx.StackTrace)
        Finally
            ' The connection is closed and disposed only when Open succeeded and left it open.
            If dbConn.State = ConnectionState.Open Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Loads one gateway row by id into the ByRef parameter. The gateway name is filled with an
    ''' empty string; only the list method reads it from the row.
    ''' </summary>
    Public Function GetAccountFormBasedPaymentGateway(ByVal AccountFormBasedPaymentGatewayId_param As Integer, ByRef AccountFormBasedPaymentGatewayRef As AccountFormBasedPaymentGateway) As Response.Result
        Dim result As New Response.Result()
        Dim dbConn As New SqlConnection()
        Dim reader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateway", "Attempting to retrieve Form Based Payment Gateways from the database.")

        dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            dbConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateway", String.Format("Executing stored procedure Billing_Account_FormBasedPaymentGatewayGet with parameters - FormPasedPaymentGatewayId {0}", AccountFormBasedPaymentGatewayId_param))

            ' BillingDB fills the reader through the ByRef argument, and the Finally block below
            ' disposes it.
            Dim sqlResult As Integer = BillingDB.Billing_Account_FormBasedPaymentGatewayGet(dbConn, AccountFormBasedPaymentGatewayId_param, reader)

            ' A success response is set whenever the procedure returns 0, even when no row comes
            ' back. In that case the ByRef entity is left exactly as the caller passed it, so
            ' callers must check it as well as the status.
            If sqlResult = 0 Then
                If reader.Read() Then

                    ' Each column is converted with CInt, CStr, CBool or CLng. A DBNull in any of
                    ' them throws InvalidCastException, which the SqlException handler does not
                    ' catch, so every column read here must be non-null.
                    AccountFormBasedPaymentGatewayRef = New AccountFormBasedPaymentGateway(CInt(reader("AccountFormBasedPaymentGatewayId")), _
                                                      CInt(reader("AccountId")), _
                                                      CInt(reader("FormBasedPaymentGatewayId")), _
                                                      CStr(reader("DisplayName")), _
                                                      CStr(reader("Instructions")), _
                                                        CBool(reader("Enabled")), _
                                                        CStr(reader("AuthorisedCallbackIP")), _
                                                        "", _
                                                        CBool(reader("TestMode")), _
                                                      New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), _
                                                        New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                    ' The reader is closed early only when a row was read; otherwise the Dispose
                    ' in Finally releases it.
                    reader.Close()
                End If

                ' Reached for both the found and not-found cases described above.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateway", "The stored procedure Billing_Account_FormBasedPaymentGatewayGet executed successfully.")
                result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymentGatewayGet")
            End If
        Catch sqlEx As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateway", "The stored procedure Billing_Account_FormBasedPaymentGatewayGet failed with the following exceptions...")
            result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymentGatewayGet")

            For Each sqlErr As SqlError In sqlEx.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateway", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve AccountFormBasedPaymentGateway (AccountFormBasedPaymentGatewayId: {0} : {1}", AccountFormBasedPaymentGatewayId_param, sqlEx.StackTrace)
        Finally
            ' The reader stays Nothing if the connection fails to open or BillingDB never assigns
            ' it, hence the check.
            If reader IsNot Nothing Then
                reader.Dispose()
            End If


            If dbConn.State = ConnectionState.Open Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Appends one entity per returned row for the given account to the ByRef collection, including
    ''' the gateway name column that the single-row method does not read.
    ''' </summary>
    Public Function GetAccountFormBasedPaymentGateways(ByVal AccountId As Integer, ByRef AccountFormBasedPaymentGatewaysRef As AccountFormBasedPaymentGatewayCollection) As Response.Result
        Dim result As New Response.Result()
        Dim dbConn As New SqlConnection()
        Dim reader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateways", "Attempting to retrieve Orders from the database.")

        dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()
        Dim costAccountFormBasedPaymentGatewayRef As AccountFormBasedPaymentGateway

        Try
            ' A caller-supplied collection is appended to, not cleared, so reusing one across
            ' calls keeps its earlier entries. A Nothing collection is replaced before the
            ' connection opens, so the caller gets an empty collection back even when the query
            ' fails.
            If AccountFormBasedPaymentGatewaysRef Is Nothing Then
                AccountFormBasedPaymentGatewaysRef = New AccountFormBasedPaymentGatewayCollection()
            End If

            dbConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateways", String.Format("Executing stored procedure Billing_OrdersGet with No parameters."))

            ' The account id is the only filter passed to the procedure.
            Dim sqlResult As Integer = BillingDB.Billing_Account_FormBasedPaymentGatewaysGet(dbConn, AccountId, reader)

            If sqlResult = 0 Then
                ' Rows are added in the order the reader returns them; with no rows the collection
                ' is left unchanged but the call still reports success.
                While reader.Read()

                    ' The same non-null rule applies to these columns, GatewayName included.
                    costAccountFormBasedPaymentGatewayRef = New AccountFormBasedPaymentGateway(CInt(reader("AccountFormBasedPaymentGatewayId")), _
                                                      CInt(reader("AccountId")), _
                                                      CInt(reader("FormBasedPaymentGatewayId")), _
                                                      CStr(reader("DisplayName")), _
                                                      CStr(reader("Instructions")), _
                                                      CBool(reader("Enabled")), _
                                                        CStr(reader("AuthorisedCallbackIP")), _
                                                        CStr(reader("GatewayName")), _
                                                        CBool(reader("TestMode")), _
                                                      New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), _
                                                        New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                    ' Each row becomes a separate new object, so entries in the collection never
                    ' share an instance.
                    AccountFormBasedPaymentGatewaysRef.Add(costAccountFormBasedPaymentGatewayRef)

                End While
                ' Closed after the last row; the Dispose in Finally still runs afterward.
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateways", "The stored procedure Billing_OrdersGet executed successfully.")
                result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OrdersGet")
            End If
        Catch sqlEx As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateways", "The stored procedure Billing_OrdersGet failed with the following exceptions...")
            result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrdersGet")

            For Each sqlErr As SqlError In sqlEx.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGateways", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve AccountFormBasedPaymentGateways: {0}", sqlEx.StackTrace)
        Finally
            ' Same cleanup order as the single-row method: reader first, then the connection.
            If reader IsNot Nothing Then
                reader.Dispose()
            End If


            If dbConn.State = ConnectionState.Open Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Validates the entity's IP addresses, then inserts it if IsNew, updates it if not new but
    ''' IsDirty, and makes no database call if neither flag is set. In that last case the result is
    ''' returned without any SetResponse call.
    ''' </summary>
    Public Function Save(ByRef AccountFormBasedPaymentGatewayRef As AccountFormBasedPaymentGateway) As Response.Result
        Dim result As New Response.Result()
        Dim dbConn As New SqlConnection()
        Dim paramStr As New StringBuilder()
        Dim AccountFormBasedPaymentGatewayId_param As Integer
        Dim returnValue_param As Integer
        Dim errorMessage_param As String = ""
        ' Filled by the IPAddresses check below; nothing later in this method reads the parsed
        ' list.
        Dim IPAddressList As IPAddress() = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save AccountFormBasedPaymentGateway data to the database.")

        ' When IPAddresses returns False, neither database branch runs, and the error message it
        ' set becomes the result's AdvancedErrors.
        If AccountFormBasedPaymentGatewayRef.IPAddresses(IPAddressList, errorMessage_param) Then

            ' New entities go through the Add procedure, which returns the generated id; existing
            ' ones go through Update by their current id.
            If AccountFormBasedPaymentGatewayRef.IsNew Then
                dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

                Try
                    ' Built only for the debug log. The id shown is the value of the local before
                    ' the procedure runs, which is 0 for an Integer not yet assigned.
                    paramStr.AppendFormat("(@AccountId: {0}, @FormBasedPaymentGatewayId: {1}, @DisplayName {2}, @Instructions {3}, @Enabled {4}, @AccountFormBasedPaymentGatewayId {5} ", AccountFormBasedPaymentGatewayRef.AccountId, AccountFormBasedPaymentGatewayRef.FormBasedPaymentGatewayId, AccountFormBasedPaymentGatewayRef.DisplayName, AccountFormBasedPaymentGatewayRef.Instructions, AccountFormBasedPaymentGatewayRef.Enabled, AccountFormBasedPaymentGatewayId_param)
                    paramStr.AppendFormat("CreationDate: {0})", AccountFormBasedPaymentGatewayRef.CreationDateUTC.Ticks)

                    dbConn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_Account_FormBasedPaymentGatewayAdd with parameters {0}.", paramStr.ToString()))

                    ' The new row's id comes back in AccountFormBasedPaymentGatewayId_param. The
                    ' creation date is sent as DateTime ticks, which
                    ' GetAccountFormBasedPaymentGateway turns back into the same UTC instant.
                    Dim sqlResult As Integer = BillingDB.Billing_Account_FormBasedPaymentGatewayAdd(dbConn, AccountFormBasedPaymentGatewayRef.AccountId, AccountFormBasedPaymentGatewayRef.FormBasedPaymentGatewayId, AccountFormBasedPaymentGatewayRef.DisplayName, AccountFormBasedPaymentGatewayRef.Instructions, AccountFormBasedPaymentGatewayRef.Enabled, AccountFormBasedPaymentGatewayRef.AuthorisedCallbackIP, AccountFormBasedPaymentGatewayRef.TestMode, AccountFormBasedPaymentGatewayRef.CreationDateUTC.Ticks, AccountFormBasedPaymentGatewayId_param, returnValue_param)

                    If sqlResult = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_Account_FormBasedPaymentGatewayAdd executed successfully.")
                        result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymentGatewayAdd")
                        ' The generated id is returned only through the result. The entity's own
                        ' AccountFormBasedPaymentGatewayId property is not set here, so callers
                        ' that need it must read it from the result.
                        result.SetInteger(AccountFormBasedPaymentGatewayId_param)
                        ' The flags are cleared only on a 0 return, so after a failed insert the
                        ' entity stays new and a later Save tries the Add again.
                        AccountFormBasedPaymentGatewayRef.IsNew = False
                        AccountFormBasedPaymentGatewayRef.IsDirty = False
                    End If
                Catch sqlEx As SqlException
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_Account_FormBasedPaymentGatewayAdd failed with the following exceptions...")
                    result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymentGatewayAdd")

                    For Each sqlErr As SqlError In sqlEx.Errors
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add an AccountFormBasedPaymentGateway: {0}", sqlEx.StackTrace)
                Finally
                    If dbConn.State = ConnectionState.Open Then
                        dbConn.Close()
                        dbConn.Dispose()
                    End If
                End Try
            Else
                ' A clean, already-saved entity skips the database, so unchanged objects can be
                ' saved repeatedly at no cost.
                If AccountFormBasedPaymentGatewayRef.IsDirty Then
                    dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

                    Try
                        paramStr.AppendFormat("(@AccountFormBasedPaymentGatewayId: {0}, @DisplayName: {1}, @Instructions {2}, @Enabled {3} ", AccountFormBasedPaymentGatewayRef.AccountFormBasedPaymentGatewayId, AccountFormBasedPaymentGatewayRef.DisplayName, AccountFormBasedPaymentGatewayRef.Instructions, AccountFormBasedPaymentGatewayRef.Enabled)
                        paramStr.AppendFormat("CreationDate: {0})", AccountFormBasedPaymentGatewayRef.CreationDateUTC.Ticks)

                        dbConn.Open()

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_Account_FormBasedPaymentGatewayUpdate with parameters {0}.", paramStr.ToString()))
                        ' The update sends the last-modified ticks, not the creation ticks, and
                        ' does not change AccountId or FormBasedPaymentGatewayId.
                        Dim sqlResult As Integer = BillingDB.Billing_Account_FormBasedPaymentGatewayUpdate(dbConn, AccountFormBasedPaymentGatewayRef.AccountFormBasedPaymentGatewayId, AccountFormBasedPaymentGatewayRef.DisplayName, AccountFormBasedPaymentGatewayRef.Instructions, AccountFormBasedPaymentGatewayRef.Enabled, AccountFormBasedPaymentGatewayRef.AuthorisedCallbackIP, AccountFormBasedPaymentGatewayRef.TestMode, AccountFormBasedPaymentGatewayRef.LastModifiedDateUTC.Ticks, returnValue_param)

                        If sqlResult = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_Account_FormBasedPaymentGatewayUpdate executed successfully.")
                            result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymentGatewayUpdate")
                            ' The existing id goes back in the result, matching the insert branch,
                            ' so callers can read the id the same way on both paths.
                            result.SetInteger(AccountFormBasedPaymentGatewayRef.AccountFormBasedPaymentGatewayId)
                            AccountFormBasedPaymentGatewayRef.IsNew = False
                            AccountFormBasedPaymentGatewayRef.IsDirty = False
                        End If
                    Catch sqlEx As SqlException
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_Account_FormBasedPaymentGatewayUpdate failed with the following exceptions...")
                        result.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymentGatewayUpdate")

                        For Each sqlErr As SqlError In sqlEx.Errors
                            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                        Next

                        result.AdvancedErrors = String.Format("An exception occurred while attempting to update an AccountFormBasedPaymentGateway: {0}:- {1}", sqlEx.Message, sqlEx.StackTrace)
                    Finally
                        If dbConn.State = ConnectionState.Open Then
                            dbConn.Close()
                            dbConn.Dispose()
                        End If
                    End Try
                End If
            End If
        Else
            ' This is the only failure in the method with its own identifier and category; it
            ' marks an entity that failed the IP address check, not a database error.
            result.SetResponse(Response.ResponseStatus.Error, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayError")
            result.AdvancedErrors = errorMessage_param
        End If

        ' On every path that made no SetResponse call, this is still the new Response.Result
        ' created at the start of the method.
        Return result
    End Function


#End Region


End Class
End Namespace
