' Reads, adds, updates and deletes tax rule county rows through the BillingDB stored procedure
' wrappers, turning rows into TaxRuleCounty objects and each outcome into a Result. Callers reach
' the single shared instance through GetInstance. It keeps no instance state, so every method
' opens its own SqlConnection from BillingData's connection string, runs one procedure, and closes
' the connection in a Finally block. Dates are stored as Long tick counts and rebuilt as UTC
' DateTime values when read. SqlExceptions become a DatabaseCommandFailed Result, with each
' SqlError logged separately and the stack trace kept in AdvancedErrors.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Data.SqlClient

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Billing.Data

Namespace Billing
    Friend NotInheritable Class TaxRuleCountyEngine

        ''' <summary>
        ''' Shared slot for the one engine instance, filled by the first GetInstance call; the
        ''' engine holds no other fields, so every method depends only on its arguments and the
        ''' database.
        ''' </summary>
        Private Shared _engine As TaxRuleCountyEngine
        ''' <summary>
        ''' Passed as the class argument to every Log call so that log entries can be filtered by
        ''' this source.
        ''' </summary>
        Private Const ClassName As String = "TaxRuleCountyEngine"

        ''' <summary>
        ''' Private, so instances come only from GetInstance; the debug line shows when the shared
        ''' instance was first built.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' The first call builds the instance and stores it in _engine; every later call returns
        ''' that same stored object.
        ''' </summary>
        Friend Shared Function GetInstance() As TaxRuleCountyEngine
            If _engine Is Nothing Then
                _engine = New TaxRuleCountyEngine
            End If
            Return _engine
        End Function

        ''' <summary>
        ''' Builds a fresh TaxRuleCounty and hands persistence to its own Save, passing that Result
        ''' back unchanged. The ByRef argument is assigned before Save runs, so the caller holds the
        ''' new object even when Save fails or throws, unless the constructor itself throws.
        ''' </summary>
        Friend Function Create(ByVal TaxRuleId As Integer, ByVal CountyCode As String, ByVal CountryCode As String, _
                               ByRef TaxRuleCountyRef As TaxRuleCounty) As Result
            Dim res As Result = Nothing
            ' One timestamp is used for both dates, so a new record starts with equal creation and
            ' last-modified tick counts.
            Dim Now As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Tax Rule County.")
            Try
                ' Id -1 is passed because no database row exists yet for this county.
                TaxRuleCountyRef = New TaxRuleCounty(-1, TaxRuleId, CountyCode, CountryCode, Now, Now)
                res = TaxRuleCountyRef.Save()
                If res.Status = ResponseStatus.Success Then
                    ' TaxRuleCountyId is read after Save returns, so it shows whatever value Save
                    ' left on the object.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Tax Rule County Id {0} for Account Id {1}.", TaxRuleCountyRef.TaxRuleCountyId, TaxRuleId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Tax Rule County for Account Id {0}.", TaxRuleId))
                End If

            Catch ex As Exception
                ' This catches any exception type, not only SqlException, so failures inside the
                ' object's Save also end up here.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Tax Rule County.", ex.Message))

                ' A new Result is needed because res is still Nothing if the exception came before
                ' Save returned.
                res = New Result
                res.SetResponse(ResponseStatus.Failure, ResponseCode.UnknownError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' Only the stack trace goes into AdvancedErrors; the exception message appears
                ' only in the log line above.
                res.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Tax Rule County: {0}.", ex.StackTrace)
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Loads one county by id into the ByRef argument. If the procedure returns no row, the
        ''' argument is left as the caller passed it but the Result is still Success, so callers
        ''' must check the reference and not just the status.
        ''' </summary>
        Friend Function GetTaxRuleCounty(ByVal TaxRuleCountyId As Integer, ByRef TaxRuleCountyRef As TaxRuleCounty) As Result
            Dim res As New Result
            Dim cn As New SqlConnection
            Dim reader As IDataReader = Nothing
            Dim ex As SqlException
            Dim [error] As SqlError

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCounty", "Attempting to retrieve a Tax Rule from the database.")
            ' This line sits outside the Try, so an exception from the connection string lookup
            ' goes straight to the caller.
            cn.ConnectionString = BillingData.GetInstance().GetConnStr()
            Try
                cn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCounty", String.Format("Executing stored procedure Billing_TaxRuleCountyGet with parameters (@TaxRuleCountyId: {0}).", TaxRuleCountyId))
                ' The wrapper returns an integer status and passes back the open reader through
                ' its argument; only 0 is treated as success.
                Dim i As Integer = BillingDB.Billing_TaxRuleCountyGet( _
                    cn, TaxRuleCountyId, reader)
                ' For a non-zero status no SetResponse call is made, so the caller gets the Result
                ' as first constructed, and the reader is left for the Finally block to dispose.
                If i = 0 Then
                    ' Only the first row is used; any further rows are ignored.
                    If reader.Read Then
                        ' Columns are cast by name, and the two dates are rebuilt from ticks as
                        ' UTC, so 864000000000 ticks gives one day after DateTime.MinValue. A
                        ' DBNull in any column makes CType throw InvalidCastException, which the
                        ' SqlException handler does not catch.
                        TaxRuleCountyRef = New TaxRuleCounty( _
                            CType(reader.Item("TaxRuleCountyId"), Integer), _
                            CType(reader.Item("TaxRuleId"), Integer), _
                            CType(reader.Item("CountyCode"), String), _
                            CType(reader.Item("CountryCode"), String), _
                            New DateTime(CType(reader.Item("CreationDate"), Long), DateTimeKind.Utc), _
                            New DateTime(CType(reader.Item("LastModifiedDate"), Long), DateTimeKind.Utc))
                    End If
                    ' The reader is closed once the row is consumed; the Finally block still
                    ' disposes it for the paths where an exception skips this line.
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCounty", "The stored procedure Billing_TaxRuleCountyGet executed successfully.")
                    res.SetResponse(ResponseStatus.Success, ResponseCode.OK, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountyGet")
                Else
                    ' All other ints not currently handled....until our wise sage figures out why the stored procedure
                    ' ever returns a value other than zero.
                End If

            Catch ex
                ' Only SqlException is caught here; the summary line is followed by one log line
                ' per SqlError in the collection.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCounty", "The stored procedure Billing_TaxRuleCountyGet failed with the following exceptions...")
                res.SetResponse(ResponseStatus.Failure, ResponseCode.DatabaseCommandFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountyGet")
                For Each [error] In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCounty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", [error].Procedure, [error].Number, [error].Message))
                Next
                ' AdvancedErrors gets the id and stack trace; the SQL error details are only in
                ' the per-error log lines.
                res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rule Id {0}): {1}", TaxRuleCountyId, ex.StackTrace)
            Finally
                ' The reader is disposed before the connection is closed, because the reader reads
                ' from that open connection.
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                ' If cn.Open threw, the state is not Open, so neither Close nor Dispose runs for
                ' that connection.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Loads every county for a tax rule and appends it to the ByRef collection. A collection
        ''' passed in is not cleared, so new rows follow existing items; zero rows leave it
        ''' unchanged and still return Success.
        ''' </summary>
        Friend Function GetTaxRuleCountys(ByVal TaxRuleId As Integer, ByRef TaxRuleCountysRef As TaxRuleCountyCollection) As Result
            Dim res As New Result
            Dim cn As New SqlConnection
            Dim reader As IDataReader = Nothing
            Dim county As TaxRuleCounty = Nothing
            Dim ex As SqlException
            Dim [error] As SqlError

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", "Attempting to retrieve Tax Rules from the database.")
            cn.ConnectionString = BillingData.GetInstance().GetConnStr()
            Try
                ' The collection is created inside the Try before the connection opens, so the
                ' caller gets a non-Nothing collection even when the query later fails.
                If TaxRuleCountysRef Is Nothing Then TaxRuleCountysRef = New TaxRuleCountyCollection
                cn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", String.Format("Executing stored procedure Billing_TaxRuleCountysGet with parameters (@TaxRuleId: {0}).", TaxRuleId))
                Dim i As Integer = BillingDB.Billing_TaxRuleCountysGet( _
                    cn, TaxRuleId, reader)
                If i = 0 Then
                    ' Each row becomes a new TaxRuleCounty, added in the order the reader returns
                    ' the rows.
                    Do While reader.Read
                        county = New TaxRuleCounty( _
                            CType(reader.Item("TaxRuleCountyId"), Integer), _
                             CType(reader.Item("TaxRuleId"), Integer), _
                             CType(reader.Item("CountyCode"), String), _
                             CType(reader.Item("CountryCode"), String), _
                             New DateTime(CType(reader.Item("CreationDate"), Long), DateTimeKind.Utc), _
                             New DateTime(CType(reader.Item("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' Add runs once per row; if the cast for a later row throws, items added
                        ' before it stay in the collection.
                        TaxRuleCountysRef.Add(county)
                    Loop
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", "The stored procedure Billing_TaxRuleCountysGet executed successfully.")
                    res.SetResponse(ResponseStatus.Success, ResponseCode.OK, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountysGet")
                Else
                    ' All other ints not currently handled....until our wise sage figures out why the stored procedure
                    ' ever returns a value other than zero.
                End If

            Catch ex
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", "The stored procedure Billing_TaxRuleCountysGet failed with the following exceptions...")
                res.SetResponse(ResponseStatus.Failure, ResponseCode.DatabaseCommandFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountysGet")
                For Each [error] In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", [error].Procedure, [error].Number, [error].Message))
                Next
                ' The failed tax rule id and the stack trace go into AdvancedErrors for the
                ' caller.
                res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rules for Account Id {0}): {1}", TaxRuleId, ex.StackTrace)
            Finally
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Works the same way as GetTaxRuleCountys, appending mapped rows to the collection or
        ''' creating one when Nothing. The rows come from a procedure filtered by both AccountId and
        ''' TaxRuleId, and that procedure alone decides which counties are returned.
        ''' </summary>
        Friend Function GetUnavailableTaxRuleCountys(ByVal AccountId As Integer, ByVal TaxRuleId As Integer, ByRef TaxRuleCountysRef As TaxRuleCountyCollection) As Result
            Dim res As New Result
            Dim cn As New SqlConnection
            Dim reader As IDataReader = Nothing
            Dim county As TaxRuleCounty = Nothing
            Dim ex As SqlException
            Dim [error] As SqlError

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", "Attempting to retrieve Tax Rules from the database.")
            cn.ConnectionString = BillingData.GetInstance().GetConnStr()
            Try
                If TaxRuleCountysRef Is Nothing Then TaxRuleCountysRef = New TaxRuleCountyCollection
                cn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", String.Format("Executing stored procedure Billing_TaxRuleCountysGet with parameters (@TaxRuleId: {0}).", TaxRuleId))
                ' AccountId is passed here in addition to TaxRuleId; the mapping loop below
                ' matches the other list method column for column.
                Dim i As Integer = BillingDB.Billing_TaxRuleUnavailableCountysGet( _
                    cn, AccountId, TaxRuleId, reader)
                If i = 0 Then
                    Do While reader.Read
                        county = New TaxRuleCounty( _
                            CType(reader.Item("TaxRuleCountyId"), Integer), _
                             CType(reader.Item("TaxRuleId"), Integer), _
                             CType(reader.Item("CountyCode"), String), _
                             CType(reader.Item("CountryCode"), String), _
                             New DateTime(CType(reader.Item("CreationDate"), Long), DateTimeKind.Utc), _
                             New DateTime(CType(reader.Item("LastModifiedDate"), Long), DateTimeKind.Utc))
                        ' Items are appended after anything the caller's collection already held.
                        TaxRuleCountysRef.Add(county)
                    Loop
                    reader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", "The stored procedure Billing_TaxRuleCountysGet executed successfully.")
                    res.SetResponse(ResponseStatus.Success, ResponseCode.OK, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountysGet")
                Else
                    ' All other ints not currently handled....until our wise sage figures out why the stored procedure
                    ' ever returns a value other than zero.
                End If

            Catch ex
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", "The stored procedure Billing_TaxRuleCountysGet failed with the following exceptions...")
                res.SetResponse(ResponseStatus.Failure, ResponseCode.DatabaseCommandFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountysGet")
                For Each [error] In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountys", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", [error].Procedure, [error].Number, [error].Message))
                Next
                res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rules for Account Id {0}): {1}", TaxRuleId, ex.StackTrace)
            Finally
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Branches on the object's flags. IsNew runs an add and IsDirty runs an update; if neither
        ''' is set, the database is not contacted and the Result is returned as first constructed. A
        ''' successful call clears both flags, so calling Save again does nothing.
        ''' </summary>
        Friend Function Save(ByRef TaxRuleCountyRef As TaxRuleCounty) As Result
            Dim res As New Result
            Dim returnCode As Integer
            Dim cn As New SqlConnection
            Dim sql As StringBuilder = New StringBuilder
            Dim ex As SqlException
            Dim [error] As SqlError
            Dim nullValue As String = "!$%NULL%$!"
            Dim newTaxRuleCountyId As Integer
            Dim rowsaffected As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Tax Rule data to the database.")
            ' IsNew is checked first, so an object that is both new and dirty is added, not
            ' updated.
            If TaxRuleCountyRef.IsNew Then
                cn.ConnectionString = BillingData.GetInstance().GetConnStr()
                Try
                    ' This builder only formats the parameter text for the debug log; the values
                    ' go to the procedure as separate arguments below.
                    sql.AppendFormat("(@TaxRuleId: {0}, @CountyCode: {1}, ", TaxRuleCountyRef.TaxRuleId, TaxRuleCountyRef.CountyCode)
                    sql.AppendFormat("@CountryCode: {0}, @CreationDate: {1})", TaxRuleCountyRef.CountryCode, TaxRuleCountyRef.CreationDateUTC.Ticks)
                    cn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TaxRuleCountyAdd with parameters {0}.", sql.ToString()))
                    ' After the call, newTaxRuleCountyId is read as the id of the added row;
                    ' rowsaffected is not checked.
                    returnCode = BillingDB.Billing_TaxRuleCountyAdd( _
                        cn, TaxRuleCountyRef.TaxRuleId, _
                        TaxRuleCountyRef.CountyCode, _
                        TaxRuleCountyRef.CountryCode, _
                        TaxRuleCountyRef.CreationDateUTC.Ticks, newTaxRuleCountyId, rowsaffected)

                    If returnCode = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleCountyAdd executed successfully.")
                        res.SetResponse(ResponseStatus.Success, ResponseCode.OK, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountyAdd")
                        ' The new id is passed back only through the Result; this method does not
                        ' write it into TaxRuleCountyRef, so an object built by Create keeps its
                        ' constructed id of -1 here.
                        res.SetInteger(newTaxRuleCountyId)
                        ' Prevent another save
                        TaxRuleCountyRef.IsNew = False
                        TaxRuleCountyRef.IsDirty = False
                    ElseIf returnCode = 666 Then
                        res.SetResponse(ResponseStatus.Failure, ResponseCode.BillingTaxError, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", "CountyCode=" & TaxRuleCountyRef.CountyCode)
                    End If

                Catch ex
                    ' Same handling as the read methods: a summary line, one line per SqlError,
                    ' and DatabaseCommandFailed in the Result.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleCountyAdd failed with the following exceptions...")
                    res.SetResponse(ResponseStatus.Failure, ResponseCode.DatabaseCommandFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountyAdd")
                    For Each [error] In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", [error].Procedure, [error].Number, [error].Message))
                    Next
                    ' Unlike the read methods, the add and update paths put both the exception
                    ' message and the stack trace into AdvancedErrors.
                    res.AdvancedErrors = String.Format("An exception occurred while attempting to add a Tax Rule: {0}, {1}", ex.Message, ex.StackTrace)
                Finally
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try
            ElseIf TaxRuleCountyRef.IsDirty Then
                ' The update branch runs only for objects that are already saved and marked dirty.
                cn.ConnectionString = BillingData.GetInstance().GetConnStr()
                Try
                    sql.AppendFormat("(@TaxRuleCountyId: {0}, @TaxRuleId: {1}, ", TaxRuleCountyRef.TaxRuleCountyId, TaxRuleCountyRef.TaxRuleId)
                    sql.AppendFormat("(@CountyCode: {0}, @CountryCode: {1}, ", TaxRuleCountyRef.CountyCode, TaxRuleCountyRef.CountryCode)
                    sql.AppendFormat("@CreationDate: {0})", TaxRuleCountyRef.LastModifiedDateUTC.Ticks)
                    cn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TaxRuleCountyUpdate with parameters {0}.", sql.ToString()))
                    ' The update sends the id, rule, codes and last-modified ticks; creation ticks
                    ' are not passed, so this call cannot change the stored creation date.
                    returnCode = BillingDB.Billing_TaxRuleCountyUpdate( _
                        cn, TaxRuleCountyRef.TaxRuleCountyId, TaxRuleCountyRef.TaxRuleId, _
                        TaxRuleCountyRef.CountyCode, _
                        TaxRuleCountyRef.CountryCode, _
                        TaxRuleCountyRef.LastModifiedDateUTC.Ticks, rowsaffected)

                    If returnCode = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleCountyUpdate executed successfully.")
                        res.SetResponse(ResponseStatus.Success, ResponseCode.OK, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountyUpdate")
                        ' For an update the Result carries the object's existing id, so callers
                        ' can read the id the same way after either branch.
                        res.SetInteger(TaxRuleCountyRef.TaxRuleCountyId)
                        ' Prevent another save
                        TaxRuleCountyRef.IsNew = False
                        ' Both flags are cleared only on return code 0; any other code leaves the
                        ' object dirty, so a later Save retries the update.
                        TaxRuleCountyRef.IsDirty = False
                    Else
                        ' All other ints not currently handled....until our wise sage figures out why the stored procedure
                        ' ever returns a value other than zero.
                    End If

                Catch ex
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleCountyUpdate failed with the following exceptions...")
                    res.SetResponse(ResponseStatus.Failure, ResponseCode.DatabaseCommandFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountyUpdate")
                    For Each [error] In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", [error].Procedure, [error].Number, [error].Message))
                    Next
                    res.AdvancedErrors = String.Format("An exception occurred while attempting to update a Tax Rule: {0}, {1}", ex.Message, ex.StackTrace)
                Finally
                    ' If the connection never reached Open, this cleanup is skipped, just as in
                    ' the other methods.
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try
            End If
            Return res
        End Function

        ''' <summary>
        ''' Deletes by TaxRuleCountyId only and does not check or change the object's IsNew or
        ''' IsDirty flags. An object that was never saved is sent with whatever id it holds.
        ''' </summary>
        Friend Function Delete(ByRef TaxRuleCountyRef As TaxRuleCounty) As Result
            Dim res As New Result
            Dim ret As Integer
            Dim cn As New SqlConnection
            Dim ex As SqlException
            Dim [error] As SqlError
            Dim rowsaffected As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Tax Rule from the database.")
            cn.ConnectionString = BillingData.GetInstance().GetConnStr()
            Try
                cn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_TaxRuleCountyDelete with parameters (@TaxRuleCountyId: {0}).", TaxRuleCountyRef.TaxRuleCountyId))
                ' rowsaffected is not examined, so a return of 0 gives Success even if no row
                ' matched the id.
                ret = BillingDB.Billing_TaxRuleCountyDelete( _
                    cn, TaxRuleCountyRef.TaxRuleCountyId, rowsaffected)
                If ret = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TaxRuleCountyDelete executed successfully.")
                    res.SetResponse(ResponseStatus.Success, ResponseCode.OK, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountyDelete")
                    ' On success the Result carries the id that was sent for deletion.
                    res.SetInteger(TaxRuleCountyRef.TaxRuleCountyId)
                Else
                    ' All other ints not currently handled....until our wise sage figures out why the stored procedure
                    ' ever returns a value other than zero.
                End If

            Catch ex
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TaxRuleCountyDelete failed with the following exceptions...")
                res.SetResponse(ResponseStatus.Failure, ResponseCode.DatabaseCommandFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountyDelete")
                For Each [error] In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", [error].Procedure, [error].Number, [error].Message))
                Next
                ' Only the stack trace goes into AdvancedErrors here; the SqlError messages are in
                ' the logged lines.
                res.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Tax Rule: {0}", ex.StackTrace)
            Finally
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
            ' For non-zero return codes no response was set, so the Result is returned as first
            ' constructed, the same as in the other methods.
            Return res
        End Function
    End Class
End Namespace
