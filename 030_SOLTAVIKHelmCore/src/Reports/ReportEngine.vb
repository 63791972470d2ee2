' Loads, creates, updates and deletes Report records through the Helm4DB stored-procedure
' wrappers, and gathers customer-visible reports inherited from an account's ancestors. Each
' database method opens its own SqlConnection from HelmData's connection string and calls one
' wrapper. A zero return code becomes a Success Result, while a caught SqlException becomes a
' Failure Result after every SqlError is logged, and the connection is closed in Finally. Dates
' travel to and from the database as Long tick counts and are rebuilt as UTC Date values. Report
' objects pass in and out through ByRef parameters, while the returned Result carries status,
' messages and, for Save, an integer id.
Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Language
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Text

Namespace Reports
Public Class ReportEngine

#Region "Private Class Members"

   ' The name of this class.
   Private Const CLASS_NAME As String = "ReportEngine"

   ' This client's singleton instance.
   Private Shared _engine As ReportEngine

#End Region

#Region "Class Constructor"

   ''' <summary>
   ''' Creates and initializes the management engine.
   ''' </summary>
   Friend Sub New()
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", _
         "Creating a new object instance.")
   End Sub

#End Region

#Region "Public Methods"

   ''' <summary>
   ''' Gets an instance of this class.
   ''' </summary>
   ''' <returns>An instance of the ReportEngine class.</returns>
   ''' <remarks></remarks>
   Public Shared Function GetInstance() As ReportEngine
      ' The first call creates the engine and stores it in the shared field. Every later call
      ' returns that same object, and the class keeps no per-call state in fields.
      If (_engine Is Nothing) Then
         _engine = New ReportEngine()
      End If
      Return _engine
   End Function

#End Region

#Region "Friend Methods"

   ''' <summary>
   ''' Create a new Report.
   ''' </summary>
   ''' <param name="ReportId">The id of the Report.</param>
   ''' <param name="AccountId">The id of the Account.</param>
   ''' <param name="ReportName">The name of the Report.</param>
   ''' <param name="ReportFriendlyName">The friendly name of The Report.</param>
   ''' <param name="ReportBody">The body of the Report</param>
   ''' <param name="AvailableToCustomers">A flag that indicates if the Report </param>
   ''' is available to Customer accounts.
   ''' <returns>A Result object indicating the success or failure of the
   ''' creation, and if successful, the id of the Report created.</returns>
   ''' <remarks></remarks>
   Friend Function Create(ByVal ReportId As Integer, _
         ByVal AccountId As Integer, _
         ByVal ReportName As String, _
         ByVal ReportFriendlyName As String, _
         ByVal ReportBody As String, _
         ByVal AvailableToCustomers As Boolean, _
         ByRef ReportRef As Report) As Result

      Dim Res As Result = Nothing
      Dim Now As Date

      ' One timestamp feeds both the creation and last-modified dates, so a newly created Report
      ' starts with the two equal.
      Now = Date.UtcNow

      Try
         ' ReportRef is assigned before Save runs, so the caller gets the object back even when
         ' saving fails or throws. ReportId is the caller's value, passed straight to the
         ' constructor.
         ReportRef = New Report(ReportId, _
            AccountId, _
            ReportName, _
            ReportFriendlyName, _
            ReportBody, _
            AvailableToCustomers, _
            Now, _
            Now)
         ' The Report's own Save supplies the Result. Its Status only decides which debug message
         ' is logged, and the Result is returned as received.
         Res = ReportRef.Save()

         If Res.Status = ResponseStatus.Success Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
               String.Format("Successfully created Report '{0}'.", ReportId))
         Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
               String.Format("Failed to create Report '{0}'.", ReportId))
         End If
      Catch ex As Exception
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
            String.Format("The exception {0} occurred while " & _
               "attempting to create a Report.", ex.Message))
         ' Any exception, not only SqlException, replaces whatever Res held with a fresh Failure
         ' Result. Its AdvancedErrors holds the stack trace, while the exception message goes only
         ' to the log.
         Res = New Result()
         Res.SetResponse(ResponseStatus.Failure, 1, _
            "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
         Res.AdvancedErrors = String.Format("The following exception " & _
            "occurred while attempting to create a Report: {0}.", _
            ex.StackTrace)
      End Try

      Return Res
   End Function

   ''' <summary>
   ''' Deleted a Report from the database.
   ''' </summary>
   ''' <param name="ReportRef"></param>
   ''' <returns>A Result object indicating the success or failure of the
   ''' save.</returns>
   ''' <remarks></remarks>
   Friend Function Delete(ByRef ReportRef As Report) As Result
      Dim ReturnValue As Integer
      Dim ReportDeleteRes As Integer
      Dim Res As New Result()
      Dim SqlConn As New SqlConnection()

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
         "Attempting to delete a Report from the database.")

      ' The connection string is set outside Try, so an exception from HelmData reaches the caller
      ' instead of becoming a Failure Result.
      SqlConn.ConnectionString = HelmData.GetInstance().GetConnStr()
      Try
         SqlConn.Open()
         Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
            String.Format("Executing stored procedure ReportDelete with " & _
            "parameters (@ReportId: {0}).", ReportRef.ReportId))

         ' The wrapper's integer return code picks the outcome: 0 is success, and -1 is logged as
         ' the report still being used by child reports. Any other code leaves Res as constructed,
         ' with no response set.
         ReportDeleteRes = Helm4DB.ReportDelete(SqlConn, ReportRef.ReportId, ReturnValue)

         If ReportDeleteRes = 0 Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
               "The stored procedure ReportDelete executed successfully.")

            ' Set the success status.
            Res.SetResponse(ResponseStatus.Success, 2, _
               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ReportDelete")
         ElseIf (ReportDeleteRes = -1) Then
            ' The Translator only looks up a localized format text. String.Format then substitutes
            ' the report's Name into it, so the caller gets a readable reason in AdvancedErrors.
            Dim Translator As New Translator

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                     "Unable to delete Report as it's in use by some " & _
                     "child Reports.")

            ' Set the failure status.
            Res.SetResponse(ResponseStatus.Failure, 3, _
               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ReportDelete")

            ' Set any advanced info.
            Dim Msg As String = String.Format( _
                  Translator.Translate("A3FBE815-F55C-4203-8CAE-F64B666EDC4E", _
                     "DomainRegistrationError", 2), _
                  ReportRef.Name)
            Res.AdvancedErrors = _
                  Msg
         End If
      Catch ex As SqlException
         ' Only SqlException is caught here. Any other exception leaves the method after the
         ' Finally block has run.
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
            "The stored procedure ReportDelete failed with the " & _
            "following exceptions...")

         Res.SetResponse(ResponseStatus.Failure, 3, _
            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
            "storedprocedurename=ReportDelete")

         ' Log each and every exception.
         For Each SqlErr As SqlError In ex.Errors
            ' One SqlException can carry several SqlError entries, so each is logged with its
            ' procedure, number and message. The Result itself keeps only the top-level message
            ' and stack trace.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
               String.Format("Procedure: {0}, Error Number: {1}, " & _
                  "Message: {2}.", SqlErr.Procedure, SqlErr.Number, _
                  SqlErr.Message))
         Next

         Res.AdvancedErrors = String.Format("An exception occurred " & _
            "while attempting to delete a Report: {0}: {1}", ex.Message, _
            ex.StackTrace)
      Finally
         ' The connection is closed whether the procedure succeeded or threw, provided Open had
         ' succeeded.
         If (SqlConn.State = ConnectionState.Open) Then
            SqlConn.Close()
            SqlConn.Dispose()
         End If
      End Try

      Return Res
   End Function

   ''' <summary>
   ''' Gets a particular report.
   ''' </summary>
   ''' <param name="ReportId">The id of the Report</param>
   ''' <returns>A Result object indicating the success or failure of the
   ''' get.</returns>
   ''' <remarks></remarks>
   Friend Function GetReport(ByVal ReportId As Integer, _
                              ByRef ReportRef As Report) As Result

      Dim DataReaderRef As IDataReader = Nothing
      Dim ReportGetRes As Integer
      Dim Res As New Result()
      Dim SqlConn As New SqlConnection()

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReport", _
            "Attempting to retrieve Report from the database.")

      ' Retrieve the report from the database.
      SqlConn.ConnectionString = HelmData.GetInstance().GetConnStr()
      Try
         ' Open sits inside Try along with the wrapper call, so a SqlException raised while
         ' connecting is reported the same way as one raised by the stored procedure.
         SqlConn.Open()

         Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReport", _
            String.Format("Executing stored procedure ReportGet with " & _
            "parameters - ReportId {0}", ReportId))

         ' ReportGet hands back a data reader through DataReaderRef along with a return code. The
         ' reader depends on SqlConn, so it has to be consumed before Finally closes the
         ' connection.
         ReportGetRes = Helm4DB.ReportGet(SqlConn, ReportId, DataReaderRef)

         ' A nonzero return code from ReportGet sets no response, and Res is returned as
         ' constructed.
         If ReportGetRes = 0 Then
            ' Instantiate the domain object.
            If DataReaderRef.Read() Then
               ' Only the first row is used. Column values arrive as Object and are converted
               ' implicitly to the constructor's parameter types. The two date columns hold tick
               ' counts: for example, a stored value of 864000000000 becomes a Date one day past
               ' Date.MinValue, tagged as UTC.
               ReportRef = New Report( _
                  DataReaderRef.Item("ReportId"), _
                  DataReaderRef.Item("AccountId"), _
                  DataReaderRef.Item("ReportName"), _
                  DataReaderRef.Item("ReportFriendlyName"), _
                  DataReaderRef.Item("ReportBody"), _
                  DataReaderRef.Item("AvailableToCustomers"), _
                  New Date(CLng(DataReaderRef.Item("CreationDate")), DateTimeKind.Utc), _
                  New Date(CLng(DataReaderRef.Item("LastModifiedDate")), DateTimeKind.Utc))

               ' When no row comes back, this Close is skipped and ReportRef keeps whatever the
               ' caller passed in, while the Success response below is still set. The Dispose in
               ' Finally releases the reader either way.
               DataReaderRef.Close()
            End If

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReport", _
               "The stored procedure ReportGet executed successfully.")

            ' Set the success status.
            Res.SetResponse(ResponseStatus.Success, 2, _
               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ReportGet")
         End If
      Catch ex As SqlException
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReport", _
            "The stored procedure ReportGet failed with the following " & _
            "exceptions...")

         Res.SetResponse(ResponseStatus.Failure, 3, _
            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
            "storedprocedurename=ReportGet")

         ' Log each and every one of the exceptions.
         For Each SqlErr As SqlError In ex.Errors
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReport", _
               String.Format("Procedure: {0}, Error Number: {1}, " & _
                  "Message: {2}.", SqlErr.Procedure, SqlErr.Number, _
                  SqlErr.Message))
         Next

         Res.AdvancedErrors = _
            String.Format("An exception occurred while attempting to " & _
               "retrieve Report (ReportId: {0} : {1}", _
               ReportId, ex.StackTrace)
      Finally
         ' The reader is disposed before the connection closes, on both the success path and the
         ' SqlException path.
         If DataReaderRef IsNot Nothing Then
            DataReaderRef.Dispose()
         End If

         If (SqlConn.State = ConnectionState.Open) Then
            SqlConn.Close()
            SqlConn.Dispose()
         End If
      End Try

      Return Res
   End Function

   ''' <summary>
   ''' Gets all the reports that are available to a certain Account.
   ''' </summary>
   ''' <param name="AccountId">The id of the account.</param>
   ''' <param name="ReportsRef">A reference to a nexus collection to which
   ''' the Reports will be added.</param>
   ''' <returns>A Result object indicating the success or failure of the
   ''' get.</returns>
   ''' <remarks></remarks>
   Friend Function GetReports(ByVal AccountId As Integer, _
                              ByRef ReportsRef As ReportCollection) As Result

      Dim DataReaderRef As IDataReader = Nothing
      Dim ReportsGetRes As Integer
      Dim Res As New Result()
      Dim SqlConn As New SqlConnection()
      Dim ReportRef As Report

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReports", _
            "Attempting to retrieve Reports from the database.")

      ' Retrieve the reports from the database.
      SqlConn.ConnectionString = HelmData.GetInstance().GetConnStr()
      Try
         SqlConn.Open()

         Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReports", _
            String.Format("Executing stored procedure ReportsGet with " & _
            "parameters - AccountId {0}", AccountId))

         ' Rows are appended to the caller's collection without clearing it first, so entries
         ' already present stay. ReportsRef must already exist whenever at least one row comes
         ' back.
         ReportsGetRes = _
               Helm4DB.ReportsGet(SqlConn, AccountId, DataReaderRef)

         If ReportsGetRes = 0 Then
            ' Instantiate the domain objects.
            While DataReaderRef.Read()
               ' Each row becomes a new Report built the same way as in GetReport, including the
               ' tick-to-UTC date conversion.
               ReportRef = New Report( _
                  DataReaderRef.Item("ReportId"), _
                  DataReaderRef.Item("AccountId"), _
                  DataReaderRef.Item("ReportName"), _
                  DataReaderRef.Item("ReportFriendlyName"), _
                  DataReaderRef.Item("ReportBody"), _
                  DataReaderRef.Item("AvailableToCustomers"), _
                  New Date(CLng(DataReaderRef.Item("CreationDate")), DateTimeKind.Utc), _
                  New Date(CLng(DataReaderRef.Item("LastModifiedDate")), DateTimeKind.Utc))

               ReportsRef.Add(ReportRef)
            End While

            ' A zero return code with no rows leaves ReportsRef unchanged and still reports
            ' Success.
            DataReaderRef.Close()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReports", _
               "The stored procedure ReportsGet executed successfully.")

            ' Set the success status.
            Res.SetResponse(ResponseStatus.Success, 2, _
               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ReportsGet")
         End If
      Catch ex As SqlException
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReports", _
            "The stored procedure ReportsGet failed with the following " & _
            "exceptions...")

         Res.SetResponse(ResponseStatus.Failure, 3, _
            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
            "storedprocedurename=ReportsGet")

         ' Log each and every one of the exceptions.
         For Each SqlErr As SqlError In ex.Errors
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetReports", _
               String.Format("Procedure: {0}, Error Number: {1}, " & _
                  "Message: {2}.", SqlErr.Procedure, SqlErr.Number, _
                  SqlErr.Message))
         Next

         Res.AdvancedErrors = _
            String.Format("An exception occurred while attempting to " & _
               "retrieve Reports: {0}", ex.StackTrace)
      Finally
         If DataReaderRef IsNot Nothing Then
            DataReaderRef.Dispose()
         End If

         If (SqlConn.State = ConnectionState.Open) Then
            SqlConn.Close()
            SqlConn.Dispose()
         End If
      End Try

      Return Res
   End Function

   ''' <summary>
   ''' Saves a Report to the database.
   ''' </summary>
   ''' <param name="ReportRef">The Report to save.</param>
   ''' <returns>A Result object indicating the success or failure of the
   ''' save, and if successful the id of the newly saved Report.</returns>
   ''' <remarks></remarks>
   Friend Function Save(ByRef ReportRef As Report) As Result
      Dim ReturnValue As Integer
      Dim AddReportRes As Integer
      Dim UpdateReportRes As Integer
      Dim ReportId As Integer
      Dim Res As New Result()
      Dim SqlConn As New SqlConnection()
      Dim StrBuilder As New StringBuilder()

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
         "Attempting to save Report data to the database.")

      ' Save the Report.
      If ReportRef.IsNew Then
         ' IsNew is tested before IsDirty, so a new report always goes through ReportAdd whatever
         ' its dirty flag. The connection string is set inside each branch, so a report that is
         ' neither new nor dirty opens no connection and comes back with Res as constructed, with
         ' no response set.
         SqlConn.ConnectionString = HelmData.GetInstance().GetConnStr()
         Try
            ' This parameter text is built only for the debug log; the wrapper call receives the
            ' values directly. Description is the value logged and sent as the friendly name.
            StrBuilder.AppendFormat("(@ReportId: {0}, " & _
               "@AccountId: {1}, @ReportName {2}, @ReportFriendlyName " & _
                  "{3}, @AvailableToCustomers {4} ", _
               ReportRef.ReportId, ReportRef.AccountId, _
               ReportRef.Name, ReportRef.Description, _
               ReportRef.AvailableToCustomers)
            StrBuilder.AppendFormat("CreationDate: {0})", _
               ReportRef.CreationDateUTC.Ticks)

            SqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
               String.Format("Executing stored procedure ReportAdd with " & _
               "parameters {0}.", StrBuilder.ToString()))

            ' ReportAdd receives the creation time as ticks and no ReportId from the object. The
            ' local ReportId after the call is what the Result carries, and ReportRef.ReportId is
            ' not changed here.
            AddReportRes = Helm4DB.ReportAdd(SqlConn, _
               ReportRef.Name, _
               ReportRef.AccountId, _
               ReportRef.Description, _
               ReportRef.Body, _
               ReportRef.AvailableToCustomers, _
               ReportRef.CreationDateUTC.Ticks, ReportId, ReturnValue)

            If AddReportRes = 0 Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                  "The stored procedure ReportAdd executed successfully.")

               ' Set the success status.
               Res.SetResponse(ResponseStatus.Success, 2, _
                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                  "storedprocedurename=ReportAdd")

               ' Save the ReportId.
               Res.SetInteger(ReportId)

               ' Update the Report object to reflect the new state.
               ReportRef.IsNew = False
               ' The flags are cleared only on a zero return code. On any other code, or after a
               ' SqlException, they stay as they were, so the next Save takes the same branch
               ' again.
               ReportRef.IsDirty = False
            End If
         Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
               "The stored procedure ReportAdd failed with the following " & _
               "exceptions...")

            Res.SetResponse(ResponseStatus.Failure, 3, _
               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ReportAdd")

            ' Log each and every one of the exceptions.
            For Each SqlErr As SqlError In ex.Errors
               Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                  String.Format("Procedure: {0}, Error Number: {1}, " & _
                     "Message: {2}.", SqlErr.Procedure, SqlErr.Number, _
                     SqlErr.Message))
            Next

            Res.AdvancedErrors = _
               String.Format("An exception occurred while attempting to " & _
               "add an Report: {0} : {1}", ex.Message, ex.StackTrace)
         Finally
            If (SqlConn.State = ConnectionState.Open) Then
               SqlConn.Close()
               SqlConn.Dispose()
            End If
         End Try

         ' Update an existing Report in the database.
      ElseIf ReportRef.IsDirty Then
         ' This branch runs only for a report that has already been saved and has since been
         ' marked dirty.
         SqlConn.ConnectionString = HelmData.GetInstance().GetConnStr()
         Try
            StrBuilder.AppendFormat("(@ReportId: {0}, " & _
               "@AccountId: {1}, @ReportName {2}, @ReportFriendlyName " & _
                  "{3}, @AvailableToCustomers {4} ", _
               ReportRef.ReportId, ReportRef.AccountId, _
               ReportRef.Name, ReportRef.Description, _
               ReportRef.AvailableToCustomers)
            StrBuilder.AppendFormat("CreationDate: {0})", _
               ReportRef.CreationDateUTC.Ticks)

            SqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                  String.Format("Executing stored procedure ReportUpdate " & _
                  "with parameters {0}.", StrBuilder.ToString()))

            ' The update passes the LastModifiedDateUTC tick count and not the creation date,
            ' together with the editable fields, keyed by the report's existing ReportId.
            UpdateReportRes = Helm4DB.ReportUpdate(SqlConn, _
               ReportRef.ReportId, ReportRef.Name, _
               ReportRef.Description, ReportRef.Body, ReportRef.AvailableToCustomers, _
               ReportRef.LastModifiedDateUTC.Ticks, ReturnValue)

            ' A zero return code sets Success and stores the report's existing ReportId in the
            ' Result, so callers read the id the same way as after an add. It also clears both
            ' state flags.
            If UpdateReportRes = 0 Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                  "The stored procedure ReportUpdate executed successfully.")

               ' Set the success status.
               Res.SetResponse(ResponseStatus.Success, 2, _
                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                  "storedprocedurename=ReportUpdate")

               ' Save the ReportId.
               Res.SetInteger(ReportRef.ReportId)

               ' Update the Report object to reflect the new state.
               ReportRef.IsNew = False
               ReportRef.IsDirty = False
            End If
         Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
               "The stored procedure ReportUpdate failed with the " & _
               "following exceptions...")

            Res.SetResponse(ResponseStatus.Failure, 3, _
               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ReportUpdate")

            ' Log each and every one of the exceptions.
            For Each SqlErr As SqlError In ex.Errors
               Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                  String.Format("Procedure: {0}, Error Number: {1}, " & _
                     "Message: {2}.", SqlErr.Procedure, SqlErr.Number, _
                     SqlErr.Message))
            Next

            Res.AdvancedErrors = _
                  String.Format("An exception occurred while attempting " & _
                  "to update an Report: {0}", ex.StackTrace)
         Finally
            If (SqlConn.State = ConnectionState.Open) Then
               SqlConn.Close()
               SqlConn.Dispose()
            End If
         End Try
      End If

      Return Res
   End Function

   ''' <summary>
   ''' Walks up the account hierarchy one Parent at a time, recursing until an account has no
   ''' parent. At each level it collects that parent's reports that are not system reports and are
   ''' available to customers.
   ''' </summary>
   Friend Shared Function GetParentReports(ByVal AccountObj As Account, _
         ByRef ReportsRef As ReportCollection) As Result

      Dim Res As New Result()

      Try
         If Not AccountObj.Parent Is Nothing Then
            For Each Rpt As Report In AccountObj.Parent.Reports
               ' A name already in the collection blocks the ancestor's report, unless the
               ' existing entry is a system report. Nearer ancestors are visited first, so they
               ' win: if parent P and grandparent G both offer a non-system, customer-available
               ' report named Sales, P's is added and G's is skipped.
               If Not Rpt.IsSystem AndAlso Rpt.AvailableToCustomers AndAlso _
                     (Not ReportsRef.Contains(Rpt.Name) OrElse _
                     ReportsRef.Entry(Rpt.Name).IsSystem) Then
                  ReportsRef.Add(Rpt)
               End If
            Next
            ' Each level hands back the Result from the level above it. The caller therefore
            ' receives the one produced at the topmost ancestor, or at the level where an
            ' exception was caught.
            Res = GetParentReports(AccountObj.Parent, ReportsRef)
         End If
      Catch ex As Exception
         ' An AccountObj of Nothing also lands here, because reading its Parent throws a
         ' NullReferenceException.
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParentReports", _
            String.Format("The exception {0} occurred while " & _
               "attempting to get parent Reports.", ex.Message))
         Res = New Result()
         Res.SetResponse(ResponseStatus.Failure, 1, _
            "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
         Res.AdvancedErrors = String.Format("The following exception " & _
            "occurred while attempting to get parent Reports: {0}.", _
            ex.StackTrace)
      End Try

      ' If an exception ended the walk, Res carries a Failure response; otherwise it is returned
      ' as constructed, with no response set. Reports added before an exception stay in ReportsRef.
      Return Res
   End Function

#End Region

End Class
End Namespace
