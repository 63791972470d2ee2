' Loads, saves and deletes deferred payment status records in the billing database, turning each
' row into a DeferredPaymentStatus object and reporting the outcome through a Result. One shared
' engine instance is reached through GetInstance. Each data method opens its own SqlConnection
' from the BillingData connection string, calls one BillingDB stored-procedure wrapper, and closes
' the connection in a Finally block. Create builds an unsaved object and passes it to the object's
' own Save, while the engine's Save chooses insert or update from the object's IsNew and IsDirty
' flags and clears both on success. Dates travel to and from the database as Int64 tick counts and
' are rebuilt as UTC DateTime values on read.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing
''' <summary>
''' Holds no instance fields, only locals inside each method, so the single shared instance can
''' serve every caller. The class is NotInheritable and its constructor is private, which leaves
''' GetInstance as the only way to get an instance.
''' </summary>
Friend NotInheritable Class DeferredPaymentStatusEngine

#Region "Constuctors"
    ''' <summary>
    ''' Private so that instances come only from GetInstance. It does nothing beyond writing a debug
    ''' log entry.
    ''' </summary>
    Private Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Creates a new Deferred Payment Status object.
    ''' </summary>
    ''' <param name="DeferredPaymentTypeId">The Deferred Payment Type Id.</param>
    ''' <param name="StatusDescription">The Status Description.</param>
    ''' <param name="TriggersPayment">The Triggers Payment.</param>
    ''' <param name="DeferredPaymentStatusRef">A Deferred Payment Status object.</param>
    ''' <returns>A SOLTAVIK.Result object.</returns>
    ''' <remarks></remarks>
    Friend Function Create(ByVal DeferredPaymentTypeId As Integer, _
                           ByVal StatusDescription As String, _
                           ByVal TriggersPayment As Boolean, _
                           ByVal PaymentFailed As Boolean, _
                           ByVal InitialStatus As Boolean, _
                           ByVal OrderNum As Integer, _
                           ByRef DeferredPaymentStatusRef As DeferredPaymentStatus) As Result

        ' Stays Nothing until Save returns a Result or the Catch block builds a failure Result. On
        ' the normal path the method returns exactly what Save produced.
        Dim result As Result = Nothing
        ' Read once so that the creation date and the last-modified date passed below are the same
        ' instant with identical Ticks values. The insert branch of Save later writes those ticks
        ' as CreationDate.
        Dim creationDateUTC As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Deferred Payment Type.")

        ' The id argument is -1 because no row exists yet. This Catch traps every exception type,
        ' not just SqlException, so any exception from the constructor or from Save becomes a
        ' failure Result instead of reaching the caller.
        Try

            ' create the new object
            DeferredPaymentStatusRef = New DeferredPaymentStatus(-1, _
                                                                 DeferredPaymentTypeId, _
                                                                 StatusDescription, _
                                                                 TriggersPayment, _
                                                                 PaymentFailed, _
                                                                 InitialStatus, _
                                                                 OrderNum, _
                                                                 creationDateUTC, _
                                                                 creationDateUTC)

            ' save the new object to the database
            result = DeferredPaymentStatusRef.Save()
            ' Only the logging depends on Status here. The Result from Save is returned unchanged
            ' either way, so callers must check its status themselves.
            If result.Status = ResponseStatus.Success Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                                                            String.Format("Successfully created Deferred Payment Type " & _
                                                                                "(Identity: {0}, Friendly Name: {1}) for Account Id {2}.", _
                                                                                DeferredPaymentStatusRef.DeferredPaymentStatusId, _
                                                                                DeferredPaymentStatusRef.TriggersPayment, _
                                                                                DeferredPaymentStatusRef.DeferredPaymentTypeId))

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                                                           String.Format("Failed to create Deferred Payment Type {0} for Account Id {1}.", _
                                                                               TriggersPayment, _
                                                                               DeferredPaymentTypeId))

            End If

        Catch ex As Exception

            ' Only ex.Message is written to the error log. The stack trace is kept on the Result's
            ' AdvancedErrors instead.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Deferred Payment Type.", ex.Message))

            'return a generic result object on error
            result = New Result
            ' A fresh Result replaces anything Save may have returned before the exception. After
            ' an exception the caller therefore always sees Failure with the GEN_EXCEPTION key.
            result.SetResponse(ResponseStatus.Failure, ResponseKey.GEN_EXCEPTION, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Deferred Payment Type: {0}.", ex.StackTrace)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Retrieves a Deferred Payment Type object.
    ''' </summary>
    ''' <param name="DeferredPaymentStatusId">The Deferred Payment Type Id.</param>
    ''' <param name="DeferredPaymentStatusRef">A Deferred Payment Type object.</param>
    ''' <returns>A SOLTAVIK.Result object.</returns>
    ''' <remarks></remarks>
    Friend Function GetDeferredPaymentStatus(ByVal DeferredPaymentStatusId As Integer, _
                                             ByRef DeferredPaymentStatusRef As DeferredPaymentStatus) As Result

        ' SetResponse fills this Result only on a zero return code or a SqlException. If the
        ' stored procedure returns any other code, the Result is returned as constructed, with no
        ' response set by this method.
        Dim result As New Result
        Dim dbResult As Integer
        Dim conn As New SqlConnection
        ' Starts as Nothing and is assigned only through the ByRef argument of the BillingDB call.
        ' That lets the Finally block tell whether a reader was ever handed back.
        Dim dr As IDataReader = Nothing
        Dim creationDateUTC As DateTime
        Dim lastModifiedDateUTC As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatus", "Attempting to retrieve a Deferred Payment Type from the database.")

        ' The connection string is read before the Try, so an exception thrown while getting it is
        ' not caught by this method.
        conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

        Try

            ' Opening inside the Try means a SqlException while connecting is reported through the
            ' Result, the same way as a failed procedure call.
            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatus", String.Format("Executing stored procedure Billing_DeferredPaymentStatusGet with parameters (@DeferredPaymentStatusId: {0}).", _
                                                                                                   DeferredPaymentStatusId))

            'make call to data
            dbResult = BillingDB.Billing_DeferredPaymentStatusGet(conn, DeferredPaymentStatusId, dr)
            ' Zero is the only return code treated as success, and the reader is read only in this
            ' branch.
            If dbResult = 0 Then

                ' At most one row is read. When no row matches, DeferredPaymentStatusRef keeps
                ' whatever the caller passed in, yet the Result below still reports Success. To
                ' detect a missing record, callers must check the reference rather than the
                ' status.
                If dr.Read Then

                    'populate the object
                    creationDateUTC = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                    ' Dates are stored as Int64 tick counts of 100 nanoseconds from
                    ' DateTime.MinValue and rebuilt with Utc kind. For example, a stored
                    ' 864000000000 becomes DateTime.MinValue plus one day. A DBNull in any column
                    ' makes CType throw InvalidCastException, which the SqlException-only Catch
                    ' does not handle, so it reaches the caller after Finally runs.
                    lastModifiedDateUTC = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)
                    ' Each column is read by name. Renaming or dropping a column in the
                    ' procedure's result set therefore breaks this mapping at run time, not at
                    ' compile time.
                    DeferredPaymentStatusRef = New DeferredPaymentStatus(CType(dr("DeferredPaymentStatusId"), Integer), _
                                                                         CType(dr("DeferredPaymentTypeId"), Integer), _
                                                                         CType(dr("StatusDescription"), String), _
                                                                         CType(dr("TriggersPayment"), Boolean), _
                                                                         CType(dr("PaymentFailed"), Boolean), _
                                                                         CType(dr("InitialStatus"), Boolean), _
                                                                         CType(dr("OrderNum"), Integer), _
                                                                         creationDateUTC, _
                                                                         lastModifiedDateUTC)

                End If

                ' Closed only on the success path. The Finally block still disposes the reader on
                ' every path, including when an exception skips this line.
                dr.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatus", _
                                                                 "The stored procedure Billing_DeferredPaymentStatusGet executed successfully.")

                result.SetResponse(ResponseStatus.Success, _
                                             ResponseKey.SP_SUCCESS, _
                                             "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                             "Generic", _
                                             "storedprocedurename=Billing_DeferredPaymentStatusGet")


            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatus", _
                                                                 "The stored procedure Billing_DeferredPaymentStatusGet failed with the following exceptions...")

            ' Failure uses the SP_ERROR key here, which separates a database error from the
            ' GEN_EXCEPTION key used by Create and Delete.
            result.SetResponse(ResponseStatus.Failure, _
                                               ResponseKey.SP_ERROR, _
                                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                               "Generic", _
                                               "storedprocedurename=Billing_DeferredPaymentStatusGet")

            'do some logging
            For Each err As SqlError In ex.Errors

                ' Each SqlError in the exception gets its own log entry, so a batch that raised
                ' several errors logs all of them.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatus", _
                                                                     String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                               err.Procedure, _
                                                                                               err.Number, _
                                                                                               err.Message))

            Next

            ' The requested id and the stack trace go to AdvancedErrors rather than into the main
            ' response.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve" & _
            " a Deferred Payment Type Id: {0}: {1}", _
                                              DeferredPaymentStatusId, _
                                              ex.StackTrace)

        Finally

            ' The reader is disposed before the connection is closed. This runs even if the reader
            ' was already closed in the success path.
            If Not dr Is Nothing Then dr.Dispose()
            ' In a single-line If, the colon places both Close and Dispose under the condition, so
            ' Dispose runs only when the connection was open. A connection that never opened is
            ' not disposed here.
            If conn.State = ConnectionState.Open Then conn.Close() : conn.Dispose()

        End Try

        'return
        Return result

    End Function

    ''' <summary>
    ''' Retrieves a collection of Deferred Payment Types.
    ''' </summary>
    ''' <param name="DeferredPaymentStatussRef">A collection of Deferred Payment Status objects.</param>
    ''' <returns>A SOLTAVIK.Result object.</returns>
    ''' <remarks></remarks>
    Friend Function GetDeferredPaymentStatuss(ByVal DeferredPaymentTypeId As Integer, _
                                              ByRef DeferredPaymentStatussRef As DeferredPaymentStatusCollection) As Result

        ' As in GetDeferredPaymentStatus, a nonzero return code leaves this Result without a
        ' response set by this method.
        Dim result As New Result
        Dim dbResult As Integer
        Dim conn As New SqlConnection
        Dim dr As IDataReader = Nothing
        ' Reused across rows, but each iteration assigns a new object, so each Add stores a
        ' distinct instance.
        Dim dps As DeferredPaymentStatus = Nothing
        Dim creationDateUTC As DateTime
        Dim lastModifiedDateUTC As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatuss", "Attempting to retrieve Deferred Payment Types from the database.")

        conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

        Try

            ' A collection passed in is reused, not cleared, so rows are appended after any items
            ' it already holds. Calling twice with the same collection yields duplicates.
            If DeferredPaymentStatussRef Is Nothing Then
                DeferredPaymentStatussRef = New DeferredPaymentStatusCollection
            End If

            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatuss", String.Format("Executing stored procedure Billing_DeferredPaymentStatussGet with parameters (@DeferredPaymentTypeId: {0}).", _
                                                                                                   DeferredPaymentTypeId))

            'make call to data
            dbResult = BillingDB.Billing_DeferredPaymentStatussGet(conn, DeferredPaymentTypeId, dr)
            If dbResult = 0 Then

                ' Reads every row the procedure returns and adds them in reader order. Zero rows
                ' leaves the collection as it was and still reports Success.
                While dr.Read

                    'populate the object
                    creationDateUTC = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                    ' Uses the same tick-to-UTC conversion as the single-item read, and DBNull in
                    ' a column fails the same way.
                    lastModifiedDateUTC = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)
                    dps = New DeferredPaymentStatus(CType(dr("DeferredPaymentStatusId"), Integer), _
                                                    CType(dr("DeferredPaymentTypeId"), Integer), _
                                                    CType(dr("StatusDescription"), String), _
                                                    CType(dr("TriggersPayment"), Boolean), _
                                                    CType(dr("PaymentFailed"), Boolean), _
                                                    CType(dr("InitialStatus"), Boolean), _
                                                    CType(dr("OrderNum"), Integer), _
                                                    creationDateUTC, _
                                                    lastModifiedDateUTC)

                    DeferredPaymentStatussRef.Add(dps)

                End While

                dr.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatuss", _
                                                                 "The stored procedure Billing_DeferredPaymentStatussGet executed successfully.")

                result.SetResponse(ResponseStatus.Success, _
                                             ResponseKey.SP_SUCCESS, _
                                             "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                             "Generic", _
                                             "storedprocedurename=Billing_DeferredPaymentStatussGet")


            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatuss", _
                                                                 "The stored procedure Billing_DeferredPaymentStatussGet failed with the following exceptions...")

            ' Items added before the exception stay in the collection, so on failure it may hold a
            ' partial list.
            result.SetResponse(ResponseStatus.Failure, _
                                               ResponseKey.SP_ERROR, _
                                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                               "Generic", _
                                               "storedprocedurename=Billing_DeferredPaymentStatussGet")

            'do some logging
            For Each err As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDeferredPaymentStatuss", _
                                                                     String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                               err.Procedure, _
                                                                                               err.Number, _
                                                                                               err.Message))

            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve" & _
            " Deferred Payment Type's for Account Id: {0}: {1}", _
                                                        DeferredPaymentTypeId, _
                                                        ex.StackTrace)

        Finally

            If Not dr Is Nothing Then dr.Dispose()
            ' Same cleanup rules as GetDeferredPaymentStatus: the reader is disposed if one was
            ' assigned, and the connection is closed and disposed only when open.
            If conn.State = ConnectionState.Open Then conn.Close() : conn.Dispose()

        End Try

        'return
        Return result

    End Function

    ''' <summary>
    ''' Saves (i.e. either updates or inserts) a single Deferred Payment Type.
    ''' </summary>
    ''' <param name="DeferredPaymentStatusRef">A reference to the Deferred Payment Status object.</param>
    ''' <returns>A SOLTAVIK.Result object.</returns>
    ''' <remarks></remarks>
    Friend Function Save(ByRef DeferredPaymentStatusRef As DeferredPaymentStatus) As Result

        ' Returned as constructed, with no database call at all, when the object is neither new
        ' nor dirty.
        Dim result As New Result
        Dim dbResult As Integer
        Dim conn As New SqlConnection
        ' Built only to show parameter values in the debug log. The stored procedures receive
        ' their arguments directly, not this text.
        Dim sp As New StringBuilder
        ' Receives the identity produced by the insert through the ByRef argument of
        ' Billing_DeferredPaymentStatusAdd.
        Dim lastAutoNum As Integer
        Dim rowsAffected As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Deferred Payment Type data to the database.")

        ' IsNew is checked first, so a new object is inserted even if IsDirty is also set. The
        ' update branch runs only for objects that are not new.
        If DeferredPaymentStatusRef.IsNew Then

            'if the object is new, insert it

            conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

            ' Only SqlException is caught. Any other exception goes to the caller after the
            ' Finally block closes an open connection.
            Try

                'build the parameter string 
                sp.AppendFormat("(@DeferredPaymentTypeId: {0}, @StatusDescription: {1}, ", _
                                DeferredPaymentStatusRef.DeferredPaymentTypeId, _
                                DeferredPaymentStatusRef.StatusDescription)

                sp.AppendFormat("@TriggersPayment: {0}, ", _
                                DeferredPaymentStatusRef.TriggersPayment)

                ' The creation date is logged as raw ticks, the same value sent to the database.
                sp.AppendFormat("@CreationDate: {0})", _
                                DeferredPaymentStatusRef.CreationDateUTC.Ticks)

                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_DeferredPaymentStatusAdd with parameters {0}.", _
                                                                                       sp.ToString))

                'make call to data
                dbResult = BillingDB.Billing_DeferredPaymentStatusAdd(conn, _
                                                                      DeferredPaymentStatusRef.DeferredPaymentTypeId, _
                                                                      DeferredPaymentStatusRef.StatusDescription, _
                                                                      DeferredPaymentStatusRef.TriggersPayment, _
                                                                      DeferredPaymentStatusRef.PaymentFailed, _
                                                                      DeferredPaymentStatusRef.InitialStatus, _
                                                                      DeferredPaymentStatusRef.OrderNum, _
                                                                      DeferredPaymentStatusRef.CreationDateUTC.Ticks, _
                                                                      lastAutoNum, _
                                                                      rowsAffected)
                ' On success both flags are cleared, so a second Save with no changes does
                ' nothing. On a nonzero code they stay set, and the next Save tries the same
                ' insert again.
                If dbResult = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DeferredPaymentStatusAdd executed successfully.")

                    result.SetResponse(ResponseStatus.Success, _
                                                   ResponseKey.SP_SUCCESS, _
                                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                   "Generic", _
                                                   "storedprocedurename=Billing_DeferredPaymentStatusAdd")

                    ' The new identity in lastAutoNum reaches the caller only through the Result's
                    ' integer value. This method leaves the object's own DeferredPaymentStatusId
                    ' as it was.
                    result.SetInteger(lastAutoNum)

                    'clean up the object information
                    DeferredPaymentStatusRef.IsNew = False
                    ' With IsNew cleared, later Save calls for this object take the update branch
                    ' once IsDirty is set again.
                    DeferredPaymentStatusRef.IsDirty = False

                End If

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                                                     "The stored procedure Billing_DeferredPaymentStatusAdd failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Failure, _
                                                   ResponseKey.SP_ERROR, _
                                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                   "Generic", _
                                                   "storedprocedurename=Billing_DeferredPaymentStatusAdd")

                'do some logging
                For Each err As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                                                         String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                                   err.Procedure, _
                                                                                                   err.Number, _
                                                                                                   err.Message))

                Next

                ' Unlike the read methods, the failure detail includes the exception message as
                ' well as the stack trace.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Deferred Payment Type: {0}:- {1}", _
                                                           ex.Message, _
                                                           ex.StackTrace)

            Finally

                If conn.State = ConnectionState.Open Then conn.Close() : conn.Dispose()

            End Try

        ElseIf DeferredPaymentStatusRef.IsDirty Then

            'if the object is dirty, update it

            conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

            ' As in the insert branch, only SqlException is turned into a failure Result.
            Try

                'build the parameter string 
                sp.AppendFormat("(@DeferredPaymentStatusId: {0}, @DeferredPaymentTypeId: {1}, ", _
                                DeferredPaymentStatusRef.DeferredPaymentStatusId, DeferredPaymentStatusRef.DeferredPaymentTypeId)

                sp.AppendFormat("@StatusDescription: {0}, @TriggersPayment: {1}, ", _
                                 DeferredPaymentStatusRef.StatusDescription, DeferredPaymentStatusRef.TriggersPayment)

                ' The last-modified ticks sent are whatever the object already holds. This method
                ' does not stamp a new time before updating.
                sp.AppendFormat("@LastModifiedDate: {0})", _
                                DeferredPaymentStatusRef.LastModifiedDateUTC.Ticks)

                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_DeferredPaymentStatusUpdate with parameters {0}.", _
                                                                                       sp.ToString))

                'make call to data
                dbResult = BillingDB.Billing_DeferredPaymentStatusUpdate(conn, _
                                                                         DeferredPaymentStatusRef.DeferredPaymentStatusId, _
                                                                         DeferredPaymentStatusRef.DeferredPaymentTypeId, _
                                                                         DeferredPaymentStatusRef.StatusDescription, _
                                                                         DeferredPaymentStatusRef.TriggersPayment, _
                                                                         DeferredPaymentStatusRef.PaymentFailed, _
                                                                         DeferredPaymentStatusRef.InitialStatus, _
                                                                         DeferredPaymentStatusRef.OrderNum, _
                                                                         DeferredPaymentStatusRef.LastModifiedDateUTC.Ticks, _
                                                                         rowsAffected)
                ' Same flag handling as the insert branch: flags are cleared only on a zero return
                ' code.
                If dbResult = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_DeferredPaymentStatusUpdate executed successfully.")

                    result.SetResponse(ResponseStatus.Success, _
                                                   ResponseKey.SP_SUCCESS, _
                                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                   "Generic", _
                                                   "storedprocedurename=Billing_DeferredPaymentStatusUpdate")

                    ' For an update, the Result's integer is the existing id, so callers read an
                    ' id the same way after either branch.
                    result.SetInteger(DeferredPaymentStatusRef.DeferredPaymentStatusId)

                    'clean up the object information
                    DeferredPaymentStatusRef.IsNew = False
                    DeferredPaymentStatusRef.IsDirty = False

                End If

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                                                     "The stored procedure Billing_DeferredPaymentStatusUpdate failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Failure, _
                                                   ResponseKey.SP_ERROR, _
                                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                   "Generic", _
                                                   "storedprocedurename=Billing_DeferredPaymentStatusUpdate")

                'do some logging
                For Each err As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                                                         String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                                   err.Procedure, _
                                                                                                   err.Number, _
                                                                                                   err.Message))

                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Deferred Payment Type: {0}:- {1}", _
                                                           ex.Message, _
                                                           ex.StackTrace)

            Finally

                If conn.State = ConnectionState.Open Then conn.Close() : conn.Dispose()

            End Try

        End If

        'return
        Return result

    End Function

    ''' <summary>
    ''' Deletes a Deferred Payment Status object from the database.
    ''' </summary>
    ''' <returns>A SOLTAVIK.Result object.</returns>
    ''' <remarks></remarks>
    Friend Function Delete(ByRef DeferredPaymentStatusRef As DeferredPaymentStatus) As Result

        ' As in the other methods, a nonzero return code leaves this Result without a response set
        ' by this method.
        Dim result As New Result
        Dim dbResult As Integer
        Dim conn As New SqlConnection
        Dim rowsAffected As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Deferred Payment Type from the database.")

        conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()

        Try

            ' IsNew is not checked, so an object still holding the -1 id from Create is sent to
            ' the procedure with that id.
            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                                         String.Format("Executing stored procedure Billing_DeferredPaymentStatusDelete with parameters (@DeferredPaymentStatusId: {0}).", _
                                                                                   DeferredPaymentStatusRef.DeferredPaymentStatusId))
            'make the call to the data layer
            dbResult = BillingDB.Billing_DeferredPaymentStatusDelete(conn, _
                                                            DeferredPaymentStatusRef.DeferredPaymentStatusId, _
                                                            rowsAffected)
            ' Success leaves the object's IsNew and IsDirty flags untouched, so the instance still
            ' looks saved after its row is gone.
            If dbResult = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_DeferredPaymentStatusDelete executed successfully.")

                result.SetResponse(ResponseStatus.Success, _
                                             ResponseKey.SP_SUCCESS, _
                                             "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                             "Generic", _
                                             "storedprocedurename=Billing_DeferredPaymentStatusDelete")

            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                                                 "The stored procedure Billing_DeferredPaymentStatusDelete failed with the following exceptions...")

            ' Delete reports a SqlException with GEN_EXCEPTION and the DeferredPaymentStatusError
            ' category, not SP_ERROR and Generic as the other methods do. Callers matching on the
            ' response key see a different value here.
            result.SetResponse(ResponseStatus.Failure, _
                                               ResponseKey.GEN_EXCEPTION, _
                                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                               "DeferredPaymentStatusError")

            'do some logging
            For Each err As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                                                     String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                               err.Procedure, _
                                                                                               err.Number, _
                                                                                               err.Message))

            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Deferred Payment Type: {0}", _
                                                           ex.StackTrace)

        Finally

            ' Same rule as the other methods: Close and Dispose both run only when the connection
            ' is open.
            If conn.State = ConnectionState.Open Then conn.Close() : conn.Dispose()

        End Try

        'return
        Return result

    End Function
#End Region

#Region "Properties"

#End Region


#Region "Members"

    ''' <summary>
    ''' Holds the instance created by GetInstance. Being Shared, it lives as long as the application
    ''' domain.
    ''' </summary>
    Private Shared _engine As DeferredPaymentStatusEngine
    ''' <summary>
    ''' Passed as the class-name argument to every Log call in this class.
    ''' </summary>
    Private Const ClassName As String = "DeferredPaymentStatusEngine"

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on later calls.
    ''' </summary>
    Friend Shared Function GetInstance() As DeferredPaymentStatusEngine

        If _engine Is Nothing Then
            _engine = New DeferredPaymentStatusEngine()
        End If

        Return _engine

    End Function

#End Region

End Class
End Namespace
