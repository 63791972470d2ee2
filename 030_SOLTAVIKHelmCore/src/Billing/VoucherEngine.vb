' Manages voucher records in the billing database through one shared engine instance that callers
' reach with GetInstance. Create builds a new Voucher stamped with the current UTC time, marks it
' as new and has the voucher save itself. Save chooses between the add and update stored
' procedures by the IsNew and IsDirty flags, and clears both flags after a zero return. GetVoucher
' and GetVouchers turn rows from BillingDB into Voucher objects, rebuilding stored tick counts as
' UTC DateTime values, and Delete removes a row by voucher code and account id. Each database
' method opens its own connection from the billing connection string, reports the outcome in a
' Result, and logs every SQL Server error when a SqlException occurs.
#Region " Imports "

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Billing.Data
#End Region

Namespace Billing
''' <summary>
''' Friend and NotInheritable with a private constructor, so code outside the assembly cannot use it
''' and nothing can derive from it; all access goes through GetInstance.
''' </summary>
Friend NotInheritable Class VoucherEngine

#Region " Singleton "
    'This class is a Singleton so it has to be accessible only from GetInstance() and we must be
    'sure there's only going to be one instance of it

    Private Shared _engine As VoucherEngine
    ''' <summary>
    ''' Passed as the class argument of every Log call so that log entries name this engine.
    ''' </summary>
    Private Const ClassName As String = "VoucherEngine"

    ''' <summary>
    ''' Constructor (used by the Singleton process)
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Get a single instance of VoucherEngine.
    ''' </summary>
    Friend Shared Function GetInstance() As VoucherEngine
        ' The instance is created on the first call and kept in the shared field, and later calls
        ' return that same object. The engine keeps no per-call state in fields, because every
        ' method holds its data in locals.
        If (_engine Is Nothing) Then
            _engine = New VoucherEngine
        End If
        Return (_engine)
    End Function
#End Region


    ''' <summary>
    ''' Create a voucher.
    ''' </summary>
    Friend Function Create(ByVal VoucherCode As String, ByVal AccountId As Integer, ByVal Description As String, ByVal MoneyWorth As Decimal, ByVal PercentageWorth As Decimal, ByVal IsEnabled As Boolean, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal VoucherUsedTransactionCreditId As Integer, ByRef VoucherRef As Voucher) As Result

        Dim retVal As Result = Nothing
        ' Read once so that the creation and last-modified times given to the new voucher are
        ' identical.
        Dim utcNow As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Voucher.")

        ' This Try catches any Exception, unlike the database methods, which catch only
        ' SqlException. A failure while building or saving the voucher therefore comes back as an
        ' error Result instead of being thrown.
        Try

            ' The invoice-used argument is Structures.VoidValue.VoidInteger instead of a caller
            ' value, so a freshly created voucher never starts with a caller-chosen invoice id.
            VoucherRef = New Voucher(VoucherCode, AccountId, Description, MoneyWorth, PercentageWorth, IsEnabled, AvailableStartDate, AvailableEndDate, Structures.VoidValue.VoidInteger, VoucherUsedTransactionCreditId, utcNow, utcNow)
            ' IsNew marks the voucher as not yet stored, and in this engine's Save that flag
            ' selects the Billing_VoucherAdd branch. VoucherRef is ByRef and is assigned before
            ' saving, so the caller receives the object even when the save fails or throws.
            VoucherRef.IsNew = True

            ''Commiting data values
            retVal = VoucherRef.Save()

            ' Only an OK status counts as success and any other status takes the failure log; in
            ' both cases the Result from Save is returned unchanged.
            If ( _
                 retVal.Status = SOLTAVIK.Helm.Response.ResponseStatus.OK) Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Voucher Code {0} for Account Id {1}.", VoucherRef.VoucherCode, VoucherRef.AccountId))

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Voucher Code {0} for Account Id {1}.", VoucherCode, AccountId))

            End If

        Catch ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Voucher.", ex.Message))

            ' A fresh Result replaces retVal because the exception may have occurred before Save
            ' returned, which would leave retVal as Nothing.
            retVal = New Result()
            retVal.SetResponse(Response.ResponseStatus.Error, _
                                       1, _
                                       "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                       "Generic")

            ' The stack trace goes to the caller in AdvancedErrors, while the exception message is
            ' written only to the log.
            retVal.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Voucher: {0}.", ex.StackTrace)
        End Try

        Return (retVal)
    End Function


    ''' <summary>
    ''' Gets a single Voucher.
    ''' </summary>
    Friend Function GetVoucher(ByVal VoucherCode As String, ByVal AccountId As Integer, ByRef VoucherRef As Voucher) As Result


        ' Starts as a new Result. If the procedure returns a nonzero value without throwing, no
        ' response is set and this default Result is what the caller receives.
        Dim retVal As New Result
        Dim Connection As New SqlClient.SqlConnection
        ' Stays Nothing until BillingDB fills it through the ByRef argument, which is why Finally
        ' checks it before disposing.
        Dim reader As IDataReader = Nothing
        Dim procRetVal As Integer
        Dim objError As SqlClient.SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVoucher", "Attempting to retrieve a Voucher from the database.")
        ' The connection string is fetched from the BillingData singleton on every call and is not
        ' cached here.
        Connection.ConnectionString = BillingData.GetInstance.GetConnStr()

        Try

            'Calling the stored procedure
            Connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVoucher", String.Format("Executing stored procedure Billing_VoucherGet with parameters (@VoucherCode: {0}, @AccountId: {1}).", VoucherCode, AccountId))

            ' BillingDB returns the procedure's return value and hands back a reader through the
            ' last ByRef argument; zero is the only value treated as success.
            procRetVal = BillingDB.Billing_VoucherGet(Connection, VoucherCode, AccountId, reader)

            'Evaluating the stored procedure's return value
            If procRetVal = 0 Then

                ' Only the first row is read. If no row matches, VoucherRef stays as the caller
                ' passed it and the result is still OK, so callers must inspect VoucherRef to tell
                ' found from not found.
                If reader.Read = True Then


                    ' Columns map onto the same constructor that Create uses. Dates are stored as
                    ' Long tick counts, where 10,000,000 ticks make one second, and are rebuilt as
                    ' UTC DateTime values. A DBNull in any column makes its C conversion throw,
                    ' which is not a SqlException and so leaves the method once Finally has run.
                    VoucherRef = New Voucher( _
                        CStr(reader.Item("VoucherCode")), _
                        CInt(reader.Item("AccountId")), _
                        CStr(reader.Item("Description")), _
                        CDec(reader.Item("MoneyWorth")), _
                        CDec(reader.Item("PercentageWorth")), _
                        CBool(reader.Item("IsEnabled")), _
                        CLng(reader.Item("AvailableStartDate")), _
                        CLng(reader.Item("AvailableEndDate")), _
                        CInt(reader.Item("InvoiceIdUsed")), _
                        CInt(reader.Item("VoucherUsedTransactionCreditId")), _
                        New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                End If

                ' Closed here on the success path; Finally also disposes the reader, which covers
                ' the error path.
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVoucher", "The stored procedure Billing_VoucherGet executed successfully.")
                retVal.SetResponse(Response.ResponseStatus.OK, _
                                   2, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   String.Format("storedprocedurename={0}", "Billing_VoucherGet"))

            End If

        Catch objException As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetVoucher", "The stored procedure Billing_VoucherGet failed with the following exceptions...")
            retVal.SetResponse(Response.ResponseStatus.Error, _
                               3, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               String.Format("storedprocedurename={0}", "Billing_VoucherGet"))

            ' One SqlException can carry several SQL Server errors. Each is logged with its
            ' procedure, number and message, while the Result keeps a single error status.
            For Each objError In CType(objException, SqlClient.SqlException).Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetVoucher", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
            Next

            ' Only the stack trace is stored for the caller; the SQL error messages appear only in
            ' the log.
            retVal.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Voucher Code {0}): {1}", VoucherCode, objException.StackTrace)

        Finally

            ' Runs even when the procedure or a column conversion threw, so the reader is released
            ' on every path that created it.
            If (reader Is Nothing = False) Then reader.Dispose()
            ' Close and Dispose run only when the connection reached the Open state; if Open
            ' itself threw, neither call is made.
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return (retVal)

    End Function


    ''' <summary>
    ''' Return all vouchers for the specified account Id.
    ''' </summary>
    Friend Function GetVouchers(ByVal AccountId As Integer, ByRef VouchersRef As VoucherCollection) As Result


        Dim retVal As New Result
        Dim Connection As New SqlClient.SqlConnection
        Dim reader As IDataReader = Nothing
        Dim procRetVal As Integer
        Dim objError As SqlClient.SqlError
        ' Reused for each row, but every loop pass assigns a new Voucher, so entries already added
        ' to the collection are not overwritten.
        Dim newVoucher As Voucher = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", "Attempting to retrieve Vouchers from the database.")

        Connection.ConnectionString = BillingData.GetInstance.GetConnStr()

        Try

            'Calling the stored procedure
            Connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", String.Format("Executing stored procedure Billing_VouchersGet with parameters (@AccountId: {0}).", AccountId))

            ' Follows the same calling pattern as GetVoucher: return value first, with the reader
            ' passed back ByRef.
            procRetVal = BillingDB.Billing_VouchersGet(Connection, AccountId, reader)


            'Evaluating the stored procedure's return value
            If procRetVal = 0 Then

                ' Each row becomes one Voucher appended to VouchersRef, so the caller must pass an
                ' existing collection. Nothing is cleared first, so earlier contents remain, and
                ' an account with no rows yields an OK Result with an unchanged collection. If a
                ' conversion fails partway, rows already added stay in the collection.
                While reader.Read = True

                    newVoucher = New Voucher( _
                        CStr(reader.Item("VoucherCode")), _
                        CInt(reader.Item("AccountId")), _
                        CStr(reader.Item("Description")), _
                        CDec(reader.Item("MoneyWorth")), _
                        CDec(reader.Item("PercentageWorth")), _
                        CBool(reader.Item("IsEnabled")), _
                        CLng(reader.Item("AvailableStartDate")), _
                        CLng(reader.Item("AvailableEndDate")), _
                        CInt(reader.Item("InvoiceIdUsed")), _
                        CInt(reader.Item("VoucherUsedTransactionCreditId")), _
                        New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))

                    'Add the voucher information to the Voucher Collection
                    VouchersRef.Add(newVoucher)

                End While

                'Close the reader
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", "The stored procedure Billing_VouchersGet executed successfully.")
                retVal.SetResponse(Response.ResponseStatus.OK, _
                                   2, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                    String.Format("storedprocedurename={0}", "Billing_VouchersGet"))

            End If

        Catch objException As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", "The stored procedure Billing_VouchersGet failed with the following exceptions...")
            retVal.SetResponse(Response.ResponseStatus.Error, _
                               3, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               String.Format("storedprocedurename={0}", "Billing_VouchersGet"))
            For Each objError In CType(objException, SqlClient.SqlException).Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetVouchers", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
            Next

            ' Identifies the account in the stored text so that the failed lookup can be traced to
            ' its caller.
            retVal.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Vouchers for Account Id {0}): {1}", AccountId, objException.StackTrace)

        Finally

            ' Same cleanup as GetVoucher: the reader if one was obtained, then the connection only
            ' if it is open.
            If (reader Is Nothing = False) Then reader.Dispose()
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return (retVal)

    End Function


    ''' <summary>
    ''' Save a voucher.
    ''' </summary>
    Friend Function Save(ByRef VoucherRef As Voucher) As Result

        ' Remains a plain new Result when the voucher is neither new nor dirty, because neither
        ' branch runs and no database call is made.
        Dim retVal As New Result
        Dim Connection As New SqlClient.SqlConnection
        Dim procRetVal As Integer
        ' Receives output from the add and update procedures and is not read after either call.
        Dim newId As Integer
        Dim objError As SqlClient.SqlError
        ' Serves both branches. Only one branch runs per call, so its text is never appended
        ' twice.
        Dim logMessage As New Text.StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Voucher data to the database.")

        ' IsNew is tested first, so a voucher that is both new and dirty is inserted, not updated.
        If VoucherRef.IsNew = True Then

            Connection.ConnectionString = BillingData.GetInstance.GetConnStr()

            Try

                ' The parameter text is built before Open so that it can go into the debug log. It
                ' lists only the values shown and leaves out the transaction credit id.
                logMessage.AppendFormat("(@VoucherCode: {0}, @AccountId: {1}, ", VoucherRef.VoucherCode, VoucherRef.AccountId)
                logMessage.AppendFormat("@Description: {0}, @MoneyWorth: {1}, ", VoucherRef.Description, VoucherRef.MoneyWorth)
                logMessage.AppendFormat("@PercentageWorth: {0}, @AvailableStartDate: {1}, ", VoucherRef.PercentageWorth, VoucherRef.AvailableStartDateTicks)
                logMessage.AppendFormat("@IsEnabled: {0}, @AvailableEndDate: {1}, ", VoucherRef.IsEnabled, VoucherRef.AvailableEndDateTicks)
                ' For a voucher built by Create, the CreationDateUTC ticks logged here equal the
                ' LastModifiedDateUTC ticks passed to the add call, because both were set from one
                ' utcNow.
                logMessage.AppendFormat("@InvoiceIdUsed: {0}, @CreationDate: {1})", VoucherRef.AssignedInvoiceId, VoucherRef.CreationDateUTC.Ticks)

                'Calling the stored procedure
                Connection.Open()


                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_VoucherAdd with parameters {0}.", logMessage.ToString))

                ' Dates go to the database as Long tick counts, matching how GetVoucher rebuilds
                ' them with New DateTime(ticks, DateTimeKind.Utc).
                procRetVal = BillingDB.Billing_VoucherAdd( _
                    Connection, _
                    VoucherRef.VoucherCode, _
                    VoucherRef.AccountId, _
                    VoucherRef.Description, _
                    VoucherRef.MoneyWorth, _
                    VoucherRef.PercentageWorth, _
                    VoucherRef.IsEnabled, _
                    VoucherRef.AvailableStartDateTicks, _
                    VoucherRef.AvailableEndDateTicks, _
                    VoucherRef.AssignedInvoiceId, _
                    VoucherRef.VoucherUsedTransactionCreditId, _
                    VoucherRef.LastModifiedDateUTC.Ticks, _
                    newId)

                'Evaluating the stored procedure's return value
                If procRetVal = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_VoucherAdd executed successfully.")

                    retVal.SetResponse(Response.ResponseStatus.OK, _
                               2, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               String.Format("storedprocedurename={0}", "Billing_VoucherAdd"))

                    ' The Result carries the voucher's Key as its string value, so the caller can
                    ' tell which record was saved.
                    retVal.SetString(VoucherRef.Key)

                    'Marking the object as no longer "dirty" or "new".
                    VoucherRef.IsNew = False
                    ' Both flags are cleared only after a zero return. After a nonzero return or a
                    ' SqlException they stay set, so calling Save again retries the same branch.
                    VoucherRef.IsDirty = False

                End If

            Catch objException As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_VoucherAdd failed with the following exceptions...")

                retVal.SetResponse(Response.ResponseStatus.Error, _
                                    3, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                    String.Format("storedprocedurename={0}", "Billing_VoucherAdd"))

                For Each objError In CType(objException, SqlClient.SqlException).Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))

                Next

                retVal.AdvancedErrors = String.Format("An exception occurred while attempting to add a Voucher: {0}", objException.StackTrace)

            Finally
                If (Connection.State = ConnectionState.Open) Then
                    Connection.Close()
                    Connection.Dispose()
                End If
            End Try

        ElseIf VoucherRef.IsDirty = True Then

            ' Reached only for a voucher with IsNew False and IsDirty True, meaning one that is
            ' already stored and has pending changes.
            Connection.ConnectionString = BillingData.GetInstance.GetConnStr()

            Try

                logMessage.AppendFormat("(@VoucherCode: {0}, @AccountId: {1}, ", VoucherRef.VoucherCode, VoucherRef.AccountId)
                logMessage.AppendFormat("@Description: {0}, @MoneyWorth: {1}, ", VoucherRef.Description, VoucherRef.MoneyWorth)
                logMessage.AppendFormat("@PercentageWorth: {0}, @AvailableStartDate: {1}, ", VoucherRef.PercentageWorth, VoucherRef.AvailableStartDateTicks)
                logMessage.AppendFormat("@IsEnabled: {0}, @AvailableEndDate: {1}, ", VoucherRef.IsEnabled, VoucherRef.AvailableEndDateTicks)
                logMessage.AppendFormat("@InvoiceIdUsed: {0}, @LastModifiedDate: {1})", VoucherRef.AssignedInvoiceId, VoucherRef.LastModifiedDateUTC.Ticks)

                'Calling the stored procedure
                Connection.Open()


                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_VoucherUpdate with parameters {0}.", logMessage.ToString))


                ' Takes the same arguments in the same order as the Billing_VoucherAdd call,
                ' including the ticks of LastModifiedDateUTC.
                procRetVal = BillingDB.Billing_VoucherUpdate( _
                    Connection, _
                    VoucherRef.VoucherCode, _
                    VoucherRef.AccountId, _
                    VoucherRef.Description, _
                    VoucherRef.MoneyWorth, _
                    VoucherRef.PercentageWorth, _
                    VoucherRef.IsEnabled, _
                    VoucherRef.AvailableStartDateTicks, _
                    VoucherRef.AvailableEndDateTicks, _
                    VoucherRef.AssignedInvoiceId, _
                    VoucherRef.VoucherUsedTransactionCreditId, _
                    VoucherRef.LastModifiedDateUTC.Ticks, _
                    newId)

                'Evaluating the stored procedure's return value
                If procRetVal = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_VoucherUpdate executed successfully.")

                    retVal.SetResponse(Response.ResponseStatus.OK, _
                               2, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               String.Format("storedprocedurename={0}", "Billing_VoucherUpdate"))

                    ' Returns the Key as the add branch does, so callers handle inserts and
                    ' updates alike.
                    retVal.SetString(VoucherRef.Key)

                    'Marking the object as no longer "dirty" or "new".
                    VoucherRef.IsNew = False
                    VoucherRef.IsDirty = False

                End If

            Catch objException As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_VoucherUpdate failed with the following exceptions...")

                retVal.SetResponse(Response.ResponseStatus.Error, _
                                   3, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   String.Format("storedprocedurename={0}", "Billing_VoucherUpdate"))
                For Each objError In CType(objException, SqlClient.SqlException).Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))

                Next

                retVal.AdvancedErrors = String.Format("An exception occurred while attempting to update a Voucher: {0}", objException.StackTrace)

            Finally
                If (Connection.State = ConnectionState.Open) Then
                    Connection.Close()
                    Connection.Dispose()
                End If
            End Try

        End If


        Return (retVal)

    End Function

    ''' <summary>
    ''' Delete a voucher.
    ''' </summary>
    Friend Function Delete(ByRef VoucherRef As Voucher) As Result


        Dim retVal As New Result
        Dim Connection As New SqlClient.SqlConnection
        Dim procRetVal As Integer
        ' Receives the procedure's output and is not read afterwards.
        Dim newId As Integer
        Dim objError As SqlClient.SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Voucher from the database.")

        Connection.ConnectionString = BillingData.GetInstance.GetConnStr()

        Try
            'Calling the stored procedure
            Connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_VoucherDelete with parameters (@VoucherCode: {0}, @AccountId: {1}).", VoucherRef.VoucherCode, VoucherRef.AccountId))

            ' Only VoucherCode and AccountId are sent, and the voucher's IsNew and IsDirty flags
            ' are left as they were, so the in-memory object stays unchanged after its row is
            ' deleted.
            procRetVal = BillingDB.Billing_VoucherDelete(Connection, VoucherRef.VoucherCode, VoucherRef.AccountId, newId)


            'Evaluating the stored procedure's return value
            If procRetVal = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_VoucherDelete executed successfully.")
                retVal.SetResponse(Response.ResponseStatus.OK, _
                                    2, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   String.Format("storedprocedurename={0}", "Billing_VoucherDelete"))

                ' The Key of the deleted voucher goes back in the Result so the caller learns
                ' which voucher was removed.
                retVal.SetString(VoucherRef.Key)

            End If

        Catch objException As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_VoucherDelete failed with the following exceptions...")
            retVal.SetResponse(Response.ResponseStatus.Error, _
                               3, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               String.Format("storedprocedurename={0}", "Billing_VoucherDelete"))
            For Each objError In CType(objException, SqlClient.SqlException).Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))

            Next

            retVal.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Voucher: {0}", objException.StackTrace)

        Finally
            ' As in the other methods, the connection is closed and disposed only if it was
            ' opened.
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try


        ' As in the other database methods, a nonzero procedure return gives back the Result as
        ' constructed, with no status set here.
        Return (retVal)

    End Function

End Class
End Namespace
