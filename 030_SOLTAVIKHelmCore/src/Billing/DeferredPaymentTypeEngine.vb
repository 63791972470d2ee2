' Creates, reads, saves and deletes deferred payment type records through the BillingDB stored
' procedures, and reports each outcome as a Response.Result instead of throwing. Create builds a
' new DeferredPaymentType with identity -1 and hands persistence to that object's own Save. The
' two Get methods map reader rows back into objects and turn stored tick counts into UTC DateTime
' values. Save picks an add or an update from the object's IsNew and IsDirty flags and clears both
' on success. Each database method opens its own connection and closes it in Finally, and only
' SqlException is turned into a Failure result there.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Billing.Data

Namespace Billing
    ''' <summary>
    ''' Only one instance is shared per process. Callers reach it through GetInstance, and it keeps
    ''' no state between calls besides that instance.
    ''' </summary>
    Friend NotInheritable Class DeferredPaymentTypeEngine
        ''' <summary>
        ''' Holds the single instance. It stays Nothing until the first GetInstance call.
        ''' </summary>
        Private Shared _engine As DeferredPaymentTypeEngine
        Private Const ClassName As String = "DeferredPaymentTypeEngine"

        ''' <summary>
        ''' The constructor is private, so GetInstance is the only way to get an engine.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' Builds the engine lazily on the first call and returns that same object on every later
        ''' call.
        ''' </summary>
        Friend Shared Function GetInstance() As DeferredPaymentTypeEngine
            If DeferredPaymentTypeEngine._engine Is Nothing Then
                DeferredPaymentTypeEngine._engine = New DeferredPaymentTypeEngine()
            End If
            Return DeferredPaymentTypeEngine._engine
        End Function

#Region "Create"

        ''' <summary>
        ''' The new object is assigned to the ByRef argument before saving, so the caller gets it
        ''' back even when saving fails. Unlike the other methods, this one catches every exception
        ''' type. Any exception becomes a Failure result with code 1.
        ''' </summary>
        Friend Function Create(ByVal AccountId As Integer, ByVal Description As String, ByVal Instructions As String, ByVal Enabled As Boolean, ByVal IconName As String, ByRef DeferredPaymentTypeRef As DeferredPaymentType) As Response.Result
            Dim result As Response.Result = Nothing
            ' A single timestamp is captured so that the creation date and the last modified date
            ' of a new record are exactly equal.
            Dim dtUtcNow As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Create", "Attempting to create a Deferred Payment Type.")

            Try
                ' The identity -1 is a placeholder. The real identity comes from the database on
                ' insert.
                DeferredPaymentTypeRef = New DeferredPaymentType(-1, _
                                                                  AccountId, _
                                                                  Description, _
                                                                  Instructions, _
                                                                  Enabled, _
                                                                  IconName, _
                                                                  dtUtcNow, _
                                                                  dtUtcNow)

                ' The outcome of Create is whatever the object's Save returns, unless that call
                ' throws.
                result = DeferredPaymentTypeRef.Save()

                If result.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Create", String.Format("Successfully created Deferred Payment Type (Identity: {0}, Friendly Name: {1}) for Account Id {2}.", DeferredPaymentTypeRef.DeferredPaymentTypeId, DeferredPaymentTypeRef.Instructions, DeferredPaymentTypeRef.AccountId))

                Else
                    ' Logs the Instructions text from the argument, not the Description, to
                    ' identify the failed record.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Create", String.Format("Failed to create Deferred Payment Type {0} for Account Id {1}.", Instructions, AccountId))
                End If

            Catch ex As Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Deferred Payment Type.", ex.Message))
                ' A new Result replaces anything Save may have produced, so the caller sees only
                ' the generic failure with code 1.
                result = New Response.Result()
                result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The stack trace goes into AdvancedErrors, while the log entry above records only
                ' the exception message.
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Deferred Payment Type: {0}.", ex.StackTrace)
            End Try

            Return result
        End Function

#End Region

#Region "Get"

        ''' <summary>
        ''' Fills the ByRef argument from the first row returned for the given identity. If the
        ''' procedure returns no row, the argument keeps whatever the caller passed in, but the
        ''' result is still Success. If the return value is not zero, SetResponse is never called
        ''' and the result is returned exactly as constructed.
        ''' </summary>
        Friend Function GetDeferredPaymentType(ByVal DeferredPaymentTypeId As Integer, ByRef DeferredPaymentTypeRef As DeferredPaymentType) As Response.Result
            Dim result As New Response.Result()
            Dim sqlConn As New SqlConnection()
            Dim dr As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentType", "Attempting to retrieve a Deferred Payment Type from the database.")

            ' The connection string is read outside the Try block. An exception while reading it
            ' goes straight to the caller.
            sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                sqlConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentType", String.Format("Executing stored procedure Billing_DeferredPaymentTypeGet with parameters (@DeferredPaymentTypeId: {0}).", DeferredPaymentTypeId))
                ' The reader is handed back through the ByRef dr argument, and the procedure's
                ' return code is held in retVal. Only a return code of zero leads to reading rows.
                Dim retVal As Integer = BillingDB.Billing_DeferredPaymentTypeGet(sqlConn, DeferredPaymentTypeId, dr)

                If retVal = 0 Then
                    ' Only the first row is read. Any further rows are ignored.
                    If dr.Read() Then
                        ' Every column is converted directly, so a DBNull value would make CInt,
                        ' CStr or CBool throw. That exception is not a SqlException and is not
                        ' caught here. The dates are stored as Int64 ticks of 100 nanoseconds
                        ' each. For example, 864,000,000,000 ticks is exactly one day after
                        ' 0001-01-01, so it becomes 0001-01-02 00:00 marked as UTC.
                        DeferredPaymentTypeRef = New DeferredPaymentType(CInt(dr("DeferredPaymentTypeId")), _
                                                                         CInt(dr("AccountId")), _
                                                                         CStr(dr("Description")), _
                                                                         CStr(dr("Instructions")), _
                                                                         CBool(dr("Enabled")), _
                                                                         CStr(dr("IconName")), _
                                                                         New DateTime(CLng(dr("CreationDate")), DateTimeKind.Utc), _
                                                                         New DateTime(CLng(dr("LastModifiedDate")), DateTimeKind.Utc))
                    End If
                    ' The reader is closed before the success response is set. The Finally block
                    ' still disposes it on every path.
                    dr.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentType", "The stored procedure Billing_DeferredPaymentTypeGet executed successfully.")
                    ' Code 2 marks a successful procedure call and code 3 a SqlException, across
                    ' all database methods here. The procedure name is passed along as a
                    ' name=value string.
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypeGet")
                End If
            Catch sqlEx As SqlException
                Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentType", "The stored procedure Billing_DeferredPaymentTypeGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypeGet")
                ' A single SqlException can carry several SqlError entries. Each one is logged
                ' separately with its procedure name and error number.
                For Each sqlError As SqlError In sqlEx.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentType", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Deferred Payment Type Id: {0}: {1}", DeferredPaymentTypeId, sqlEx.StackTrace)
            Finally
                ' Close the reader if necessary...
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If

                ' Close and dispose of the sql connection...
                If sqlConn.State = ConnectionState.Open Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Rows are appended to the caller's collection rather than replacing its contents. For
        ''' example, passing a collection that already holds 2 items for an account with 3 rows
        ''' leaves 5 items. A new collection is created only when Nothing is passed.
        ''' </summary>
        Friend Function GetDeferredPaymentTypes(ByVal AccountId As Integer, ByRef DeferredPaymentTypesRef As DeferredPaymentTypeCollection) As Response.Result
            Dim result As New Response.Result()
            Dim sqlConn As New SqlConnection()
            Dim dr As IDataReader = Nothing
            ' This one variable is reused on every loop pass. Each Add still receives a newly
            ' constructed object.
            Dim dprt As DeferredPaymentType = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentTypes", "Attempting to retrieve Deferred Payment Types from the database.")
            sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                ' The collection is created before the connection is opened, so a caller that
                ' passed Nothing still gets an empty collection back when opening throws a
                ' SqlException.
                If DeferredPaymentTypesRef Is Nothing Then
                    DeferredPaymentTypesRef = New DeferredPaymentTypeCollection()
                End If

                sqlConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentTypes", String.Format("Executing stored procedure Billing_DeferredPaymentTypesGet with parameters (@AccountId: {0}).", AccountId))
                Dim retVal As Integer = BillingDB.Billing_DeferredPaymentTypesGet(sqlConn, AccountId, dr)

                If retVal = 0 Then
                    ' Each row becomes one object. An account with no rows leaves the collection
                    ' unchanged, and the result still reports Success.
                    While dr.Read()
                        dprt = New DeferredPaymentType(CInt(dr("DeferredPaymentTypeId")), _
                                                       CInt(dr("AccountId")), _
                                                       CStr(dr("Description")), _
                                                       CStr(dr("Instructions")), _
                                                       CBool(dr("Enabled")), _
                                                       CStr(dr("IconName")), _
                                                       New DateTime(CLng(dr("CreationDate")), DateTimeKind.Utc), _
                                                       New DateTime(CLng(dr("LastModifiedDate")), DateTimeKind.Utc))
                        DeferredPaymentTypesRef.Add(dprt)
                    End While
                    ' The reader is closed only after the loop has consumed every row.
                    dr.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentTypes", "The stored procedure Billing_DeferredPaymentTypesGet executed successfully.")
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypesGet")
                End If
            Catch sqlEx As SqlException
                Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentTypes", "The stored procedure Billing_DeferredPaymentTypesGet failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypesGet")
                For Each sqlError As SqlError In sqlEx.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "GetDeferredPaymentTypes", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' The account id is included so a failure can be traced to the list that was
                ' requested.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Deferred Payment Type's for Account Id: {0}: {1}", AccountId, sqlEx.StackTrace)
            Finally
                ' Close the reader if necessary...
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If

                ' Close and dispose of the sql connection...
                If sqlConn.State = ConnectionState.Open Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If
            End Try

            Return result
        End Function

#End Region

#Region "Save"

        ''' <summary>
        ''' Takes the add path when IsNew is set and the update path when only IsDirty is set. If
        ''' neither flag is set, no connection is opened and the result is returned exactly as
        ''' constructed.
        ''' </summary>
        Friend Function Save(ByRef DeferredPaymentTypeRef As DeferredPaymentType) As Response.Result
            Dim result As New Response.Result()
            Dim sqlConn As New SqlConnection()
            Dim logdata As New StringBuilder()

            Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", "Attempting to save Deferred Payment Type data to the database.")

            ' Is the object new or dirty...?
            If (DeferredPaymentTypeRef.IsNew) Then
                sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

                Try
                    ' The log text lists only part of the parameters. Enabled and IconName are
                    ' sent to the procedure but are not logged.
                    logdata.AppendFormat("(@AccountId: {0}, @Description: {1}, ", DeferredPaymentTypeRef.AccountId, DeferredPaymentTypeRef.Description)
                    logdata.AppendFormat("@Instructions: {0}, ", DeferredPaymentTypeRef.Instructions)
                    ' The creation date is logged and sent as raw ticks, the same form the Get
                    ' methods convert back from.
                    logdata.AppendFormat("@CreationDate: {0})", DeferredPaymentTypeRef.CreationDateUTC.Ticks)

                    sqlConn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", String.Format("Executing stored procedure Billing_DeferredPaymentTypeAdd with parameters {0}.", logdata.ToString()))
                    Dim returnValue, newIdentity As Integer
                    ' The new identity and the procedure's own return value come back through the
                    ' ByRef arguments, while retVal carries the call's return code.
                    Dim retVal As Integer = BillingDB.Billing_DeferredPaymentTypeAdd(sqlConn, _
                                                                                     DeferredPaymentTypeRef.AccountId, _
                                                                                     DeferredPaymentTypeRef.Description, _
                                                                                     DeferredPaymentTypeRef.Instructions, _
                                                                                     DeferredPaymentTypeRef.Enabled, _
                                                                                     DeferredPaymentTypeRef.IconName, _
                                                                                     DeferredPaymentTypeRef.CreationDateUTC.Ticks, _
                                                                                     newIdentity, _
                                                                                     returnValue)
                    If retVal = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", "The stored procedure Billing_DeferredPaymentTypeAdd executed successfully.")
                        result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypeAdd")

                        ' The new identity goes back to the caller through the result. This method
                        ' does not write it into the object's DeferredPaymentTypeId.
                        result.SetInteger(newIdentity)
                        ' Clearing both flags means another Save on the same object makes no
                        ' database call until something marks it dirty again.
                        DeferredPaymentTypeRef.IsNew = False
                        DeferredPaymentTypeRef.IsDirty = False
                    End If
                Catch sqlEx As SqlException
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", "The stored procedure Billing_DeferredPaymentTypeAdd failed with the following exceptions...")
                    result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypeAdd")
                    For Each sqlError As SqlError In sqlEx.Errors
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next
                    ' The add path records both the exception message and the stack trace. The Get
                    ' methods record only the stack trace.
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Deferred Payment Type: {0}:- {1}", sqlEx.Message, sqlEx.StackTrace)
                Finally
                    ' Close and dispose of the sql connection... 
                    If sqlConn.State = ConnectionState.Open Then
                        sqlConn.Close()
                        sqlConn.Dispose()
                    End If
                End Try

            ElseIf (DeferredPaymentTypeRef.IsDirty) Then
                ' The update sends LastModifiedDateUTC as it currently stands. This method does
                ' not refresh it, so the caller must set it before saving.
                sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

                Try
                    logdata.AppendFormat("(@DeferredPaymentTypeId: {0}, @AccountId: {1}, ", DeferredPaymentTypeRef.DeferredPaymentTypeId, DeferredPaymentTypeRef.AccountId)
                    logdata.AppendFormat("@Description: {0}, @Instructions: {1}, ", DeferredPaymentTypeRef.Description, DeferredPaymentTypeRef.Instructions)
                    logdata.AppendFormat("@LastModifiedDate: {0})", DeferredPaymentTypeRef.LastModifiedDateUTC.Ticks)

                    sqlConn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", String.Format("Executing stored procedure Billing_DeferredPaymentTypeUpdate with parameters {0}.", logdata.ToString()))
                    Dim returnValue As Integer
                    ' All editable fields are sent along with AccountId. The row is identified by
                    ' DeferredPaymentTypeId.
                    Dim retVal As Integer = BillingDB.Billing_DeferredPaymentTypeUpdate(sqlConn, _
                                                                                        DeferredPaymentTypeRef.DeferredPaymentTypeId, _
                                                                                        DeferredPaymentTypeRef.AccountId, _
                                                                                        DeferredPaymentTypeRef.Description, _
                                                                                        DeferredPaymentTypeRef.Instructions, _
                                                                                        DeferredPaymentTypeRef.Enabled, _
                                                                                        DeferredPaymentTypeRef.IconName, _
                                                                                        DeferredPaymentTypeRef.LastModifiedDateUTC.Ticks, _
                                                                                        returnValue)
                    If retVal = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", "The stored procedure Billing_DeferredPaymentTypeUpdate executed successfully.")
                        result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypeUpdate")
                        ' The existing identity is returned through SetInteger, so a caller can
                        ' read it the same way after either an add or an update.
                        result.SetInteger(DeferredPaymentTypeRef.DeferredPaymentTypeId)

                        ' Setting IsNew to False here has no effect, because this branch runs only
                        ' when IsNew is already False.
                        DeferredPaymentTypeRef.IsNew = False
                        DeferredPaymentTypeRef.IsDirty = False
                    End If

                Catch sqlEx As SqlException
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", "The stored procedure Billing_DeferredPaymentTypeUpdate failed with the following exceptions...")
                    result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypeUpdate")
                    For Each sqlError As SqlError In sqlEx.Errors
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next
                    ' The update path records the message and stack trace in the same way as the
                    ' add path.
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Deferred Payment Type: {0}:- {1}", sqlEx.Message, sqlEx.StackTrace)
                Finally
                    ' Close and dispose of the sql connection... 
                    If sqlConn.State = ConnectionState.Open Then
                        sqlConn.Close()
                        sqlConn.Dispose()
                    End If
                End Try
            End If

            Return result
        End Function

#End Region

#Region "Delete"

        ''' <summary>
        ''' Deletes by identity only, so the rest of the object's fields do not matter. The object's
        ''' IsNew and IsDirty flags are left unchanged after deletion. Passing Nothing would throw a
        ''' NullReferenceException at the log call, which is outside the catch for SqlException.
        ''' </summary>
        Friend Function Delete(ByRef DeferredPaymentTypeRef As DeferredPaymentType) As Response.Result
            Dim result As New Response.Result()
            Dim sqlConn As New SqlConnection()

            Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Delete", "Attempting to delete a Deferred Payment Type from the database.")
            sqlConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                sqlConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Delete", String.Format("Executing stored procedure Billing_DeferredPaymentTypeDelete with parameters (@DeferredPaymentTypeId: {0}).", DeferredPaymentTypeRef.DeferredPaymentTypeId))

                Dim returnValue As Integer
                ' The procedure's own return value comes back through returnValue. Only the call's
                ' return code in retVal decides success.
                Dim retVal As Integer = BillingDB.Billing_DeferredPaymentTypeDelete(sqlConn, DeferredPaymentTypeRef.DeferredPaymentTypeId, returnValue)

                If retVal = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Delete", "The stored procedure Billing_DeferredPaymentTypeDelete executed successfully.")
                    ' Success depends only on the procedure returning zero. It does not confirm
                    ' that a matching row existed.
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypeDelete")
                End If
            Catch sqlEx As SqlException
                Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Delete", "The stored procedure Billing_DeferredPaymentTypeDelete failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_DeferredPaymentTypeDelete")
                For Each sqlError As SqlError In sqlEx.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", DeferredPaymentTypeEngine.ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                ' Unlike the Save paths, the delete path records only the stack trace and not the
                ' exception message.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Deferred Payment Type: {0}", sqlEx.StackTrace)
            Finally
                ' Close and dispose of the sql connection...
                If sqlConn.State = ConnectionState.Open Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If
            End Try

            ' When retVal is not zero and no SqlException occurred, the result is returned without
            ' any status having been set.
            Return result
        End Function

#End Region

    End Class
End Namespace
