' Manages how Registrar records are stored, through one shared engine that callers obtain with
' GetInstance. Create builds a Registrar stamped with the current UTC time and asks that object to
' save itself. Delete, GetRegistrar, GetRegistrars and Save each open their own SqlConnection from
' the HelmData connection string and call one Helm4DB stored-procedure wrapper. Each turns that
' wrapper's integer status, or any SqlException, into a Response.Result. Dates cross the database
' boundary as DateTime tick counts and are rebuilt as UTC when read. Save picks insert or update
' from the Registrar's IsNew and IsDirty flags and clears them only after a zero status.
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration
    
    Public Class RegistrarEngine

#Region "Private Data"
        ''' <summary>
        ''' Passed as the class argument to the log calls in this file, so entries from this engine
        ''' can be told apart from those of other classes.
        ''' </summary>
        Private Const CLASS_NAME As String = "RegistrarEngine"
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Method to create a new instance of Registrar Class
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New()
            log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
        End Sub
#End Region

#Region "Singleton Machanism Data"
        ''' <summary>
        ''' Holds a pointer to the only instance of this engine.
        ''' </summary>
        Private Shared _engine As RegistrarEngine
        ''' <summary>
        ''' Creates the engine on the first call and returns that same instance on every later call.
        ''' The engine keeps no per-call data in fields, so all callers share it.
        ''' </summary>
        Friend Shared Function GetInstance() As RegistrarEngine
            If _engine Is Nothing Then
                _engine = New RegistrarEngine()
            End If
            Return _engine
        End Function
#End Region

#Region "Operations"


        ''' <summary>
        ''' Builds a Registrar from the given values and saves it through the Registrar's own Save.
        ''' On normal completion it returns that Result unchanged. RegistrarRef is assigned before
        ''' saving, so the caller holds the new object even when the save reports failure. Unlike
        ''' the other operations here, any exception is caught, not only SqlException, and becomes a
        ''' Failure result with the stack trace in AdvancedErrors.
        ''' </summary>
        Friend Function Create(ByVal RegistrarId As Integer, ByVal RegistrarGUID As Guid, ByVal AccountId As Integer, _
                                   ByVal Enabled As Boolean, ByVal AutoPay As Boolean, ByVal AutoProcess As Boolean, ByRef RegistrarRef As Registrar) As Response.Result

            ' One UTC timestamp is taken and used for both the creation and last-modified dates,
            ' so a freshly created Registrar has the same value in both.
            Dim DateToday As DateTime = DateTime.UtcNow
            Dim tmpResult As Response.Result = Nothing

            Try

                'initiate a new Registrar instance and return success result
                RegistrarRef = New Registrar(RegistrarId, RegistrarGUID, AccountId, Enabled, AutoPay, AutoProcess, DateToday, DateToday)
                tmpResult = RegistrarRef.Save()
                ' Only the logging depends on the status; the result is returned exactly as Save
                ' produced it in both cases.
                If tmpResult.Status = Response.ResponseStatus.Success Then
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Registrar '{0}'.", RegistrarId))
                Else
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Registrar '{0}'.", RegistrarId))
                End If

            Catch ex As Exception

                log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a Registrar.", ex.Message))

                'The code has failed
                tmpResult = New Response.Result
                ' Code 1 marks an unexpected exception here; the stored-procedure paths below use
                ' code 3 for SQL errors.
                tmpResult.SetResponse(Response.ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                tmpResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Registrar: {0}.", ex.StackTrace)
            End Try

            Return tmpResult
        End Function


        ''' <summary>
        ''' This method deletes a Registrar from database
        ''' </summary>
        ''' <param name="RegistrarRef">The Registrar to delete</param>
        ''' <remarks></remarks>
        Friend Function Delete(ByRef RegistrarRef As Registrar) As Response.Result

            Dim tmpResp As New Response.Result
            Dim conn As New SqlClient.SqlConnection
            Dim Status As Integer
            Dim ErrorMsg As Integer

            log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Registrar from the database.")

            'attempt to connect and execute method on database
            conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr
            ' The connection is opened inside the Try, so a SqlException raised while opening is
            ' reported the same way as one raised by the procedure.
            Try

                conn.Open()
                log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure RegistrarDelete with parameters (@RegistrarId: {0}).", RegistrarRef.RegistrarId))

                ' RegistrarDelete reports its outcome through the returned integer. 0 means the
                ' registrar was deleted. -2, -3 and -4 mean it is still referenced by child
                ' registrars, domain registrations or pending registration orders, as the messages
                ' logged below state. ErrorMsg is filled by reference but is not read here.
                Status = Helm4DB.RegistrarDelete(conn, RegistrarRef.RegistrarId, ErrorMsg)
                'check whether SP executed successfully
                If Status = 0 Then
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure RegistrarDelete executed successfully.")
                    tmpResp.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarDelete")
                ElseIf Status = -2 Then
                    Dim tempLanguage As New Language.Translator
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Unable to delete Registrar as it's in use by some child registrars.")
                    ' The three blocked cases share the same failure GUID and the
                    ' DomainRegistrationError category and differ only in the numeric code: 7 for
                    ' child registrars, 3 for registrations and 9 for pending orders.
                    tmpResp.SetResponse(Response.ResponseStatus.Failure, 7, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError")
                ElseIf Status = -3 Then
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Unable to delete Registrar as it's in use by some domain registrations.")
                    tmpResp.SetResponse(Response.ResponseStatus.Failure, 3, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError")
                ElseIf Status = -4 Then
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Unable to delete Registrar as it's in use by some pending domain registration orders.")
                    tmpResp.SetResponse(Response.ResponseStatus.Failure, 9, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError")
                End If

            Catch SqlEx As SqlClient.SqlException
                log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure RegistrarDelete failed with the following exceptions...")

                ' We have errors set the response
                tmpResp.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarDelete")

                ' Each SqlError in the exception is logged on its own line, because one
                ' SqlException can carry several server messages. The result still holds a single
                ' generic failure.
                For Each serror As SqlClient.SqlError In SqlEx.Errors
                    log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", serror.Procedure, serror.Number, serror.Message))
                Next

                tmpResp.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Registrar: {0}: {1}", SqlEx.Message, SqlEx.StackTrace)

            Finally
                ' Close and Dispose run here whether the procedure succeeded or threw, as long as
                ' the connection reached the Open state.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return tmpResp

        End Function

        ''' <summary>
        ''' This method retrieves a Registrar with matching Registrar id  from data store, if no match found it will return nothing
        ''' </summary>
        ''' <param name="RegistrarId">An Registrar id</param>
        ''' <returns>An instance of Registrar if match found, nothing if not</returns>
        ''' <remarks></remarks>
        Friend Function GetRegistrar(ByVal RegistrarId As Integer, ByRef RegistrarRef As Registrar) As Response.Result

            Dim tmpResp As New Response.Result
            Dim conn As New SqlClient.SqlConnection
            Dim Status As Integer
            Dim dr As IDataReader = Nothing

            log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrar", "Attempting to retrieve Registrar from the database.")

            'attempt to connect and execute method on database
            conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr
            Try
                conn.Open()
                log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrar", String.Format("Executing stored procedure RegistrarGet with parameters - RegistrarId {0}", RegistrarId))
                ' When the status is 0, the wrapper hands back the reader dr by reference,
                ' positioned before its first row.
                Status = Helm4DB.RegistrarGet(conn, RegistrarId, dr)

                If Status = 0 Then
                    ' Only the first row is read. If the procedure returns no rows, RegistrarRef
                    ' keeps whatever the caller passed in, but the result is still Success.
                    ' Callers therefore detect a missing registrar from RegistrarRef, not from the
                    ' status.
                    If dr.Read() Then
                        ' Reader values arrive as Object and are converted implicitly to the
                        ' constructor's parameter types. The dates are stored as tick counts, so
                        ' New DateTime(ticks, DateTimeKind.Utc) restores them; for example,
                        ' 10,000,000 ticks is exactly one second after DateTime.MinValue.
                        RegistrarRef = New Registrar(dr.Item("RegistrarId"), _
                                                  dr.Item("RegistrarGUID"), _
                                                  dr.Item("AccountId"), _
                                                  dr.Item("Enabled"), _
                                                  dr.Item("AutoPay"), _
                                                  dr.Item("AutoProcess"), _
                                                  New DateTime(dr.Item("CreationDate"), DateTimeKind.Utc), _
                                                  New DateTime(dr.Item("LastModifiedDate"), DateTimeKind.Utc))
                        dr.Close()
                    End If
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrar", "The stored procedure RegistrarGet executed successfully.")
                    tmpResp.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarGet")
                End If
            Catch SqlEx As SqlClient.SqlException
                log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrar", "The stored procedure RegistrarGet failed with the following exceptions...")

                ' We have errors set the response
                tmpResp.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarGet")

                For Each serror As SqlClient.SqlError In SqlEx.Errors
                    log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrar", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", serror.Procedure, serror.Number, serror.Message))
                Next

                tmpResp.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Registrar (RegistrarId: {0} : {1}", RegistrarId, SqlEx.StackTrace)
            Finally
                ' The reader is disposed before the connection is closed, which also covers the
                ' path where dr.Close was never reached.
                If dr IsNot Nothing Then dr.Dispose()
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return tmpResp
        End Function


        ''' <summary>
        ''' This method retrieves all Registrars from data store, if no match found it will return nothing
        ''' </summary>
        ''' <param name="RegistrarsRef">A reference to Registrars collection to hold returned Registrars</param>
        ''' <remarks></remarks>
        Friend Function GetRegistrars(ByRef RegistrarsRef As RegistrarCollection) As Response.Result
            ' Delegates to the account overload with -1 as the AccountId. Both entry points then
            ' share one query path, and the meaning of -1 is left to RegistrarsGet.
            Return GetRegistrars(-1, RegistrarsRef)
        End Function


        ''' <summary>
        ''' This method retrieves all Registrars from data store, if no match found it will return nothing
        ''' </summary>
        ''' <param name="RegistrarsRef">A reference to Registrars collection to hold returned Registrars</param>
        ''' <remarks></remarks>
        Friend Function GetRegistrars(ByVal AccountId As Integer, ByRef RegistrarsRef As RegistrarCollection) As Response.Result

            Dim tmpResp As New Response.Result
            Dim conn As New SqlClient.SqlConnection
            Dim Status As Integer
            Dim RegistrarObj As Registrar
            Dim dr As IDataReader = Nothing

            log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrars", "Attempting to retrieve Registrars from the database.")

            'attempt to connect and execute method on database
            conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr
            Try
                conn.Open()
                log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrars", String.Format("Executing stored procedure RegistrarsGet with parameters - AccountId {0}", AccountId))
                Status = Helm4DB.RegistrarsGet(conn, AccountId, dr)

                If Status = 0 Then
                    ' Each row becomes one Registrar added to RegistrarsRef, which must already
                    ' exist. Existing entries are kept, so reusing a collection adds to its
                    ' earlier results. Zero rows still gives Success with nothing added.
                    While (dr.Read())
                        RegistrarObj = New Registrar(dr.Item("RegistrarId"), _
                                                  dr.Item("RegistrarGUID"), _
                                                  dr.Item("AccountId"), _
                                                  dr.Item("Enabled"), _
                                                  dr.Item("AutoPay"), _
                                                  dr.Item("AutoProcess"), _
                                                  New DateTime(dr.Item("CreationDate"), DateTimeKind.Utc), _
                                                  New DateTime(dr.Item("LastModifiedDate"), DateTimeKind.Utc))

                        'load Registrar to collection
                        RegistrarsRef.Add(RegistrarObj)
                    End While
                    ' The reader is closed once all rows have been read; the Finally block then
                    ' disposes it on every path.
                    dr.Close()

                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrars", "The stored procedure RegistrarsGet executed successfully.")
                    tmpResp.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarsGet")
                End If
            Catch SqlEx As SqlClient.SqlException
                log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrars", "The stored procedure RegistrarsGet failed with the following exceptions...")

                ' We have errors set the response
                tmpResp.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarsGet")

                For Each serror As SqlClient.SqlError In SqlEx.Errors
                    log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrars", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", serror.Procedure, serror.Number, serror.Message))
                Next

                tmpResp.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Registrars: {0}", SqlEx.StackTrace)
            Finally
                If dr IsNot Nothing Then dr.Dispose()
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return tmpResp
        End Function

        ''' <summary>
        ''' This method saves Registrar back to data store
        ''' </summary>
        ''' <param name="RegistrarRef">Registrar instance to be updated</param>
        ''' <remarks></remarks>
        Friend Function Save(ByRef RegistrarRef As Registrar) As Response.Result

            ' The result starts empty and is filled only by a branch below. A Registrar that is
            ' neither new nor dirty therefore gets this untouched Result back, and no database
            ' call is made.
            Dim tmpResp As New Response.Result
            Dim conn As New SqlClient.SqlConnection
            Dim ReturnedRegistrarId As Integer
            Dim Status As Integer
            Dim sSql As New System.Text.StringBuilder
            Dim ErrorMsg As Integer

            log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Registrar data to the database.")

            ' first check if this is a new Registrar or existing Registrar with changes
            If RegistrarRef.IsNew Then
                'attempt to connect and execute method on database
                conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr
                Try
                    ' sSql only builds the parameter text for the debug log; the stored procedure
                    ' receives the values directly in the call below.
                    sSql.AppendFormat("(@RegistrarId: {0}, @RegistrarGUID: {1}, @AccountId {2}, @Enabled {3} ", _
                                      RegistrarRef.RegistrarId, _
                                      RegistrarRef.RegistrarGUID, _
                                      RegistrarRef.AccountId, _
                                      RegistrarRef.Enabled)
                    sSql.AppendFormat("CreationDate: {0})", _
                                      RegistrarRef.CreationDateUTC.Ticks)
                    conn.Open()
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure RegistrarAdd with parameters {0}.", sSql.ToString))
                    ' RegistrarAdd receives no RegistrarId; the procedure returns an id through
                    ' ReturnedRegistrarId. The creation date is passed as ticks.
                    Status = Helm4DB.RegistrarAdd( _
                                    conn, _
                                    RegistrarRef.RegistrarGUID, _
                                    RegistrarRef.AccountId, _
                                    RegistrarRef.Enabled, _
                                    RegistrarRef.AutoPay, _
                                    RegistrarRef.AutoProcess, _
                                    RegistrarRef.CreationDateUTC.Ticks, _
                                    ReturnedRegistrarId, _
                                    ErrorMsg)

                    'check whether SP executed successfully
                    If Status = 0 Then
                        log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure RegistrarAdd executed successfully.")
                        'return the result
                        tmpResp.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarAdd")
                        ' The new id reaches the caller through the result's integer value rather
                        ' than being written into RegistrarRef here.
                        tmpResp.SetInteger(ReturnedRegistrarId)

                        ' The flags are cleared only when the status is 0. A failed or non-zero
                        ' insert leaves IsNew set, so a later Save tries the insert again.
                        RegistrarRef.IsNew = False
                        RegistrarRef.IsDirty = False
                    End If
                Catch SqlEx As SqlClient.SqlException
                    log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure RegistrarAdd failed with the following exceptions...")

                    ' We have errors set the response
                    tmpResp.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarAdd")

                    For Each serror As SqlClient.SqlError In SqlEx.Errors
                        log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", serror.Procedure, serror.Number, serror.Message))
                    Next

                    tmpResp.AdvancedErrors = String.Format("An exception occurred while attempting to add an Registrar: {0} : {1}", SqlEx.Message, SqlEx.StackTrace)
                Finally

                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If

                End Try
            ElseIf RegistrarRef.IsDirty Then
                'attempt to connect and execute method on database
                conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr
                Try

                    sSql.AppendFormat("(@RegistrarId: {0}, @RegistrarGUID: {1}, @AccountId {2}, @Enabled {3} ", _
                                      RegistrarRef.RegistrarId, _
                                      RegistrarRef.RegistrarGUID, _
                                      RegistrarRef.AccountId, _
                                      RegistrarRef.Enabled)
                    sSql.AppendFormat("CreationDate: {0})", _
                                      RegistrarRef.CreationDateUTC.Ticks)
                    conn.Open()
                    log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure RegistrarUpdate with parameters {0}.", sSql.ToString))
                    ' The update sends the existing RegistrarId and the last-modified ticks; the
                    ' creation date is not among the values sent.
                    Status = Helm4DB.RegistrarUpdate( _
                                    conn, _
                                    RegistrarRef.RegistrarId, _
                                    RegistrarRef.RegistrarGUID, _
                                    RegistrarRef.AccountId, _
                                    RegistrarRef.Enabled, _
                                    RegistrarRef.AutoPay, _
                                    RegistrarRef.AutoProcess, _
                                    RegistrarRef.LastModifiedDateUTC.Ticks, _
                                    ErrorMsg)

                    'check whether SP executed successfully
                    If Status = 0 Then
                        log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure RegistrarUpdate executed successfully.")
                        'return the result
                        tmpResp.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarUpdate")
                        ' For an update, the returned integer is the Registrar's existing id, so
                        ' callers read the id the same way after either branch.
                        tmpResp.SetInteger(RegistrarRef.RegistrarId)

                        ' Clearing IsDirty on success means a second Save with no further changes
                        ' skips the database entirely.
                        RegistrarRef.IsNew = False
                        RegistrarRef.IsDirty = False
                    End If
                Catch SqlEx As SqlClient.SqlException
                    log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure RegistrarUpdate failed with the following exceptions...")

                    ' We have errors set the response
                    tmpResp.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=RegistrarUpdate")

                    For Each serror As SqlClient.SqlError In SqlEx.Errors
                        log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", serror.Procedure, serror.Number, serror.Message))
                    Next

                    tmpResp.AdvancedErrors = String.Format("An exception occurred while attempting to update an Registrar: {0}", SqlEx.StackTrace)
                Finally

                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If

                End Try
            End If

            Return tmpResp
        End Function

#End Region

    End Class

End Namespace
