' Reads, writes and deletes domain registration records through stored-procedure wrappers, and
' drives registrar actions for them during batch sweeps. The data methods each open their own SQL
' connection from the shared connection string, turn the wrapper's return code into a Result, and
' close the connection in Finally; Save picks insert or update from the record's IsNew and IsDirty
' flags. The two sweeps, ProcessRenewalCheck and ProcessDomainRegistrations, start at the site's
' parent registrar account and recurse through each account's customers, choosing registrations by
' expiry date or by origin and status. Both hand each chosen registration to ProcessRegistration,
' which loads the registrar's plug-in assembly, fills a parameter table from templates and from
' placeholders resolved by GetSystemParameterValue, calls the plug-in action that matches the
' current status, and saves the resulting status. The only shared state is the single engine
' instance returned by GetInstance.
Imports SOLTAVIK.Helm.Core.DomainRegistration.Enumerators
Imports System.IO
Imports System.Reflection
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration

    ''' <summary>
    ''' Failures that the methods catch become an Error Result instead of being rethrown. The
    ''' database methods catch only SqlException, so other exceptions still reach the caller.
    ''' Working data lives in locals, not fields, so one shared instance can serve every caller.
    ''' </summary>
    Public Class DomainRegistrationEngine
        ''' <summary>
        ''' Passed as the class argument of every Log call here, so log entries can be grouped by
        ''' source; renaming the class does not change it.
        ''' </summary>
        Private Const CLASS_NAME As String = "DomainRegistrationEngine"

        ''' <summary>
        ''' Holds the one instance handed out by GetInstance; being Shared, it is the same engine
        ''' for every caller in the process.
        ''' </summary>
        Private Shared _engine As DomainRegistrationEngine

        ''' <summary>
        ''' Friend, so code outside this assembly cannot construct an engine and has to go through
        ''' GetInstance; the constructor itself only logs.
        ''' </summary>
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' The first call creates the engine and stores it; every later call returns the stored
        ''' object.
        ''' </summary>
        Friend Shared Function GetInstance() As DomainRegistrationEngine
            If _engine Is Nothing Then
                _engine = New DomainRegistrationEngine()
            End If

            Return _engine
        End Function

        ''' <summary>
        ''' Builds a new DomainRegistration from the arguments, asks it to save itself, and returns
        ''' that save's Result. The new object always gets IsRootRegistrarAccount False, an empty
        ''' child account name, AutoPay False, and one UTC timestamp as both creation and
        ''' last-modified date. The ByRef argument is assigned before the save, so the caller
        ''' receives the object even when the save reports an error; it is left unassigned only if
        ''' the constructor throws.
        ''' </summary>
        Friend Function Create(ByVal DomainRegistrationId As Integer, ByVal AccountID As Integer, _
                    ByVal DomainRegistrationExtId As Integer, ByVal Status As DomainRegistrationStatusEnum, _
                   ByVal IsAutoRenewed As Boolean, ByVal DomainRegistrationExtPeriodId As Integer, _
                   ByVal DomainRenewalExtPeriodId As Integer, _
                   ByVal DomainName As String, ByVal RegistrationDate As Long, ByVal ExpiryDate As Long, ByVal IsPropertiesUpdated As Boolean, ByVal Extension As String, ByVal ChildAccountId As Integer, ByVal bme As String, ByVal ExtraInfo As String, ByRef DomainRegistrationRef As DomainRegistration) As SOLTAVIK.Helm.Response.Result

            Dim objResult As SOLTAVIK.Helm.Response.Result = Nothing

            ' Taken once so that the creation date and the last-modified date of the new object
            ' are identical rather than a few ticks apart.
            Dim CreationDate As DateTime = DateTime.UtcNow

            Try
                DomainRegistrationRef = New DomainRegistration(DomainRegistrationId, AccountID, DomainRegistrationExtId, Status, IsAutoRenewed, DomainRegistrationExtPeriodId, _
                    DomainRenewalExtPeriodId, DomainName, RegistrationDate, ExpiryDate, IsPropertiesUpdated, Extension, False, ChildAccountId, "", False, ExtraInfo, CreationDate, CreationDate)
                ' The object's own Save decides how the record is stored; Create only relays that
                ' Result and logs whether its Status came back as Success.
                objResult = DomainRegistrationRef.Save()

                If objResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created DomainRegistration '{0}'.", DomainRegistrationId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create DomainRegistration '{0}'.", DomainRegistrationId))
                End If
            Catch ex As Exception
                ' Any exception ends here, not only SQL errors. The message is logged, and a fresh
                ' Result replaces whatever Save returned, so the caller sees a Generic error.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a DomainRegistration.", ex.Message))

                'we know an unexpected error occurred here, so report it
                objResult = New SOLTAVIK.Helm.Response.Result()
                objResult.SetResponse(ResponseStatus.Error, SOLTAVIK.Helm.Response.ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", _
                    "Generic")
                ' AdvancedErrors receives only the stack trace; the exception message goes to the
                ' log entry above.
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a DomainRegistration: {0}.", ex.StackTrace)
            End Try

            Return objResult
        End Function

        ''' <summary>
        ''' Deletes the row whose id is DomainRegistrationRef.DomainRegistrationId through the
        ''' DomainRegistrationDelete wrapper, on a connection opened for this call. A return code of
        ''' 0 sets a Success response. For any other code no response is set, so the caller gets the
        ''' Result as first constructed. The in-memory object is neither modified nor cleared. Only
        ''' SqlException is caught; other exceptions, such as one from a Nothing argument, propagate
        ''' after the Finally block has run.
        ''' </summary>
        Friend Function Delete(ByRef DomainRegistrationRef As DomainRegistration) As SOLTAVIK.Helm.Response.Result

            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result

            Dim objConn As New SqlClient.SqlConnection
            Dim intResult As Integer '0=success
            Dim objRow As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a DomainRegistration from the database.")
            ' The connection string is read from the shared data-configuration singleton on every
            ' call. It is set before the Try, so a failure to get it escapes before any connection
            ' is opened.
            objConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                objConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure DomainRegistrationDelete with parameters (@DomainRegistrationId: {0}).", DomainRegistrationRef.DomainRegistrationId))

                ' objRow is passed ByRef for the wrapper to fill; this method reads only the
                ' wrapper's return code.
                intResult = Helm4DB.DomainRegistrationDelete(objConn, DomainRegistrationRef.DomainRegistrationId, objRow)

                If intResult = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainRegistrationDelete executed successfully.")
                    objResult.SetResponse(ResponseStatus.Success, ResponseError.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=DomainRegistrationDelete")
                End If
            Catch exSQL As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainRegistrationDelete failed with the following exceptions...")
                ' The same code string appears in the success branch; the two responses differ by
                ' the ResponseError value (SQLError here), and the procedure name is given in the
                ' last argument.
                objResult.SetResponse(ResponseStatus.Error, ResponseError.SQLError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=DomainRegistrationDelete")

                ' One SqlException can carry several SqlError entries, one per server message, so
                ' each one is logged with its procedure, number and text.
                For Each objError As SqlClient.SqlError In exSQL.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                Next

                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an DomainRegistration: {0}", exSQL.StackTrace)
            Finally
                ' Close and Dispose run only when the connection is still open; an object whose
                ' Open failed is not disposed here.
                If objConn.State = ConnectionState.Open Then
                    objConn.Close()
                    objConn.Dispose()
                End If
            End Try

            Return objResult
        End Function

        ''' <summary>
        ''' Reads one registration by id and account through the DomainRegistrationGet wrapper. When
        ''' a row comes back, it replaces DomainRegistrationRef with an object built from the row's
        ''' columns. A return code of 0 yields Success even when the reader has no row, and then the
        ''' ByRef argument keeps whatever the caller passed in, so callers must check the object as
        ''' well as Status. Unlike Create, IsRootRegistrarAccount, ChildAccountName and AutoPay come
        ''' from the row instead of fixed defaults.
        ''' </summary>
        Friend Function GetDomainRegistration(ByVal DomainRegistrationId As Integer, ByVal AccountId As Integer, ByRef DomainRegistrationRef As DomainRegistration) As SOLTAVIK.Helm.Response.Result

            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result

            Dim objConn As New SqlClient.SqlConnection
            Dim objReader As IDataReader = Nothing
            Dim intResult As Integer '0=success

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistration", "Attempting to retrieve DomainRegistration from the database.")
            objConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                objConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistration", String.Format("Executing stored procedure DomainRegistrationGet with parameters - DomainRegistrationId {0}", DomainRegistrationId))

                intResult = Helm4DB.DomainRegistrationGet(objConn, DomainRegistrationId, AccountId, objReader)

                If intResult = 0 Then
                    If objReader.Read Then
                        ' Dates are stored as tick counts; DateTimeKind.Utc marks the rebuilt
                        ' value as UTC, matching how Save writes them. For example, a stored
                        ' 864000000000 becomes exactly one day after DateTime.MinValue.
                        Dim CreationDate As DateTime = New DateTime(CType(objReader("CreationDate"), Long), DateTimeKind.Utc)
                        Dim LastModifiedDate As New DateTime(CType(objReader("LastModifiedDate"), Long), DateTimeKind.Utc)

                        ' Columns map onto the constructor by position; the ChildAccount column
                        ' fills the child account id. A NULL in any column makes its CType
                        ' conversion throw InvalidCastException, which is not a SqlException and
                        ' so leaves this method uncaught.
                        DomainRegistrationRef = New DomainRegistration(CType(objReader("DomainRegistrationId"), Integer), CType(objReader("AccountId"), Integer), CType(objReader("DomainRegistrationExtId"), Integer), _
                              CType(objReader("Status"), DomainRegistrationStatusEnum), CType(objReader("IsAutoRenewed"), Boolean), CType(objReader("DomainRegistrationExtPeriodId"), Integer), CType(objReader("DomainRenewalExtPeriodId"), Integer), _
                              CType(objReader("DomainName"), String), CType(objReader("RegistrationDate"), Long), CType(objReader("ExpiryDate"), Long), CType(objReader("IsPropertiesUpdated"), Boolean), CType(objReader("Extension"), String), CType(objReader("IsRootRegistrarAccount"), Boolean), CType(objReader("ChildAccount"), Integer), CType(objReader("ChildAccountName"), String), CType(objReader("AutoPay"), Boolean), CType(objReader("ExtraInfo"), String), CreationDate, LastModifiedDate)
                        ' The reader is closed here only in the row branch; the Finally block
                        ' disposes it on every path, including the no-row one.
                        objReader.Close()
                    End If

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistration", "The stored procedure DomainRegistrationGet executed successfully.")
                    objResult.SetResponse(ResponseStatus.Success, ResponseError.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=DomainRegistrationGet")
                End If
            Catch exSQL As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistration", "The stored procedure DomainRegistrationGet failed with the following exceptions...")
                objResult.SetResponse(ResponseStatus.Error, ResponseError.SQLError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=DomainRegistrationGet")

                For Each objError As SqlClient.SqlError In exSQL.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistration", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                Next

                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DomainRegistration (DomainRegistrationId: {0} : {1}", DomainRegistrationId, exSQL.StackTrace)
            Finally
                ' The null guard is needed because objReader is still Nothing if Open or the
                ' wrapper call throws before the reader is assigned.
                If objReader IsNot Nothing Then
                    objReader.Dispose()
                End If

                If objConn.State = ConnectionState.Open Then
                    objConn.Close()
                    objConn.Dispose()
                End If
            End Try

            Return objResult
        End Function

        ''' <summary>
        ''' Loads every registration that the DomainRegistrationsGet wrapper returns for AccountId
        ''' and appends one object per row to DomainRegistrationsRef. The collection is created only
        ''' when the caller passes Nothing. An existing collection is appended to, not cleared, so
        ''' passing one that already holds items yields old and new entries together, and the same
        ''' registration can appear twice. An empty result set still reports Success.
        ''' </summary>
        Friend Function GetDomainRegistrations(ByVal AccountId As Integer, ByRef DomainRegistrationsRef As DomainRegistrationCollection) As SOLTAVIK.Helm.Response.Result
            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result

            Dim objConn As New SqlClient.SqlConnection
            Dim objDomainRegistration As DomainRegistration
            Dim objReader As IDataReader = Nothing
            Dim intResult As Integer '0=success

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrations", "Attempting to retrieve DomainRegistrations from the database.")
            objConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                ' The collection is created inside the Try but before Open, so even a failed
                ' connection leaves the caller with a non-Nothing collection to iterate.
                If DomainRegistrationsRef Is Nothing Then
                    DomainRegistrationsRef = New DomainRegistrationCollection
                End If

                objConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrations", String.Format("Executing stored procedure DomainRegistrationsGet with parameters - AccountId {0}", AccountId))

                intResult = Helm4DB.DomainRegistrationsGet(objConn, AccountId, objReader)

                If intResult = 0 Then
                    ' Each row is converted with the same column mapping as GetDomainRegistration,
                    ' so a column change must be made in both places.
                    Do While objReader.Read
                        Dim CreationDate As DateTime = New DateTime(CType(objReader("CreationDate"), Long), DateTimeKind.Utc)
                        Dim LastModifiedDate As New DateTime(CType(objReader("LastModifiedDate"), Long), DateTimeKind.Utc)

                        objDomainRegistration = New DomainRegistration(CType(objReader("DomainRegistrationId"), Integer), CType(objReader("AccountId"), Integer), CType(objReader("DomainRegistrationExtId"), Integer), _
                              CType(objReader("Status"), DomainRegistrationStatusEnum), CType(objReader("IsAutoRenewed"), Boolean), CType(objReader("DomainRegistrationExtPeriodId"), Integer), CType(objReader("DomainRenewalExtPeriodId"), Integer), _
                              CType(objReader("DomainName"), String), CType(objReader("RegistrationDate"), Long), CType(objReader("ExpiryDate"), Long), CType(objReader("IsPropertiesUpdated"), Boolean), CType(objReader("Extension"), String), CType(objReader("IsRootRegistrarAccount"), Boolean), CType(objReader("ChildAccount"), Integer), CType(objReader("ChildAccountName"), String), CType(objReader("AutoPay"), Boolean), CType(objReader("ExtraInfo"), String), CreationDate, LastModifiedDate)
                        ' Rows are added as they are read, so an exception part-way through leaves
                        ' the rows read so far in the caller's collection.
                        DomainRegistrationsRef.Add(objDomainRegistration)
                    Loop
                    objReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrations", "The stored procedure DomainRegistrationsGet executed successfully.")
                    objResult.SetResponse(ResponseStatus.Success, ResponseError.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=DomainRegistrationsGet")
                End If
            Catch exSQL As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrations", "The stored procedure DomainRegistrationsGet failed with the following exceptions...")
                objResult.SetResponse(ResponseStatus.Error, ResponseError.SQLError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=DomainRegistrationsGet")

                For Each objError As SqlClient.SqlError In exSQL.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrations", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                Next

                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DomainRegistrations: {0}", exSQL.StackTrace)
            Finally
                If objReader IsNot Nothing Then
                    objReader.Dispose()
                End If

                If objConn.State = ConnectionState.Open Then
                    objConn.Close()
                    objConn.Dispose()
                End If
            End Try

            Return objResult
        End Function

        ''' <summary>
        ''' Links a registration to an account through the DomainRegistration_AccountCreateParent
        ''' wrapper and stamps the link with the current UTC time in ticks. The wrapper takes
        ''' AccountId before DomainRegistrationId, the reverse of this method's parameter order, so
        ''' changing either signature needs care at this call.
        ''' </summary>
        Friend Function CreateParentDomainRegistrationAccount(ByVal DomainRegistrationId As Integer, ByVal AccountId As Integer) As SOLTAVIK.Helm.Response.Result
            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim objConn As New SqlClient.SqlConnection
            Dim strSQL As New System.Text.StringBuilder()
            Dim intResult As Integer '0=success
            Dim objRow As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateParentDomainRegistrationAccount", "Attempting to Create DomainRegistration_Account data in the database.")
            objConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                ' strSQL is only a readable parameter list for the debug log below; it is never
                ' executed or sent to the database.
                strSQL.AppendFormat("(@DomainRegistrationId: {0}, @AccountId: {1}", _
                                            DomainRegistrationId, AccountId)
                strSQL.AppendFormat("CreationDate: {0})", _
                                    DateTime.UtcNow.Ticks)

                objConn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateParentDomainRegistrationAccount", String.Format("Executing stored procedure DomainRegistration_AccountCreateParent with parameters {0}.", strSQL.ToString()))
                ' DateTime.UtcNow.Ticks is read again for the call, so the value written can be a
                ' few ticks later than the one in the log line.
                intResult = Helm4DB.DomainRegistration_AccountCreateParent(objConn, _
                                                        AccountId, _
                                                        DomainRegistrationId, _
                                                        DateTime.UtcNow.Ticks, objRow)
                If intResult = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateParentDomainRegistrationAccount", "The stored procedure DomainRegistration_AccountCreateParent executed successfully.")
                    objResult.SetResponse(ResponseStatus.Success, _
                                            ResponseError.Success, _
                                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                            "storedprocedurename=DomainRegistration_AccountCreateParent")
                End If
            Catch exSQL As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateParentDomainRegistrationAccount", "The stored procedure DomainRegistration_AccountCreateParent failed with the following exceptions...")
                objResult.SetResponse(ResponseStatus.Error, ResponseError.SQLError, _
                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                        "storedprocedurename=DomainRegistration_AccountCreateParent")

                For Each objError As SqlClient.SqlError In exSQL.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateParentDomainRegistrationAccount", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                Next

                ' Unlike Delete, this method puts the exception message as well as the stack trace
                ' into AdvancedErrors.
                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an DomainRegistration_AccountCreateParent: {0} - {1}", exSQL.Message, exSQL.StackTrace)
            Finally
                If objConn.State = ConnectionState.Open Then
                    objConn.Close()
                    objConn.Dispose()
                End If
            End Try

            Return objResult
        End Function

        ''' <summary>
        ''' Chooses between insert and update from the object's flags: IsNew runs
        ''' DomainRegistrationAdd, otherwise IsDirty runs DomainRegistrationUpdate. An object that
        ''' is neither new nor dirty causes no database call and gets back a Result with no response
        ''' set. On a return code of 0 both branches set Success, put an id into the Result with
        ''' SetInteger, and clear IsNew and IsDirty. On failure the flags stay as they were, so a
        ''' later Save retries the same branch.
        ''' </summary>
        Friend Function Save(ByRef DomainRegistrationRef As DomainRegistration) As SOLTAVIK.Helm.Response.Result

            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result

            Dim objConn As New SqlClient.SqlConnection
            Dim strSQL As New System.Text.StringBuilder()
            Dim intResult As Integer '0=success
            Dim intDataRowId As Integer
            Dim objRow As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save DomainRegistration data to the database.")

            'perform the insert or update based on whether this object is new or not
            If DomainRegistrationRef.IsNew Then
                objConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

                Try
                    ' Only the fields named here go into the debug log; the stored-procedure call
                    ' below sends a longer list.
                    strSQL.AppendFormat("(@DomainName: {0}, @RegistrationDate: {1}, @ExpiryDate {2}, @IsPropertiesUpdated {3}", DomainRegistrationRef.DomainName, DomainRegistrationRef.RegistrationDateTicks, DomainRegistrationRef.ExpiryDateTicks, DomainRegistrationRef.IsPropertiesUpdated)
                    strSQL.AppendFormat("CreationDate: {0})", _
                                    DomainRegistrationRef.CreationDateUTC.Ticks)

                    objConn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainRegistrationAdd with parameters {0}.", strSQL.ToString()))

                    ' The insert sends the registration period id but not the renewal period id,
                    ' and stamps the row with CreationDateUTC; the id that the database assigns
                    ' comes back through intDataRowId.
                    intResult = Helm4DB.DomainRegistrationAdd(objConn, _
                                                            DomainRegistrationRef.AccountId, _
                                                            DomainRegistrationRef.Status, _
                                                            DomainRegistrationRef.IsAutoRenewed, _
                                                            DomainRegistrationRef.DomainRegistrationExtId, _
                                                            DomainRegistrationRef.DomainRegistrationExtPeriodId, _
                                                            DomainRegistrationRef.DomainName, _
                                                            DomainRegistrationRef.RegistrationDateTicks, _
                                                            DomainRegistrationRef.ExpiryDateTicks, _
                                                            DomainRegistrationRef.IsPropertiesUpdated, _
                                                            DomainRegistrationRef.ExtraInfo, DomainRegistrationRef.CreationDateUTC.Ticks, _
                                                            intDataRowId, _
                                                            objRow)

                    If intResult = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationAdd executed successfully.")
                        objResult.SetResponse(ResponseStatus.Success, _
                                                ResponseError.Success, _
                                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                "storedprocedurename=DomainRegistrationAdd")

                        ' The new id is returned through the Result; this method does not write it
                        ' into DomainRegistrationRef, so a caller that needs the id reads it from
                        ' the Result.
                        objResult.SetInteger(intDataRowId)
                        ' With both flags cleared, the next Save on this object does nothing
                        ' unless IsDirty is set again.
                        DomainRegistrationRef.IsNew = False
                        DomainRegistrationRef.IsDirty = False
                    End If
                Catch exSQL As SqlClient.SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationAdd failed with the following exceptions...")
                    objResult.SetResponse(ResponseStatus.Error, ResponseError.SQLError, _
                                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                            "storedprocedurename=DomainRegistrationAdd")

                    For Each objError As SqlClient.SqlError In exSQL.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                    Next

                    objResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an DomainRegistration: {0} - {1}", exSQL.Message, exSQL.StackTrace)
                Finally
                    If objConn.State = ConnectionState.Open Then
                        objConn.Close()
                        objConn.Dispose()
                    End If
                End Try
            ElseIf DomainRegistrationRef.IsDirty Then

                ' Update path, reached only by an object that is not new but is marked dirty.
                objConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

                Try
                    ' The logged list names more fields than the update sends; the call below
                    ' omits DomainRegistrationExtId and DomainRegistrationExtPeriodId, so this
                    ' call cannot change either one.
                    strSQL.AppendFormat("(@DomainRegistrationId: {0}, @AccountId: {1}, @DomainRegistrationExtId: {2}, @Status {3}, @IsAutoRenewed {4}, @DomainRegistrationExtPeriodId {5}, @DomainRenewalExtPeriodId {6}, @DomainName {7}, @RegistrationDate: {8}, @ExpiryDate: {9}, @IsProeprtiesUpdated: {10} ", _
                                        DomainRegistrationRef.DomainRegistrationId, DomainRegistrationRef.AccountId, DomainRegistrationRef.DomainRegistrationExtId, _
                                        DomainRegistrationRef.Status, DomainRegistrationRef.IsAutoRenewed, DomainRegistrationRef.DomainRegistrationExtPeriodId, DomainRegistrationRef.DomainRenewalExtPeriodId, DomainRegistrationRef.DomainName, DomainRegistrationRef.RegistrationDateTicks, _
                                        DomainRegistrationRef.ExpiryDateTicks, DomainRegistrationRef.IsPropertiesUpdated)
                    strSQL.AppendFormat("CreationDate: {0})", _
                                    DomainRegistrationRef.CreationDateUTC.Ticks)
                    objConn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainRegistrationUpdate with parameters {0}.", strSQL.ToString()))

                    ' The update is keyed by DomainRegistrationId and stamps the row with the
                    ' object's LastModifiedDateUTC rather than the current time, so the object's
                    ' own modified date is what gets stored.
                    intResult = Helm4DB.DomainRegistrationUpdate(objConn, _
                                                            DomainRegistrationRef.DomainRegistrationId, _
                                                            DomainRegistrationRef.AccountId, _
                                                            DomainRegistrationRef.Status, _
                                                            DomainRegistrationRef.IsAutoRenewed, _
                                                            DomainRegistrationRef.DomainRenewalExtPeriodId, _
                                                            DomainRegistrationRef.DomainName, _
                                                            DomainRegistrationRef.RegistrationDateTicks, DomainRegistrationRef.ExpiryDateTicks, _
                                                            DomainRegistrationRef.IsPropertiesUpdated, _
                                                            DomainRegistrationRef.ExtraInfo, DomainRegistrationRef.LastModifiedDateUTC.Ticks, _
                                                            objRow)

                    If intResult = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationUpdate executed successfully.")
                        objResult.SetResponse(ResponseStatus.Success, ResponseError.Success, _
                                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                "storedprocedurename=DomainRegistrationUpdate")
                        ' On update the Result carries the existing id, so callers read the id the
                        ' same way after either branch.
                        objResult.SetInteger(DomainRegistrationRef.DomainRegistrationId)
                        DomainRegistrationRef.IsNew = False
                        DomainRegistrationRef.IsDirty = False
                    End If
                Catch exSQL As SqlClient.SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationUpdate failed with the following exceptions...")
                    objResult.SetResponse(ResponseStatus.Error, ResponseError.SQLError, _
                                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                            "storedprocedurename=DomainRegistrationUpdate")

                    For Each objError As SqlClient.SqlError In exSQL.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", objError.Procedure, objError.Number, objError.Message))
                    Next

                    objResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an DomainRegistration: {0}", exSQL.StackTrace)
                Finally
                    If objConn.State = ConnectionState.Open Then
                        objConn.Close()
                        objConn.Dispose()
                    End If
                End Try
            End If

            Return objResult
        End Function

        ''' <summary>
        ''' Entry point for a full renewal sweep. It loads the site's parent registrar account and,
        ''' only if that load succeeds, runs the per-account overload on it, which then recurses
        ''' through the customers. A failed load is returned unchanged and no registration is
        ''' touched.
        ''' </summary>
        Public Function ProcessRenewalCheck() As Response.Result
            Dim objParentAccount As SOLTAVIK.Helm.Core.Account = Nothing
            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            ' The Result constructed on the line above is replaced here, so only the account
            ' load's Result or the sweep's Result is ever returned.
            objResult = AccountEngine.GetInstance.GetAccount(SOLTAVIK.Helm.Core.Site.GetInstance().GetParentRegistrarAccountId(), objParentAccount)
            If objResult.Status = ResponseStatus.Success Then
                objResult = ProcessRenewalCheck(objParentAccount)
            End If
            Return objResult
        End Function

        ''' <summary>
        ''' Sweeps one account and then, recursively, each customer from Customers(True), so a tree
        ''' of accounts is processed depth-first with each parent before its children. For the
        ''' account's own registrations it selects those expiring before a cutoff, moves eligible
        ''' ones to AwaitingRenewalPayment, and passes every selected one to ProcessRegistration.
        ''' Failures are attached as child Results and mark the whole Result as Error, but the loops
        ''' go on, so one failing registration or customer does not stop the rest.
        ''' </summary>
        Public Function ProcessRenewalCheck(ByVal ParentAccountObj As Account) As Response.Result
            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim objSubResult As SOLTAVIK.Helm.Response.Result
            Dim objLoopException As Exception
            Dim intAccountCount As Integer = 0
            Dim intProcessed As Integer

            Dim SelectionDate As DateTime
            Dim objDomainRegistration As DomainRegistration = Nothing
            Dim objDomainRegistrations As DomainRegistrationCollection = Nothing
            Dim intParentExpiryRenewalSpan As Integer = 0
            Try
                ' The cutoff is now plus the account's DomainRegistrationRenewalDaysEarly
                ' property. For example, 30 selects registrations expiring within the next 30
                ' days. A missing property, or a value such as 'abc' that TryParse rejects, falls
                ' back to now, so only registrations already expired qualify. A negative value
                ' moves the cutoff into the past.
                Dim objParentExpiryRenewalSpan As AccountProperty = ParentAccountObj.GetProperty("DomainRegistrationRenewalDaysEarly")
                If (Not objParentExpiryRenewalSpan Is Nothing AndAlso Integer.TryParse(objParentExpiryRenewalSpan.Value, intParentExpiryRenewalSpan)) Then
                    SelectionDate = DateTime.Now.AddDays(intParentExpiryRenewalSpan)
                Else
                    SelectionDate = DateTime.Now
                End If


                ' Only the account's own registrations are read here; customers' registrations are
                ' reached through the recursive call further down.
                objDomainRegistrations = ParentAccountObj.DomainRegistration.DomainRegistrations

                For Each objDomainRegistration In objDomainRegistrations
                    ' Registrations without an expiry date are skipped entirely. The comparison is
                    ' strict, so a registration that expires exactly at the cutoff waits for a
                    ' later run.
                    If (objDomainRegistration.ExpiryDate.HasValue AndAlso (objDomainRegistration.ExpiryDate.Value < SelectionDate)) Then
                        'If the DomainRegistration Account is a child Account do not set AwaitingRenewalPayment yet (if parent goes through renewal process don't set children yet).
                        If objDomainRegistration.ChildAccountId = -1 AndAlso (objDomainRegistration.Status = DomainRegistrationStatusEnum.Active OrElse objDomainRegistration.Status = DomainRegistrationStatusEnum.AwaitingInformationUpdateProcessing) Then
                            'Only do this if we are processing a parent account..Children handled via Transaction creation
                            objDomainRegistration.Status = DomainRegistrationStatusEnum.AwaitingRenewalPayment
                            ' The new status is saved before ProcessRegistration runs, so the
                            ' object passed on already carries AwaitingRenewalPayment. If this
                            ' save fails, the status is still changed in memory and processing
                            ' continues.
                            objSubResult = objDomainRegistration.Save()
                            If objSubResult.Status = ResponseStatus.Error Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("Failed Setting Renewal Status For {0} For Account {1} to AwaitingRenewalPayment.", objDomainRegistration.DomainName, ParentAccountObj.AccountId))
                                objResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "AccountId=" & ParentAccountObj.AccountId.ToString)
                                objResult.AppendChild(objSubResult)
                            End If
                        End If

                        ' ProcessRegistration runs for every selected registration, not only the
                        ' ones just moved. AwaitingRenewalPayment has no case in its status
                        ' switch, so a just-moved registration gets no registrar request, though
                        ' loading its extension, period and registrar can still fail and be
                        ' reported.
                        objSubResult = ProcessRegistration(objDomainRegistration)
                        If objSubResult.Status = ResponseStatus.Error Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("Failed Processing Domain Registration For Domain {0} For Account {1}.", objDomainRegistration.DomainName, ParentAccountObj.AccountId))
                            objResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", String.Format("DomainName={0}", objDomainRegistration.DomainName, ParentAccountObj.AccountId))
                            objResult.AppendChild(objSubResult)
                        Else
                            ' Counts this account's registrations that ProcessRegistration handled
                            ' without error; the count is used only in the log message below.
                            intAccountCount = intAccountCount + 1
                        End If
                    End If
                Next

                ' Each customer gets the same treatment, including its own customers, through the
                ' recursive call.
                For Each objAccount As Account In ParentAccountObj.Customers(True)
                    intProcessed = intProcessed + 1

                    objSubResult = ProcessRenewalCheck(objAccount)
                    If objSubResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("Successfully Processed Domain Registration Renewals '{0}'. Success Count {1}", objAccount.AccountId, intAccountCount))
                        ' A customer's success sets Success only when no error has been recorded,
                        ' so an earlier failure from this account or from an earlier customer is
                        ' kept; a failure always overwrites the response.
                        If objResult.Status <> ResponseStatus.Error Then
                            objResult.SetResponse(ResponseStatus.Success, ResponseError.Success, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationSuccess", "AccountId=" & objAccount.AccountId.ToString)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("Failed to Process Domain Registration Renewals '{0}'.", objAccount.AccountId))
                        objResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "AccountId=" & objAccount.AccountId.ToString)
                        objResult.AppendChild(objSubResult)
                    End If
                Next

            Catch ex As Exception
                ' An exception ends the sweep for this account, including customers not yet
                ' visited. In a recursive call, the caller's loop treats the returned Error like
                ' any other failed customer and moves on.
                objLoopException = ex
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("The exception {0} occurred while attempting to save the DomainRegistration.", ex.Message))
                objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DomainRegistration: {0}.", ex.StackTrace)
            End Try

            Return objResult
        End Function

        ''' <summary>
        ''' Same entry pattern as ProcessRenewalCheck(): it loads the site's parent registrar
        ''' account and, only on success, processes that account's tree.
        ''' </summary>
        Public Function ProcessDomainRegistrations() As Response.Result
            Dim objParentAccount As SOLTAVIK.Helm.Core.Account = Nothing
            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            objResult = AccountEngine.GetInstance.GetAccount(SOLTAVIK.Helm.Core.Site.GetInstance().GetParentRegistrarAccountId(), objParentAccount)
            If objResult.Status = ResponseStatus.Success Then
                objResult = ProcessDomainRegistrations(objParentAccount)
            End If
            Return objResult
        End Function


        ''' <summary>
        ''' Walks one account's registrations that come from the root registrar, hands those in the
        ''' listed statuses to ProcessRegistration, then recurses into each customer from
        ''' Customers(True). Failures are collected as children of objFinalResult while the loops
        ''' continue. objResult only holds whichever sub-result came last.
        ''' </summary>
        Public Function ProcessDomainRegistrations(ByVal ParentAccountObj As Account) As Response.Result
            Dim objResult As Response.Result = New Response.Result
            Dim objFinalResult As Response.Result = New Response.Result()
            Dim objLoopException As Exception
            Dim objCollection As DomainRegistrationCollection = Nothing
            Dim intAccountCount As Integer = 0
            Dim intProcessed As Integer = 0
            Dim objDomainRegistration As DomainRegistration = Nothing
            Dim strMessage As String = ""
            Try
                ' The collection is fetched with two True arguments, unlike the parameterless form
                ' that ProcessRenewalCheck uses; the checks below still limit the work to
                ' root-registrar items.
                objCollection = ParentAccountObj.DomainRegistration.DomainRegistrations(True, True)
                For Each objDomainRegistration In objCollection
                    'If Domain Registration is coming from Root Registrar account to be processed get the Parent Account of this site and register
                    'sub registrar accounts etc.
                    If (objDomainRegistration.IsRootRegistrarAccount) Then
                        'We only want to run domain registrations on active or renewal active items
                        Select Case objDomainRegistration.Status
                            ' Only these statuses reach ProcessRegistration. Of them,
                            ' ProcessRegistration makes a registrar call only for
                            ' AwaitingRegistrarResponse, AwaitingTransferConfirmation and
                            ' AwaitingRegistrationConfirmation. The rest, such as Active or
                            ' AwaitingRenewalConfirmation, pass through its loading steps but
                            ' match no case there, so their status is left unchanged.
                            Case DomainRegistrationStatusEnum.Active _
                            , DomainRegistrationStatusEnum.AwaitingCancellationConfirmation _
                            , DomainRegistrationStatusEnum.AwaitingInformationUpdateConfirmation _
                            , DomainRegistrationStatusEnum.AwaitingRegistrationConfirmation _
                            , DomainRegistrationStatusEnum.AwaitingTransferConfirmation _
                            , DomainRegistrationStatusEnum.AwaitingRenewalConfirmation _
                            , DomainRegistrationStatusEnum.AwaitingRegistrarResponse _
                            , DomainRegistrationStatusEnum.PendingRegistrationRejectedByRegistrar
                                objResult = ProcessRegistration(objDomainRegistration)
                                If objResult.Status = ResponseStatus.Error Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("Failed Processing Domain Registration For Domain {0} For Account {1}.", objDomainRegistration.DomainName, ParentAccountObj.AccountId))
                                    objFinalResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", String.Format("DomainName={0}", objDomainRegistration.DomainName, ParentAccountObj.AccountId))
                                    objFinalResult.AppendChild(objResult)
                                Else
                                    ' Counts registrations handled without error for the log line
                                    ' in the success branch.
                                    intAccountCount += 1
                                End If
                        End Select
                    End If 'If Domain Registration is coming from Root Registrar account to be processed
                Next


                ' Each customer is processed the same way, recursively; a customer's Error Result
                ' is attached as a child of this account's final Result.
                For Each objAccount As Account In ParentAccountObj.Customers(True)
                    intProcessed = intProcessed + 1
                    objResult = ProcessDomainRegistrations(objAccount)
                    If objResult.Status = ResponseStatus.Error Then
                        objFinalResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "AccountId=" & objAccount.AccountId.ToString)
                        objFinalResult.AppendChild(objResult)
                    End If
                Next

                ' When objFinalResult reads Success, its response is replaced with a success code
                ' covering the whole account tree. Otherwise the response is set once more to a
                ' DomainRegistrationError naming this account, and objResult, whichever sub-result
                ' was assigned last in either loop, is appended.
                If objFinalResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("{0} Accounts have been processed ... Success Count {1}.", intProcessed, intAccountCount))
                    objFinalResult.SetResponse(ResponseStatus.Success, ResponseError.Success, _
                                    "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("Failed to Process Domain Registrations For Account '{0}'.", ParentAccountObj.AccountId))
                    objFinalResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "AccountId=" & ParentAccountObj.AccountId.ToString)
                    objFinalResult.AppendChild(objResult)
                End If
            Catch ex As Exception
                ' An exception stops both loops for this account; the final Result becomes a
                ' Generic error with the stack trace, and a recursive caller records it as a
                ' failed customer.
                objLoopException = ex
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRenewalCheck", String.Format("The exception {0} occurred while attempting to process the DomainRegistration.", ex.Message))
                objFinalResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                objFinalResult.AdvancedErrors = String.Format("The following exception occurred while attempting to process the DomainRegistration: {0}.", ex.StackTrace)
            End Try

            Return objFinalResult
        End Function

        ''' <summary>
        ''' Carries out one registrar action for one registration. It loads the extension, the
        ''' period and the extension's registrar. If the registrar has AutoProcess set, it loads the
        ''' plug-in assembly from DllPath, builds a parameter table, calls the action that matches
        ''' the current status, and saves the status that the plug-in's answer maps to. A failed
        ''' lookup sets a DomainRegistrationError and attaches the failing sub-result. A registrar
        ''' without AutoProcess gets back the Result as constructed, with nothing done.
        ''' </summary>
        Private Function ProcessRegistration(ByRef DomainRegistrationObj As DomainRegistration) As SOLTAVIK.Helm.Response.Result
            Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result()
            Dim objSubResult As SOLTAVIK.Helm.Response.Result
            Dim objAccount As Account = Nothing
            Dim intPeriodId As Integer
            Dim objDomainRegistrationExt As DomainRegistrationExt = Nothing
            Dim objPeriod As DomainRegistrationExtPeriod = Nothing
            Dim objRegistrar As Registrar = Nothing
            Dim objRegistrarProperties As RegistrarPropertyCollection = Nothing
            Dim objRegistrarProperty As RegistrarProperty = Nothing
            Dim strPropertyValue As String
            Dim objAutoRegistrar As SOLTAVIK.Helm.RegistrarBase.AutoRegistrarBase

            Try
                ' This lookup's Result is overwritten on the next line without being checked, so a
                ' failed lookup leaves objAccount as Nothing. objAccount is used only as an
                ' argument to GetSystemParameterValue, whose NAMESERVER branch returns the same
                ' value either way.
                objSubResult = AccountEngine.GetInstance.GetAccount(DomainRegistrationObj.AccountId, objAccount)

                objSubResult = DomainRegistrationExtEngine.GetInstance.GetDomainRegistrationExt(DomainRegistrationObj.DomainRegistrationExtId, objDomainRegistrationExt)

                If objSubResult.Status = ResponseStatus.Success Then
                    'get the Period object we need here to check transaction creation
                    If DomainRegistrationObj.Status = DomainRegistrationStatusEnum.AwaitingRenewalProcessing Then
                        intPeriodId = DomainRegistrationObj.DomainRenewalExtPeriodId
                    Else
                        intPeriodId = DomainRegistrationObj.DomainRegistrationExtPeriodId
                    End If

                    ' intPeriodId is the renewal period id only while the status is
                    ' AwaitingRenewalProcessing, and the registration period id otherwise; the
                    ' chosen period is what DOMAINREGISTRATIONEXTPERIOD placeholders read from.
                    objSubResult = DomainRegistrationExtPeriodEngine.GetInstance().GetDomainRegistrationExtPeriod(intPeriodId, objPeriod)
                    If objSubResult.Status = ResponseStatus.Success Then
                        ' The registrar is loaded again by id from the extension's Registrar, so
                        ' its properties, template and plug-in path all come from this lookup.
                        objSubResult = RegistrarEngine.GetInstance.GetRegistrar(objDomainRegistrationExt.Registrar.RegistrarId, objRegistrar)
                        If objSubResult.Status = ResponseStatus.Success Then
                            ' With AutoProcess off, the method passes every remaining branch and
                            ' returns the Result as constructed: no error, no registrar call, no
                            ' status change.
                            If (objRegistrar.AutoProcess) Then
                                Dim strFullPathOfDll = objRegistrar.DllPath
                                ' File.Exists also returns False for an empty path or one the
                                ' process cannot read, so those cases report the same missing-DLL
                                ' error as an absent file.
                                If (File.Exists(strFullPathOfDll)) Then
                                    Try
                                        Dim objAssm As [Assembly]
                                        ' A file that is not a valid assembly makes LoadFrom
                                        ' throw, and a type that fails to load makes GetTypes
                                        ' throw ReflectionTypeLoadException; both are caught at
                                        ' the end of this Try and reported with the DLL path.
                                        objAssm = [Assembly].LoadFrom(strFullPathOfDll)
                                        Dim objTypeList() As Type = objAssm.GetTypes()
                                        Dim objImplementingType As Type = Nothing
                                        Dim objSuperType As Type
                                        ' The first type that derives from AutoRegistrarBase, in
                                        ' GetTypes order, is used; IsSubclassOf checks the whole
                                        ' base chain, and with two such classes the one that runs
                                        ' depends on that order.
                                        For Each objSuperType In objTypeList
                                            If objSuperType.IsSubclassOf(GetType(SOLTAVIK.Helm.RegistrarBase.AutoRegistrarBase)) Then
                                                objImplementingType = objSuperType
                                                Exit For
                                            End If
                                        Next

                                        If (Not objImplementingType Is Nothing) Then
                                            ' Activator.CreateInstance needs a public
                                            ' parameterless constructor, and an abstract type
                                            ' makes it throw MissingMethodException; the Object it
                                            ' returns is converted to AutoRegistrarBase by late
                                            ' binding.
                                            objAutoRegistrar = Activator.CreateInstance(objImplementingType)
                                            Dim objRegistrarTemplate As RegistrarTemplate = objRegistrar.RegistrarTemplate()
                                            objRegistrarProperties = objRegistrar.RegistrarProperties

                                            ' prms maps upper-cased property names to string
                                            ' values and is the only input given to the plug-in.
                                            ' Hashtable.Add throws on a repeated key, so two names
                                            ' that match once upper-cased, such as 'Username' in
                                            ' the registrar template and 'USERNAME' among the
                                            ' domain template properties, abort the request
                                            ' through the surrounding Catch.
                                            Dim prms As New Hashtable()
                                            Dim objTemplateProp As RegistrarTemplateProperty
                                            For Each objTemplateProp In objRegistrarTemplate.TemplateProperties
                                                strPropertyValue = ""
                                                ' Value order for registrar template properties: a
                                                ' SYSTEM property always takes its template default,
                                                ' and any other takes the registrar's stored value
                                                ' when there is one, otherwise the template default.
                                                If (objTemplateProp.PropertyType = "SYSTEM") Then
                                                    strPropertyValue = objTemplateProp.DefaultValue
                                                Else
                                                    If (objRegistrarProperties.Contains(objTemplateProp.PropertyName, objRegistrarProperty)) Then
                                                        strPropertyValue = objRegistrarProperty.PropertyValue
                                                    Else
                                                        strPropertyValue = objTemplateProp.DefaultValue
                                                    End If
                                                End If
                                                'Get System Value of Parameter. If the default is %......%
                                                If (strPropertyValue.StartsWith("%") And strPropertyValue.EndsWith("%")) Then
                                                    ' A value wrapped in percent signs is a placeholder
                                                    ' resolved from the live objects; for example,
                                                    ' '%REGISTRAR-x%' becomes the value of the
                                                    ' registrar's public property x. The test uses
                                                    ' non-short-circuit And, and one character can be
                                                    ' both ends, so a lone '%' also matches and resolves
                                                    ' to an empty string. A Nothing value would make
                                                    ' StartsWith throw and end the request through the
                                                    ' Catch.
                                                    strPropertyValue = GetSystemParameterValue(strPropertyValue, DomainRegistrationObj, objRegistrar, objPeriod, objAccount)
                                                End If
                                                ' Keys are upper-cased, so 'ApiKey' and 'APIKEY'
                                                ' from different templates both become the key
                                                ' 'APIKEY'.
                                                prms.Add(objTemplateProp.PropertyName.ToUpper(), strPropertyValue)
                                            Next

                                            'Now add in Domain Registration Template Properties (Custom Properties specific to domain extension and registrar)
                                            Dim objRegTemplateProps As DomainRegistrationTemplatePropertyCollection = Nothing
                                            Dim objRegTemplateCheckboxGroups As DomainRegistrationTemplateCheckboxGroupCollection = Nothing
                                            ' Domain-level template properties and checkbox groups
                                            ' are looked up by the registration's extension name
                                            ' and the registrar's config file path, so each
                                            ' extension and registrar pair can add its own
                                            ' parameters.
                                            objSubResult = DomainRegistrationTemplateEngine.GetInstance.GetDomainRegistrationTemplateProperties(DomainRegistrationObj.ExtensionName, objRegistrar.ConfigFilePath, objRegTemplateProps, objRegTemplateCheckboxGroups)
                                            If objSubResult.Status = ResponseStatus.Success Then
                                                Dim objDomainRegistrationProperty As DomainRegistrationProperty = Nothing
                                                Dim objDomainRegistrationProperties As DomainRegistrationPropertyCollection = Nothing
                                                objDomainRegistrationProperties = DomainRegistrationObj.DomainRegistrationProperties()
                                                Dim objTemplateProperty As DomainRegistrationTemplateProperty
                                                For Each objTemplateProperty In objRegTemplateProps
                                                    strPropertyValue = ""
                                                    ' Same order as for the registrar template, but
                                                    ' stored values come from the registration's own
                                                    ' properties instead of the registrar's.
                                                    If (objTemplateProperty.PropertyType = "SYSTEM") Then
                                                        strPropertyValue = objTemplateProperty.DefaultValue
                                                    Else
                                                        If (objDomainRegistrationProperties.Contains(objTemplateProperty.PropertyName, objDomainRegistrationProperty)) Then
                                                            strPropertyValue = objDomainRegistrationProperty.PropertyValue
                                                        Else
                                                            strPropertyValue = objTemplateProperty.DefaultValue
                                                        End If
                                                    End If
                                                    'Get System Value of Parameter. If the default is %......%
                                                    If (strPropertyValue.StartsWith("%") And strPropertyValue.EndsWith("%")) Then
                                                        strPropertyValue = GetSystemParameterValue(strPropertyValue, DomainRegistrationObj, objRegistrar, objPeriod, objAccount)
                                                    End If
                                                    prms.Add(objTemplateProperty.PropertyName.ToUpper(), strPropertyValue)
                                                Next

                                                'Now Add in the checkboxes.
                                                For Each objProperty As DomainRegistrationTemplateCheckboxGroup In objRegTemplateCheckboxGroups
                                                    strPropertyValue = ""

                                                    ' A checkbox takes the registration's stored value
                                                    ' when one exists, otherwise its IsSelected default
                                                    ' as Boolean.ToString, which is 'True' or 'False'.
                                                    ' Checkbox values are never treated as placeholders.
                                                    If (objDomainRegistrationProperties.Contains(objProperty.Name, objDomainRegistrationProperty)) Then
                                                        strPropertyValue = objDomainRegistrationProperty.PropertyValue
                                                    Else
                                                        strPropertyValue = objProperty.IsSelected.ToString()
                                                    End If

                                                    prms.Add(objProperty.Name.ToUpper(), strPropertyValue)
                                                Next

                                                Dim objRegRequestResult As RegistrarBase.RegistrarRequestResult = Nothing
                                                ' Three target statuses are prepared for the
                                                ' plug-in's three possible answers; DoNotModify
                                                ' means the status is left alone and nothing is
                                                ' saved. blnIsActive copies the returned expiry date
                                                ' on success, and blnIsRegistration copies the
                                                ' returned registration date.
                                                Dim objNewDomainRegStatus_Success As DomainRegistrationStatusEnum = DomainRegistrationStatusEnum.DoNotModify _
                                                , objNewDomainRegStatus_Processing As DomainRegistrationStatusEnum = DomainRegistrationStatusEnum.DoNotModify _
                                                , objNewDomainRegStatus_Rejected As DomainRegistrationStatusEnum = DomainRegistrationStatusEnum.DoNotModify _
                                                , blnIsActive As Boolean = False, blnIsRegistration As Boolean = False

                                                Try
                                                    ' The current status picks the plug-in call.
                                                    ' AwaitingRegistrarResponse registers,
                                                    ' AwaitingRenewalProcessing renews,
                                                    ' AwaitingTransferProcessing transfers,
                                                    ' AwaitingInformationUpdateProcessing updates
                                                    ' information and AwaitingCancellationProcessing
                                                    ' cancels, while the two confirmation statuses poll
                                                    ' for progress. Any other status matches no case, so
                                                    ' no call is made and objRegRequestResult stays
                                                    ' Nothing.
                                                    Select Case DomainRegistrationObj.Status
                                                        Case DomainRegistrationStatusEnum.AwaitingRegistrarResponse
                                                            objNewDomainRegStatus_Success = DomainRegistrationStatusEnum.Active
                                                            objNewDomainRegStatus_Processing = DomainRegistrationStatusEnum.AwaitingRegistrationConfirmation
                                                            objNewDomainRegStatus_Rejected = DomainRegistrationStatusEnum.RegistrationRejectedByRegistrar
                                                            blnIsActive = True
                                                            blnIsRegistration = True
                                                            ' Example: a new registration in
                                                            ' AwaitingRegistrarResponse that the plug-in answers
                                                            ' with Processing moves to
                                                            ' AwaitingRegistrationConfirmation. On a later run
                                                            ' that status polls CheckRegistrationProgress, and a
                                                            ' Succcess answer then sets Active together with the
                                                            ' returned expiry and registration dates.
                                                            objRegRequestResult = objAutoRegistrar.RegisterDomain(prms)
                                                        Case DomainRegistrationStatusEnum.AwaitingRenewalProcessing
                                                            objNewDomainRegStatus_Success = DomainRegistrationStatusEnum.Active
                                                            objNewDomainRegStatus_Processing = DomainRegistrationStatusEnum.AwaitingRenewalConfirmation
                                                            objNewDomainRegStatus_Rejected = DomainRegistrationStatusEnum.RenewalRejectedByRegistrar
                                                            blnIsActive = True
                                                            objRegRequestResult = objAutoRegistrar.RenewDomain(prms)
                                                        Case DomainRegistrationStatusEnum.AwaitingTransferProcessing
                                                            objNewDomainRegStatus_Success = DomainRegistrationStatusEnum.Active
                                                            objNewDomainRegStatus_Processing = DomainRegistrationStatusEnum.AwaitingTransferConfirmation
                                                            objNewDomainRegStatus_Rejected = DomainRegistrationStatusEnum.TransferRejectedByRegistrar
                                                            blnIsActive = True
                                                            blnIsRegistration = True
                                                            objRegRequestResult = objAutoRegistrar.TransferDomain(prms)
                                                        Case DomainRegistrationStatusEnum.AwaitingInformationUpdateProcessing
                                                            objNewDomainRegStatus_Success = DomainRegistrationStatusEnum.Active
                                                            objNewDomainRegStatus_Processing = DomainRegistrationStatusEnum.DoNotModify
                                                            objNewDomainRegStatus_Rejected = DomainRegistrationStatusEnum.InformationUpdateRejectedByRegistrar
                                                            ' An information update still in progress keeps its
                                                            ' current status, and a successful one returns to
                                                            ' Active without touching the expiry date, because
                                                            ' blnIsActive is False here.
                                                            blnIsActive = False
                                                            objRegRequestResult = objAutoRegistrar.UpdateInformation(prms)
                                                        Case DomainRegistrationStatusEnum.AwaitingCancellationProcessing
                                                            objNewDomainRegStatus_Success = DomainRegistrationStatusEnum.Cancelled
                                                            objNewDomainRegStatus_Processing = DomainRegistrationStatusEnum.AwaitingCancellationConfirmation
                                                            objNewDomainRegStatus_Rejected = DomainRegistrationStatusEnum.CancellationRejectedByRegistrar
                                                            blnIsActive = True
                                                            objRegRequestResult = objAutoRegistrar.CancelDomain(prms)
                                                        Case DomainRegistrationStatusEnum.AwaitingTransferConfirmation
                                                            objNewDomainRegStatus_Success = DomainRegistrationStatusEnum.Active
                                                            objNewDomainRegStatus_Processing = DomainRegistrationStatusEnum.DoNotModify
                                                            objNewDomainRegStatus_Rejected = DomainRegistrationStatusEnum.TransferRejectedByRegistrar
                                                            blnIsActive = True
                                                            blnIsRegistration = True
                                                            ' While a transfer is being polled, a Processing
                                                            ' answer changes nothing, so the registration stays
                                                            ' in AwaitingTransferConfirmation and is polled
                                                            ' again on the next run; registration polling below
                                                            ' behaves the same way.
                                                            objRegRequestResult = objAutoRegistrar.CheckTransferProgress(prms)
                                                        Case DomainRegistrationStatusEnum.AwaitingRegistrationConfirmation
                                                            objNewDomainRegStatus_Success = DomainRegistrationStatusEnum.Active
                                                            objNewDomainRegStatus_Processing = DomainRegistrationStatusEnum.DoNotModify
                                                            objNewDomainRegStatus_Rejected = DomainRegistrationStatusEnum.RegistrationRejectedByRegistrar
                                                            blnIsActive = True
                                                            blnIsRegistration = True
                                                            objRegRequestResult = objAutoRegistrar.CheckRegistrationProgress(prms)
                                                    End Select
                                                Catch ex As Exception
                                                    ' A plug-in exception is logged and turned into a
                                                    ' Generic error; objRegRequestResult stays Nothing,
                                                    ' so no status is changed and nothing is saved.
                                                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("The exception {0} occurred while attempting to process the DomainRegistration.", ex.Message))
                                                    objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                                                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to process DomainRegistration: {0}.", ex.StackTrace)
                                                End Try

                                                ' A plug-in that returns Nothing is handled like no
                                                ' call at all: no status change and no error from
                                                ' this step.
                                                If Not objRegRequestResult Is Nothing Then
                                                    Select Case objRegRequestResult.Result
                                                        Case RegistrarBase.RegistrarRequestResult.RequestResult.Succcess
                                                            ' IsDirty is set first because the engine's Save
                                                            ' writes nothing for an object that is neither new
                                                            ' nor dirty. Status and dates change in memory
                                                            ' before the save, so if the save fails the object
                                                            ' keeps the new values while the error is reported.
                                                            If objNewDomainRegStatus_Success <> DomainRegistrationStatusEnum.DoNotModify Then
                                                                DomainRegistrationObj.IsDirty = True
                                                                DomainRegistrationObj.ChangeStatus(objNewDomainRegStatus_Success, True, True, objRegRequestResult)
                                                                ' Which dates are copied depends on the case:
                                                                ' renewal and cancellation copy only the expiry
                                                                ' date, information update copies neither, and
                                                                ' registration, transfer and both confirmation cases
                                                                ' copy both.
                                                                If blnIsActive Then
                                                                    DomainRegistrationObj.ExpiryDate = objRegRequestResult.ExpiryDate
                                                                End If
                                                                If blnIsRegistration Then
                                                                    DomainRegistrationObj.RegistrationDate = objRegRequestResult.RegistrationDate
                                                                End If
                                                                objSubResult = DomainRegistrationObj.Save()
                                                                If objSubResult.Status = ResponseStatus.Error Then
                                                                    objResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                                                                    objResult.AppendChild(objSubResult)
                                                                End If
                                                            End If
                                                        ' A Failure answer moves the registration to the
                                                        ' matching rejected status and leaves its dates as
                                                        ' they were.
                                                        Case RegistrarBase.RegistrarRequestResult.RequestResult.Failure
                                                            If objNewDomainRegStatus_Rejected <> DomainRegistrationStatusEnum.DoNotModify Then
                                                                DomainRegistrationObj.IsDirty = True
                                                                DomainRegistrationObj.ChangeStatus(objNewDomainRegStatus_Rejected, True, True, objRegRequestResult)
                                                                objSubResult = DomainRegistrationObj.Save()
                                                                If objSubResult.Status = ResponseStatus.Error Then
                                                                    objResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                                                                    objResult.AppendChild(objSubResult)
                                                                End If
                                                            End If
                                                        ' A Processing answer is saved only when a
                                                        ' processing status was prepared; for the
                                                        ' information-update case and both confirmation
                                                        ' cases it is DoNotModify, so the registration
                                                        ' waits, unchanged, for the next run.
                                                        Case RegistrarBase.RegistrarRequestResult.RequestResult.Processing
                                                            If objNewDomainRegStatus_Processing <> DomainRegistrationStatusEnum.DoNotModify Then
                                                                DomainRegistrationObj.IsDirty = True
                                                                DomainRegistrationObj.ChangeStatus(objNewDomainRegStatus_Processing, True, True, objRegRequestResult)
                                                                objSubResult = DomainRegistrationObj.Save()
                                                                If objSubResult.Status = ResponseStatus.Error Then
                                                                    objResult.SetResponse(ResponseStatus.Error, ResponseError.DomainRegistrationError, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                                                                    objResult.AppendChild(objSubResult)
                                                                End If
                                                            End If
                                                    End Select
                                                End If
                                            Else
                                                ' The template lookup's failing Result is attached,
                                                ' so the caller can see why the extension's template
                                                ' could not be loaded.
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("Failed to Process Domain Registration/Transfer etc, Could not load DomainRegistration Template '{0}'.", DomainRegistrationObj.DomainRegistrationId))
                                                objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                                                objResult.AppendChild(objSubResult)
                                            End If
                                        Else
                                            ' Reached when the assembly loads but contains no
                                            ' AutoRegistrarBase subclass; the attached sub-result
                                            ' is the last lookup's Result, so the message and
                                            ' error code carry the detail.
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("Failed to Process Domain Registration/Transfer etc, Could not find class that inherits RegistrarBase '{0}'.", DomainRegistrationObj.DomainRegistrationId))
                                            objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                                            objResult.AppendChild(objSubResult)
                                        End If
                                    Catch ex As Exception
                                        ' Failures while loading the assembly, reflecting over it,
                                        ' creating the plug-in or building parameters end here,
                                        ' with the DLL path added to the response.
                                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("The exception {0} occurred while attempting to process the DomainRegistration.", ex.Message))
                                        objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic", "dllpath=" & strFullPathOfDll)
                                        objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to process DomainRegistration: {0} - {1}.", ex.Message, ex.StackTrace)
                                    End Try
                                Else
                                    ' Reported when DllPath does not name an existing file.
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("Failed to Process Domain Registration/Transfer etc, Could not find required dll '{0}'.", DomainRegistrationObj.DomainRegistrationId))
                                    objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                                    objResult.AppendChild(objSubResult)
                                End If
                            End If
                        Else
                            ' The registrar lookup failed; its Result is attached.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("Failed to Process Domain Registration/Transfer etc '{0}'.", DomainRegistrationObj.DomainRegistrationId))
                            objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                            objResult.AppendChild(objSubResult)
                        End If
                    Else
                        ' The period lookup failed, so no parameter could read the period; its
                        ' Result is attached.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("Failed to Process Domain Registration/Transfer etc, Could not obtain Period object '{0}'.", DomainRegistrationObj.DomainRegistrationId))
                        objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                        objResult.AppendChild(objSubResult)
                    End If
                Else
                    ' The extension lookup failed, so neither a period nor a registrar could be
                    ' chosen; its Result is attached.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("Failed to Process Domain Registration/Transfer etc '{0}'.", DomainRegistrationObj.DomainRegistrationId))
                    objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", "DomainRegistrationId=" & DomainRegistrationObj.DomainRegistrationId.ToString)
                    objResult.AppendChild(objSubResult)
                End If

            Catch ex As Exception
                ' Catches exceptions from the lookups and registrar checks that run before the
                ' plug-in block, for example from reading the extension's Registrar.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessRegistration", String.Format("The exception {0} occurred while attempting to save the DomainRegistration.", ex.Message))
                objResult.SetResponse(ResponseStatus.Error, ResponseError.Generic, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DomainRegistration: {0} - {1}.", ex.Message, ex.StackTrace)
            End Try
            Return objResult
        End Function

        ''' <summary>
        ''' Turns a %PREFIX-NAME% placeholder into text. Every percent sign is removed and the rest
        ''' upper-cased; the prefix picks the object, and the remainder is looked up as a public
        ''' property by reflection, its value converted with Convert.ToString. Example:
        ''' '%domainregistration-DomainName%' becomes 'DOMAINREGISTRATION-DOMAINNAME', then
        ''' 'DOMAINNAME', which matches DomainName ignoring case. When the object is Nothing, no
        ''' property matches, or the prefix is unknown, the stripped, upper-cased name itself is
        ''' returned, so '%REGISTRAR-Foo%' with no Foo property gives 'FOO'.
        ''' </summary>
        Private Function GetSystemParameterValue(ByVal ParameterName As String, _
                    Optional ByRef DomainRegistrationObj As DomainRegistration = Nothing, _
                    Optional ByRef RegistrarObj As Registrar = Nothing, _
                    Optional ByRef DomainRegistrationExtPeriodObj As DomainRegistrationExtPeriod = Nothing, _
                    Optional ByRef AccountObj As Account = Nothing) As String
            Dim strValue As String
            Dim objProperty As PropertyInfo

            ' Replace removes every '%', not just the outer pair, so '%A%B%' becomes 'AB' before
            ' any prefix test.
            ParameterName = ParameterName.Replace("%", "").ToUpper()

            ' 'DOMAINREGISTRATION-' cannot match names that start with
            ' 'DOMAINREGISTRATIONEXTPERIOD-', because the character after 'DOMAINREGISTRATION'
            ' differs ('-' against 'E'), so the order of these tests does not matter for the known
            ' prefixes.
            If (ParameterName.StartsWith("DOMAINREGISTRATION-")) Then
                ' Replace removes every occurrence of the prefix, so
                ' 'DOMAINREGISTRATION-DOMAINREGISTRATION-X' loses both and becomes 'X'.
                ParameterName = ParameterName.Replace("DOMAINREGISTRATION-", "")
                If Not DomainRegistrationObj Is Nothing Then
                    ' BindingFlags.Static is included, so static public properties also match. Two
                    ' properties whose names differ only in case make GetProperty throw
                    ' AmbiguousMatchException, which propagates to the caller's Catch. A property
                    ' that returns Nothing gives an empty string.
                    objProperty = DomainRegistrationObj.GetType().GetProperty(ParameterName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)
                    If Not objProperty Is Nothing Then
                        ' GetValue is called with no index arguments, so an indexed property of
                        ' that name would throw TargetParameterCountException to the caller's
                        ' Catch.
                        strValue = Convert.ToString(objProperty.GetValue(DomainRegistrationObj, Nothing))
                    Else
                        ' An unknown property name comes back as itself, for example 'EXPIRYDAYS',
                        ' and the plug-in receives that text as the parameter value.
                        strValue = ParameterName
                    End If
                Else
                    strValue = ParameterName
                End If
            ElseIf (ParameterName.StartsWith("REGISTRAR-")) Then
                ParameterName = ParameterName.Replace("REGISTRAR-", "")
                If Not RegistrarObj Is Nothing Then
                    ' Same lookup and fallback, run against the registrar object.
                    objProperty = RegistrarObj.GetType().GetProperty(ParameterName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)
                    If Not objProperty Is Nothing Then
                        strValue = Convert.ToString(objProperty.GetValue(RegistrarObj, Nothing))
                    Else
                        strValue = ParameterName
                    End If
                Else
                    strValue = ParameterName
                End If
            ElseIf (ParameterName.StartsWith("DOMAINREGISTRATIONEXTPERIOD-")) Then
                ParameterName = ParameterName.Replace("DOMAINREGISTRATIONEXTPERIOD-", "")
                If Not DomainRegistrationExtPeriodObj Is Nothing Then
                    ' Reads from the period that ProcessRegistration chose, so renewals resolve
                    ' against the renewal period and every other status against the registration
                    ' period.
                    objProperty = DomainRegistrationExtPeriodObj.GetType().GetProperty(ParameterName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)
                    If Not objProperty Is Nothing Then
                        strValue = Convert.ToString(objProperty.GetValue(DomainRegistrationExtPeriodObj, Nothing))
                    Else
                        strValue = ParameterName
                    End If
                Else
                    strValue = ParameterName
                End If
            ElseIf (ParameterName.StartsWith("NAMESERVER-")) Then
                ParameterName = ParameterName.Replace("NAMESERVER-", "")
                ' NAMESERVER placeholders are not resolved: both branches return the name after
                ' the prefix, so '%NAMESERVER-NS1%' gives 'NS1' whether or not an account was
                ' supplied.
                If Not AccountObj Is Nothing Then
                    strValue = ParameterName
                Else
                    strValue = ParameterName
                End If
            Else
                ' An unrecognised prefix returns the whole stripped name, for example '%SITE-URL%'
                ' gives 'SITE-URL'.
                strValue = ParameterName
            End If
            Return strValue
        End Function
    End Class

End Namespace
