' Stores and loads domain registration extension records through the Helm4DB stored-procedure
' wrappers, and turns each outcome into a Result carrying a status, a numeric code and a message
' key. GetInstance hands out one shared engine. Create builds a new DomainRegistrationExt and asks
' it to save itself, while Save picks the add or update procedure from the object's IsNew and
' IsDirty flags. The read methods take the connection string from HelmData, stream rows from an
' IDataReader and rebuild objects, turning stored tick counts back into UTC dates; this matches
' Save, which writes dates as Ticks. Each method that opens a connection closes it in a Finally
' block, and every SqlError in a failure is logged before the Result is marked failed.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Language
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration

    ''' <summary>
    ''' Keeps no per-call state; its only Shared field is the cached instance, so the methods can be
    ''' called in any order.
    ''' </summary>
    Public Class DomainRegistrationExtEngine

        ''' <summary>
        ''' Supplies the class label to each Log call below, together with each method's own
        ''' METHOD_NAME constant.
        ''' </summary>
        Private Const CLASS_NAME As String = "DomainRegistrationExtEngine"

#Region " Static:  GetInstance "

        ''' <summary>
        ''' Creates the engine on the first call and returns that same instance after that; New is
        ''' Friend, so code outside the assembly cannot construct its own.
        ''' </summary>
        Friend Shared Function GetInstance() As DomainRegistrationExtEngine
            If _engine Is Nothing Then _engine = New DomainRegistrationExtEngine
            Return _engine
        End Function
        ''' <summary>
        ''' Cached instance; stays Nothing until GetInstance first runs.
        ''' </summary>
        Private Shared _engine As DomainRegistrationExtEngine
#End Region

#Region " New "

        ''' <summary>
        ''' Only writes a log entry; the engine has no fields to initialize.
        ''' </summary>
        Friend Sub New()
            Const METHOD_NAME As String = "New"
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Creating a new object instance.")
        End Sub

#End Region

#Region " Create "

        ''' <summary>
        ''' Stamps the creation and last-modified dates with one UtcNow reading, so a new record
        ''' starts with equal values, then leaves persistence to the object's own Save and returns
        ''' its Result unchanged. DomainRegistrationExtRef is assigned before Save runs, so the
        ''' caller gets the object back even when saving fails. Unlike the other methods, this one
        ''' catches any exception type and turns it into a failure Result with code 1.
        ''' </summary>
        Friend Function Create(ByVal DomainRegistrationExtId As Integer, ByVal RegistrarId As Integer, ByVal ParentDomainRegistrationExtId As Integer, _
                               ByVal Extension As String, ByVal IsAvailable As Boolean, ByVal IsTransferable As Boolean, ByVal TransferExtPeriodId As Integer, ByVal AvailableStartDate As Date, ByVal AvailableEndDate As Date, ByVal TransferFee As Decimal, _
                               ByRef DomainRegistrationExtRef As DomainRegistrationExt) As Result
            Const METHOD_NAME As String = "Create"
            Dim result As Result = Nothing
            ' Read once, so the two date arguments below cannot differ by the time that passes
            ' between calls.
            Dim utcNow As Date = Date.UtcNow

            Try
                DomainRegistrationExtRef = New DomainRegistrationExt(DomainRegistrationExtId, RegistrarId, ParentDomainRegistrationExtId, Extension, IsAvailable, IsTransferable, TransferExtPeriodId, AvailableStartDate, AvailableEndDate, TransferFee, utcNow, utcNow)
                result = DomainRegistrationExtRef.Save()
                ' Only the log message depends on the status; the Result is handed back exactly as
                ' Save produced it.
                If result.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Successfully created DomainRegistrationExt '{0}'.", DomainRegistrationExtId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Failed to create DomainRegistrationExt '{0}'.", DomainRegistrationExtId))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The exception {0} occurred while attempting to create a DomainRegistrationExt.", ex.Message))
                ' Built fresh because result is still Nothing when either the constructor or Save
                ' throws.
                result = New Result
                ' Code 1 with the Generic key marks an unexpected exception; the stack trace goes
                ' to AdvancedErrors, while the exception message appears only in the log.
                result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a DomainRegistrationExt: {0}.", ex.StackTrace)
            End Try
            Return result
        End Function
#End Region

#Region " Delete "

        ''' <summary>
        ''' Deletes by the object's DomainRegistrationExtId and maps the procedure's return code to
        ''' a Result. A return of 0 succeeds with code 2, while -1, -2 and -3 each report a
        ''' different kind of dependent row with codes 5, 6 and 7, passing the extension name as a
        ''' message parameter. Any other return code leaves the Result as constructed, with no
        ''' status set here. The argument is only read, never replaced.
        ''' </summary>
        Friend Function Delete(ByRef DomainRegistrationExtRef As DomainRegistrationExt) As Result
            Const METHOD_NAME As String = "Delete"
            Dim result As New Result
            Dim conn As New SqlConnection
            Dim retVal As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Attempting to delete a DomainRegistrationExt from the database.")
            ' The connection string is fetched outside the Try, so a failure here reaches the
            ' caller as an exception rather than as a Result.
            conn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Executing stored procedure {0} with parameters " & _
                                                                                "(@DomainRegistrationExtId: {1}).", _
                                                                                "DomainRegistrationExtDelete", _
                                                                                DomainRegistrationExtRef.DomainRegistrationExtId))
                ' resultCode is the procedure's return value and selects which branch below fills
                ' the Result.
                Dim resultCode As Integer = Helm4DB.DomainRegistrationExtDelete(conn, DomainRegistrationExtRef.DomainRegistrationExtId, retVal)
                If resultCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} executed successfully.", "DomainRegistrationExtDelete"))
                    ' Code 2 with the procedure name as the storedprocedurename parameter is the
                    ' success pattern every database method here uses.
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtDelete"))
                ElseIf resultCode = -1 Then
                    Dim lang As New Translator
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Unable to delete record as it's in use by some child registrars.")
                    ' Codes 5, 6 and 7 share the DomainRegistrationExtError key and the same
                    ' parameter, so the code number is the only thing that tells the three
                    ' dependency cases apart.
                    result.SetResponse(ResponseStatus.Failure, 5, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtError", _
                                       String.Format("DomainExtension={0}", DomainRegistrationExtRef.ExtensionName))
                ElseIf resultCode = -2 Then
                    Dim lang As New Translator
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Unable to delete record as it's in use by some domain registrations.")
                    result.SetResponse(ResponseStatus.Failure, 6, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtError", _
                                       String.Format("DomainExtension={0}", DomainRegistrationExtRef.ExtensionName))
                ElseIf resultCode = -3 Then
                    Dim lang As New Translator
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Unable to delete record as it's in use by some extension period.")
                    result.SetResponse(ResponseStatus.Failure, 7, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtError", _
                                       String.Format("DomainExtension={0}", DomainRegistrationExtRef.ExtensionName))
                End If
            Catch ex As SqlException
                ' Only SqlException is caught here; any other exception propagates to the caller
                ' after the Finally block runs.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} failed with the following exceptions...", "DomainRegistrationExtDelete"))
                ' Code 3 is the shared SQL failure code, again with the procedure name as its
                ' parameter.
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtDelete"))
                ' Logs each SqlError on its own, because one failed call can carry several errors,
                ' each with its own procedure and number.
                For Each sqlError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                    sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                ' The stack trace goes into AdvancedErrors; the individual SQL messages appear
                ' only in the log.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an DomainRegistrationExt: {0}", ex.StackTrace)
            Finally
                ' The connection is closed only if it reached the Open state; if Open itself
                ' threw, there is nothing to close here.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return result
        End Function

#End Region

#Region " GetDomainRegistrationExt "

        ''' <summary>
        ''' Looks up one record by id. If the procedure returns 0 and yields a row,
        ''' DomainRegistrationExtRef is replaced with a new object built from the columns. When no
        ''' row comes back, the Result still reports success with code 2 and the reference keeps
        ''' whatever the caller passed in, so only the reference shows whether a record was found. A
        ''' non-zero return code leaves the Result as constructed.
        ''' </summary>
        Friend Function GetDomainRegistrationExt(ByVal DomainRegistrationExtId As Integer, ByRef DomainRegistrationExtRef As DomainRegistrationExt) As Result
            Const METHOD_NAME As String = "GetDomainRegistrationExt"
            Dim result As New Result
            Dim conn As New SqlConnection
            Dim reader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Attempting to retrieve DomainRegistrationExt from the database.")
            conn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Executing stored procedure {0} with parameters - DomainRegistrationExtId {1}", _
                                                                                "DomainRegistrationExtGet", DomainRegistrationExtId))
                ' The wrapper passes back an open reader through the ByRef argument; the reader is
                ' read only when the return code is zero.
                Dim resultCode As Integer = Helm4DB.DomainRegistrationExtGet(conn, DomainRegistrationExtId, reader)
                If resultCode = 0 Then
                    ' Only the first row is used; any further rows are ignored.
                    If reader.Read() Then
                        ' Dates are stored as Int64 tick counts and rebuilt with DateTimeKind.Utc,
                        ' matching the .Ticks values Save writes; for example, a stored 0 becomes
                        ' DateTime.MinValue marked as UTC. CInt, CBool and CDec throw
                        ' InvalidCastException on a DBNull column, and the SqlException handler
                        ' below does not catch that.
                        DomainRegistrationExtRef = New DomainRegistrationExt(CInt(reader("DomainRegistrationExtId")), _
                                            CInt(reader("RegistrarId")), CInt(reader("ParentDomainRegistrationExtId")), _
                                            CStr(reader("Extension")), CBool(reader("IsAvailable")), CBool(reader("IsTransferable")), CInt(reader("TransferExtPeriodId")), _
                                            New DateTime(CType(reader("AvailableStartDate"), Long), DateTimeKind.Utc), _
                                            New DateTime(CType(reader("AvailableEndDate"), Long), DateTimeKind.Utc), _
                                            CDec(reader("TransferFee")), _
                                            New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                                            New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' Closed here only on the found path; the Finally block disposes the
                        ' reader whenever it was assigned.
                        reader.Close()
                    End If
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} executed successfully.", "DomainRegistrationExtGet"))
                    ' Success is set after the row check, so it is reported whether or not a row
                    ' was found.
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} failed with the following exceptions...", "DomainRegistrationExtGet"))
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtGet"))
                For Each sqlError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                    sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DomainRegistrationExt (DomainRegistrationExtId: {0} : {1}", DomainRegistrationExtId, ex.StackTrace)
            Finally
                ' The reader is disposed first, before its connection is closed.
                If reader Is Nothing = False Then reader.Dispose()
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return result
        End Function

#End Region

#Region " GetDomainRegistrationExts "

        ''' <summary>
        ''' Appends every row returned for the registrar to DomainRegistrationExtsRef, and creates
        ''' the collection only when the caller passes Nothing. An existing collection is not
        ''' cleared: if it already holds 2 items and the procedure returns 3 rows, it ends with 5.
        ''' If a cast throws partway through, the rows already added stay in the collection.
        ''' </summary>
        Friend Function GetDomainRegistrationExts(ByVal RegistrarId As Integer, ByRef DomainRegistrationExtsRef As DomainRegistrationExtCollection) As Result
            Const METHOD_NAME As String = "GetDomainRegistrationExts"
            Dim result As New Result
            Dim conn As New SqlConnection
            Dim DomainRegistrationExtRef As DomainRegistrationExt
            Dim reader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Attempting to retrieve DomainRegistrationExts from the database.")
            conn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                ' Created inside the Try, so a caller that passes Nothing gets a collection back
                ' even when the query then fails, in which case it is empty.
                If DomainRegistrationExtsRef Is Nothing Then DomainRegistrationExtsRef = New DomainRegistrationExtCollection
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Executing stored procedure {0} with parameters - RegistrarId {1}", _
                                                                                "DomainRegistrationExtsGet", RegistrarId))
                Dim resultCode As Integer = Helm4DB.DomainRegistrationExtsGet(conn, RegistrarId, reader)
                If resultCode = 0 Then
                    ' Reads until the reader is exhausted; zero rows leaves the collection
                    ' unchanged and still produces a success Result.
                    Do While reader.Read()
                        DomainRegistrationExtRef = New DomainRegistrationExt(CInt(reader("DomainRegistrationExtId")), _
                                                                             CInt(reader("RegistrarId")), CInt(reader("ParentDomainRegistrationExtId")), _
                                            CStr(reader("Extension")), CBool(reader("IsAvailable")), CBool(reader("IsTransferable")), CInt(reader("TransferExtPeriodId")), _
                                            New DateTime(CType(reader("AvailableStartDate"), Long), DateTimeKind.Utc), _
                                            New DateTime(CType(reader("AvailableEndDate"), Long), DateTimeKind.Utc), _
                                            CDec(reader("TransferFee")), _
                                            New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                                            New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        DomainRegistrationExtsRef.Add(DomainRegistrationExtRef)
                    Loop
                    ' Closed after the loop; the Finally block still disposes the reader.
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} executed successfully.", "DomainRegistrationExtsGet"))
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtsGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} failed with the following exceptions...", "DomainRegistrationExtsGet"))
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtsGet"))
                For Each sqlError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                    sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DomainRegistrationExts: {0}", ex.StackTrace)
            Finally
                If reader Is Nothing = False Then reader.Dispose()
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Follows the same flow as GetDomainRegistrationExts but selects records by account
        ''' through AccountDomainRegistrationExtsGet, and likewise appends to any collection passed
        ''' in rather than replacing it.
        ''' </summary>
        Friend Function GetAccountDomainRegistrationExts(ByVal AccountId As Integer, ByRef DomainRegistrationExtsRef As DomainRegistrationExtCollection) As Result
            Const METHOD_NAME As String = "GetAccountDomainRegistrationExts"
            Dim result As New Result
            Dim conn As New SqlConnection
            Dim DomainRegistrationExtRef As DomainRegistrationExt
            Dim reader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Attempting to retrieve DomainRegistrationExts from the database.")
            conn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                If DomainRegistrationExtsRef Is Nothing Then DomainRegistrationExtsRef = New DomainRegistrationExtCollection
                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Executing stored procedure {0} with parameters - AccountId {1}", _
                                                                                "DomainRegistrationExtsGet", AccountId))
                ' The account id is the only filter passed; the procedure decides which extensions
                ' belong to that account.
                Dim resultCode As Integer = Helm4DB.AccountDomainRegistrationExtsGet(conn, AccountId, reader)
                If resultCode = 0 Then
                    ' Each row is mapped exactly as in the other two read methods, so a column
                    ' change in any procedure has to be reflected in all three mapping blocks.
                    Do While reader.Read()
                        DomainRegistrationExtRef = New DomainRegistrationExt(CInt(reader("DomainRegistrationExtId")), _
                                                                             CInt(reader("RegistrarId")), CInt(reader("ParentDomainRegistrationExtId")), _
                                            CStr(reader("Extension")), CBool(reader("IsAvailable")), CBool(reader("IsTransferable")), CInt(reader("TransferExtPeriodId")), _
                                            New DateTime(CType(reader("AvailableStartDate"), Long), DateTimeKind.Utc), _
                                            New DateTime(CType(reader("AvailableEndDate"), Long), DateTimeKind.Utc), _
                                            CDec(reader("TransferFee")), _
                                            New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
                                            New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                        DomainRegistrationExtsRef.Add(DomainRegistrationExtRef)
                    Loop
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} executed successfully.", "DomainRegistrationExtsGet"))
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtsGet"))
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} failed with the following exceptions...", "DomainRegistrationExtsGet"))
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtsGet"))
                For Each sqlError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                    sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DomainRegistrationExts: {0}", ex.StackTrace)
            Finally
                If reader Is Nothing = False Then reader.Dispose()
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try

            Return result
        End Function
#End Region

#Region " Save "

        ''' <summary>
        ''' Chooses the write from the object's flags: IsNew runs the add procedure, otherwise
        ''' IsDirty runs the update, and an object that is neither gets back a fresh Result with no
        ''' database call. On success both flags are cleared and a record id is placed in the Result
        ''' with SetInteger. The parms text is built only for the debug log and is never sent to the
        ''' database.
        ''' </summary>
        Friend Function Save(ByRef DomainRegistrationExtRef As DomainRegistrationExt) As Result
            Const METHOD_NAME As String = "Save"
            Dim result As New Result
            Dim conn As New SqlConnection
            Dim parms As New System.Text.StringBuilder

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Attempting to save DomainRegistrationExt data to the database.")

            ' IsNew is checked before IsDirty, so a new object is inserted whether or not it is
            ' marked dirty.
            If DomainRegistrationExtRef.IsNew Then
                '
                ' The DomainRegistrationExt is new and needs to be added.
                '
                conn.ConnectionString = HelmData.GetInstance().GetConnStr()
                Try
                    ' The log shows dates as formatted DateTime values, while the procedure
                    ' receives their Ticks; only CreationDate is logged as ticks.
                    parms.AppendFormat("(@DomainRegistrationExtId: {0}, @Registrar: {1}, @Extension {2}, @IsAvailable {3}, @IsTransferable {4}, @TransferExtPeriodId {5}, @AvailableStartDate {6}, @AvailableEndDate {7} ", _
                                       DomainRegistrationExtRef.DomainRegistrationExtId, DomainRegistrationExtRef.Registrar.RegistrarId, DomainRegistrationExtRef.ExtensionName, DomainRegistrationExtRef.IsAvailable, DomainRegistrationExtRef.IsTransferable, DomainRegistrationExtRef.TransferExtPeriodId, DomainRegistrationExtRef.AvailableStartDate, DomainRegistrationExtRef.AvailableEndDate)
                    parms.AppendFormat("CreationDate: {0})", DomainRegistrationExtRef.CreationDateUTC.Ticks)
                    conn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Executing stored procedure {0} with parameters {1}.", "DomainRegistrationExtAdd", parms.ToString()))
                    Dim DomainRegistrationExtId As Integer
                    Dim retVal As Integer
                    ' No id is sent on insert; the database assigns one and returns it through the
                    ' DomainRegistrationExtId output argument. The parent id and both availability
                    ' dates are passed, with the dates as tick counts; LastModifiedDateUTC is not
                    ' passed on this path.
                    Dim resultCode As Integer = Helm4DB.DomainRegistrationExtAdd(conn, _
                                                                                 DomainRegistrationExtRef.Registrar.RegistrarId, DomainRegistrationExtRef.ParentDomainRegistrationExtId, _
                                                                                 DomainRegistrationExtRef.ExtensionName, DomainRegistrationExtRef.IsAvailable, DomainRegistrationExtRef.IsTransferable, _
                                                                                 DomainRegistrationExtRef.TransferExtPeriodId, DomainRegistrationExtRef.AvailableStartDate.Ticks, DomainRegistrationExtRef.AvailableEndDate.Ticks, _
                                                                                 DomainRegistrationExtRef.TransferFee, DomainRegistrationExtRef.CreationDateUTC.Ticks, DomainRegistrationExtId, retVal)
                    If resultCode = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} executed successfully.", "DomainRegistrationExtAdd"))
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtAdd"))
                        ' The new id is returned through the Result; this method does not write it
                        ' back onto the object.
                        result.SetInteger(DomainRegistrationExtId)
                        ' Clearing both flags means that calling Save again with no further
                        ' changes does nothing.
                        DomainRegistrationExtRef.IsNew = False
                        DomainRegistrationExtRef.IsDirty = False
                    ElseIf resultCode = -1 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "Domain registration extension already exists")
                        ' A return of -1 is reported as an already existing extension, with code 4
                        ' and no message parameter.
                        result.SetResponse(ResponseStatus.Failure, 4, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtError")
                    End If
                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} failed with the following exceptions...", "DomainRegistrationExtAdd"))
                    result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtAdd"))
                    For Each sqlError As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                        sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add an DomainRegistrationExt: {0} - {1}", ex.Message, ex.StackTrace)
                Finally
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            ElseIf DomainRegistrationExtRef.IsDirty Then
                '
                ' The DomainRegistrationExt isn't new and is dirty, so update it.
                '
                conn.ConnectionString = HelmData.GetInstance().GetConnStr()
                Try
                    parms.AppendFormat("(@DomainRegistrationExtId: {0}, @Registrar: {1}, @Extension {2}, @IsAvailable {3}, @IsTransferable {4}, @TransferExtPeriodId {5}, @AvailablestartDate {6}, @AvailableEndDate {7} ", _
                                       DomainRegistrationExtRef.DomainRegistrationExtId, DomainRegistrationExtRef.Registrar.RegistrarId, DomainRegistrationExtRef.ExtensionName, DomainRegistrationExtRef.IsAvailable, DomainRegistrationExtRef.IsTransferable, DomainRegistrationExtRef.TransferExtPeriodId, DomainRegistrationExtRef.AvailableStartDate, DomainRegistrationExtRef.AvailableEndDate)
                    parms.AppendFormat("CreationDate: {0})", DomainRegistrationExtRef.CreationDateUTC.Ticks)
                    conn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Executing stored procedure {0} with parameters {1}.", "DomainRegistrationExtUpdate", parms.ToString()))
                    Dim retVal As Integer
                    ' The update passes the id and the LastModifiedDateUTC ticks in place of the
                    ' creation date, and does not pass ParentDomainRegistrationExtId. Only a zero
                    ' return code changes the Result; any other code leaves it unset and the flags
                    ' untouched.
                    Dim resultCode As Integer = Helm4DB.DomainRegistrationExtUpdate(conn, _
                                                                                    DomainRegistrationExtRef.DomainRegistrationExtId, DomainRegistrationExtRef.Registrar.RegistrarId, DomainRegistrationExtRef.ExtensionName, DomainRegistrationExtRef.IsAvailable, DomainRegistrationExtRef.IsTransferable, DomainRegistrationExtRef.TransferExtPeriodId, DomainRegistrationExtRef.AvailableStartDate.Ticks, DomainRegistrationExtRef.AvailableEndDate.Ticks, _
                                                                                    DomainRegistrationExtRef.TransferFee, DomainRegistrationExtRef.LastModifiedDateUTC.Ticks, retVal)
                    If resultCode = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} executed successfully.", "DomainRegistrationExtUpdate"))
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtUpdate"))
                        result.SetInteger(DomainRegistrationExtRef.DomainRegistrationExtId)
                        ' IsNew is already False on this branch; together with clearing IsDirty,
                        ' this leaves the object clean for the next Save.
                        DomainRegistrationExtRef.IsNew = False
                        DomainRegistrationExtRef.IsDirty = False
                    End If
                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The stored procedure {0} failed with the following exceptions...", "DomainRegistrationExtUpdate"))
                    result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "DomainRegistrationExtUpdate"))
                    For Each sqlError As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                                        sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update a DomainRegistrationExt: {0}: {1}", ex.Message, ex.StackTrace)
                Finally
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            End If

            ' The add, update and no-op paths all return from here; whichever Finally ran has
            ' already closed the connection.
            Return result
        End Function
#End Region

    End Class
End Namespace
