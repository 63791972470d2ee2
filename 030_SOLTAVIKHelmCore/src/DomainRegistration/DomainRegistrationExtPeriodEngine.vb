' Keeps domain registration extension period records in the database in step with
' DomainRegistrationExtPeriod objects, through one shared engine instance. Create builds a new
' object stamped with the current UTC time and hands it to the object's own Save; Delete, the two
' Get methods and Save each open their own SqlConnection from HelmData, call one Helm4DB stored
' procedure wrapper, and turn its integer return code into a Result. Dates cross the database
' boundary as Int64 tick counts and come back as UTC DateTimes. Only SqlException is turned into
' an error Result in the data methods; any other exception reaches the caller.
Option Strict On
Option Explicit On 

Imports System.Text
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Domain

Namespace DomainRegistration

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The DomainRegistrationExtPeriodEngine is used to access and modify domain registration ext periods.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class DomainRegistrationExtPeriodEngine

        ''' <summary>
        ''' Lazily filled by GetInstance and then reused for every later call, so all callers share
        ''' one engine; the engine keeps no other state.
        ''' </summary>
        Private Shared _engine As DomainRegistrationExtPeriodEngine
        ''' <summary>
        ''' Passed as the class argument to every Log call so log lines from this engine can be
        ''' filtered together.
        ''' </summary>
        Private Const CLASS_NAME As String = "DomainRegistrationExtPeriodEngine"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Friend Sub New()
            ' Only logs; construction is reached through GetInstance, which keeps a single
            ' instance.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", _
                String.Format("Creating a new object instance."))
        End Sub

        ''' <summary>
        ''' Return a handle to this class (global object will be created if necessary).
        ''' </summary>
        Friend Shared Function GetInstance() As DomainRegistrationExtPeriodEngine
            ' The first call builds the engine and every later call returns that same object.
            If _engine Is Nothing Then
                _engine = New DomainRegistrationExtPeriodEngine()
            End If
            Return _engine
        End Function

        ''' <summary>
        ''' Common function to create a DomainRegistrationExtPeriod.
        ''' </summary>
        ''' <remarks>While this function attempts to gracefully handle errors,
        ''' callers of this function should try to assure that the domain registration ext period
        ''' will be able to be created prior to calling the function.</remarks>
        Friend Function Create( _
                        ByVal DomainRegistrationExtPeriodId As Integer, _
                        ByVal DomainRegistrationExtId As Integer, _
                        ByVal ParentDomainRegistrationExtPeriodId As Integer, _
                        ByVal Years As Integer, _
                        ByVal IsAvailable As Boolean, _
                        ByVal IsRenewable As Boolean, _
                        ByVal AvailableStartDate As Date, _
                        ByVal AvailableEndDate As Date, _
                        ByVal RenewalFee As Decimal, _
                        ByVal RegistrationFee As Decimal, _
                        ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod _
                        ) As Result

            ' Stays Nothing until either Save returns a Result or the catch block builds an error
            ' one, so a Result is always returned.
            Dim result As Result = Nothing
            ' Read once so the creation and last-modified stamps are the identical UTC instant on
            ' a newly created period.
            Dim creationDate As Date = System.DateTime.UtcNow
            Try
                ' The ByRef parameter is assigned before Save runs, so the caller holds the built
                ' object even when saving fails or throws.
                DomainRegistrationExtPeriodRef = New DomainRegistrationExtPeriod( _
                                DomainRegistrationExtPeriodId, _
                                DomainRegistrationExtId, _
                                ParentDomainRegistrationExtPeriodId, _
                                Years, _
                                IsAvailable, _
                                IsRenewable, _
                                AvailableStartDate, _
                                AvailableEndDate, _
                                RenewalFee, _
                                RegistrationFee, _
                                creationDate, _
                                creationDate _
                                )

                ' The entity's own Save decides between add and update; its Result is passed back
                ' unchanged apart from logging.
                result = DomainRegistrationExtPeriodRef.Save()
                ' Success and failure differ here only in the log line; the caller reads the
                ' outcome from the returned Result.
                If result.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                        String.Format("Successfully created DomainRegistrationExtPeriod '{0}'.", DomainRegistrationExtPeriodId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                        String.Format("Failed to create DomainRegistrationExtPeriod '{0}'.", DomainRegistrationExtPeriodId))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                    String.Format("The exception {0} occurred while attempting to create a DomainRegistrationExtPeriod.", ex.Message))
                ' Any exception, not only SqlException, lands here, and the Result Save might have
                ' produced is replaced by this generic error.
                result = New Result()
                ' Code 1 marks the failure as arising in Create itself, apart from the code 2 and
                ' 3 responses the data methods set.
                result.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                result.AdvancedErrors = _
                    String.Format("The following exception occurred while attempting to create a DomainRegistrationExtPeriod: {0}.", ex.StackTrace)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Common function to delete a DomainRegistrationExtPeriod.
        ''' </summary>
        ''' <param name="DomainRegistrationExtPeriodRef"></param>
        ''' <returns>Result</returns>
        Friend Function Delete(ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod) As Result

            ' Starts with no response set; each branch below fills it in.
            Dim result As New Result()

            ' Create the connection object.
            Dim oConn As New SqlClient.SqlConnection()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                String.Format("Attempting to delete a DomainRegistrationExtPeriod from the database."))

            ' Each call opens its own connection from the shared connection string rather than
            ' holding one across calls.
            oConn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Dim rc As Integer
            Dim rowConstraint As Integer
            Try
                oConn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                    String.Format("Executing stored procedure DomainRegistrationExtPeriodDelete with parameters " & _
                            "(@DomainRegistrationExtPeriodId: {0}).", DomainRegistrationExtPeriodRef.DomainRegistrationExtPeriodId))

                ' Only the period id is sent; the procedure's integer return code picks which
                ' response is set below.
                rc = Helm4DB.DomainRegistrationExtPeriodDelete(oConn, DomainRegistrationExtPeriodRef.DomainRegistrationExtPeriodId, rowConstraint)

                ' Zero is the only success code; -1 and -2 are refusals because the row is still
                ' referenced, and any other value is a general failure.
                If rc = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                    "The stored procedure DomainRegistrationExtPeriodDelete executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", "storedprocedurename=DomainRegistrationExtPeriodDelete")

                ElseIf rc = -1 Then

                    Dim translator As New Language.Translator()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                    "Unable to delete record as it's in use by some child registrars.")

                    ' Both refusal codes give the same error code 2 with the
                    ' DomainRegistrationError category, and the period length goes into the
                    ' message data; for a two-year period the data is "period=2".
                    result.SetResponse(ResponseStatus.Error, 2, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", _
                        String.Format("period={0}", DomainRegistrationExtPeriodRef.Years.ToString()))

                ElseIf rc = -2 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                        "Unable to delete record as it's in use by some domain registration.")

                    ' The same response as the -1 case, so a caller cannot tell the two refusals
                    ' apart from the Result alone; only the log line differs.
                    result.SetResponse(ResponseStatus.Error, 2, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", _
                        String.Format("period={0}", DomainRegistrationExtPeriodRef.Years.ToString()))

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                    "Unable to delete record.")

                    ' Return codes other than 0, -1 and -2 give error code 3 in the Generic
                    ' category, the same code used for SqlException failures.
                    result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", "storedprocedurename=DomainRegistrationExtDelete")

                End If


            Catch ex As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                    "The stored procedure DomainRegistrationExtPeriodDelete failed with the following exceptions...")

                ' The response is set before the loop so the Result is complete even if logging
                ' the individual errors throws.
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=DomainRegistrationExtPeriodDelete")

                ' A SqlException can carry several SqlError entries, and each is logged with its
                ' procedure, number and message.
                For Each sqle As SqlClient.SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next

                result.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to delete an DomainRegistrationExtPeriod: {0}, {1}", ex.Message, ex.StackTrace)

            Finally
                ' Closes and disposes the connection only when it reached the Open state, so a
                ' failed Open leaves nothing to close here.
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Common function to get a domain registration ext period.
        ''' </summary>
        Friend Function GetDomainRegistrationExtPeriod(ByVal DomainRegistrationExtPeriodId As Integer, _
                            ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod) As Result

            ' Stays without a response if the procedure returns a non-zero code, because only a
            ' zero code sets Success below.
            Dim result As New Result()

            '   Create the connection object.
            Dim oConn As New SqlClient.SqlConnection()

            ' Create the data reader to be used to read the data retrieved from the
            ' database.
            Dim dataReader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriod", _
                String.Format("Attempting to retrieve DomainRegistrationExtPeriod from the database."))

            oConn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                oConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriod", _
                    String.Format("Executing stored procedure DomainRegistrationExtPeriodGet with parameters - DomainRegistrationExtPeriodId {0}", DomainRegistrationExtPeriodId))

                ' The wrapper fills dataReader through its ByRef argument; the reader is read only
                ' after a zero return code.
                Dim rc As Integer = Helm4DB.DomainRegistrationExtPeriodGet(oConn, DomainRegistrationExtPeriodId, dataReader)

                If rc = 0 Then

                    ' Only the first row is used; if no row comes back, the ByRef object is left
                    ' as the caller passed it while Success is still set.
                    If dataReader.Read() Then
                        ' Date columns hold tick counts that are rebuilt as UTC DateTimes; a
                        ' stored value of 10,000,000 becomes one second past DateTime.MinValue.
                        ' Every column is cast directly, so a DBNull value throws
                        ' InvalidCastException, which is not caught here.
                        DomainRegistrationExtPeriodRef = New DomainRegistrationExtPeriod( _
                                    CInt(dataReader.Item("DomainRegistrationExtPeriodId")), _
                                    CInt(dataReader.Item("DomainRegistrationExtId")), _
                                    CInt(dataReader.Item("ParentDomainRegistrationExtPeriodId")), _
                                    CInt(dataReader.Item("Years")), _
                                    CBool(dataReader.Item("IsAvailable")), _
                                    CBool(dataReader.Item("IsRenewable")), _
                                    New DateTime(CLng(dataReader.Item("AvailableStartDate")), DateTimeKind.Utc), _
                                    New DateTime(CLng(dataReader.Item("AvailableEndDate")), DateTimeKind.Utc), _
                                    CDec(dataReader.Item("RenewalFee")), _
                                    CDec(dataReader.Item("RegistrationFee")), _
                                    New DateTime(CLng(dataReader.Item("CreationDate")), DateTimeKind.Utc), _
                                    New DateTime(CLng(dataReader.Item("LastModifiedDate")), DateTimeKind.Utc) _
                                    )

                        ' Closed early once the row is copied; the Finally block still disposes
                        ' the reader in every path.
                        dataReader.Close()
                    End If


                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriod", _
                    "The stored procedure DomainRegistrationExtPeriodGet executed successfully.")

                    ' Success means the procedure ran, not that a record was found; callers check
                    ' the ByRef object to know whether one was loaded.
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", "storedprocedurename=DomainRegistrationExtPeriodGet")
                End If

            Catch ex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriod", _
                    "The stored procedure DomainRegistrationExtPeriodGet failed with the following exceptions...")

                ' Error code 3 with the procedure name is the shared response for a failed stored
                ' procedure across this engine.
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=DomainRegistrationExtPeriodGet")

                For Each sqle As SqlClient.SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriod", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next

                result.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to retrieve DomainRegistrationExtPeriod (DomainRegistrationExtPeriodId: {0} : {1}", _
                                DomainRegistrationExtPeriodId, ex.StackTrace)

            Finally
                ' The reader stays Nothing when Open or the wrapper fails first, so it is disposed
                ' only if the wrapper assigned it.
                If Not dataReader Is Nothing Then
                    dataReader.Dispose()
                End If

            '    clean up the connection object
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Common function to get a list of domain registration periods.
        ''' </summary>
        Friend Function GetDomainRegistrationExtPeriods(ByVal DomainRegistrationExtId As Integer, _
            ByRef DomainRegistrationExtPeriodsRef As DomainRegistrationExtPeriodCollection) As Result

            ' Without a zero return code no response is set, and the collection keeps whatever it
            ' held before the call.
            Dim result As New Result()

            '   Create the connection object.
            Dim oConn As New SqlClient.SqlConnection()

            Dim extPeriod As DomainRegistrationExtPeriod

            ' Create the data reader to be used to read the data retrieved from the
            ' database.
            Dim dataReader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriods", _
                String.Format("Attempting to retrieve DomainRegistrationExtPeriods from the database."))

            oConn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                ' A collection passed in is reused, so rows are appended to its current contents
                ' rather than replacing them; only Nothing gets a fresh, empty collection.
                If DomainRegistrationExtPeriodsRef Is Nothing Then
                    DomainRegistrationExtPeriodsRef = New DomainRegistrationExtPeriodCollection()
                End If

                oConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriods", _
                    String.Format("Executing stored procedure DomainRegistrationExtPeriodsGet with parameters - DomainRegistrationExtId {0}", DomainRegistrationExtId))

                ' Fetches every period belonging to one extension id through a single reader.
                Dim rc As Integer = Helm4DB.DomainRegistrationExtPeriodsGet(oConn, DomainRegistrationExtId, dataReader)

                If rc = 0 Then

                    ' Each row becomes one DomainRegistrationExtPeriod built with the same column
                    ' casts and tick-to-UTC conversion as the single-record read; zero rows leave
                    ' the collection unchanged and still report Success.
                    While dataReader.Read()
                        extPeriod = New DomainRegistrationExtPeriod( _
                                    CInt(dataReader.Item("DomainRegistrationExtPeriodId")), _
                                    CInt(dataReader.Item("DomainRegistrationExtId")), _
                                    CInt(dataReader.Item("ParentDomainRegistrationExtPeriodId")), _
                                    CInt(dataReader.Item("Years")), _
                                    CBool(dataReader.Item("IsAvailable")), _
                                    CBool(dataReader.Item("IsRenewable")), _
                                    New DateTime(CLng(dataReader.Item("AvailableStartDate")), DateTimeKind.Utc), _
                                    New DateTime(CLng(dataReader.Item("AvailableEndDate")), DateTimeKind.Utc), _
                                    CDec(dataReader.Item("RenewalFee")), _
                                    CDec(dataReader.Item("RegistrationFee")), _
                                    New DateTime(CLng(dataReader.Item("CreationDate")), DateTimeKind.Utc), _
                                    New DateTime(CLng(dataReader.Item("LastModifiedDate")), DateTimeKind.Utc) _
                                    )
                        ' Rows are added in the order the procedure returns them.
                        DomainRegistrationExtPeriodsRef.Add(extPeriod)
                    End While
                    dataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriods", _
                        "The stored procedure DomainRegistrationExtPeriodsGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", "storedprocedurename=DomainRegistrationExtPeriodsGet")


                End If

            Catch ex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriods", _
                    "The stored procedure DomainRegistrationExtPeriodsGet failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=DomainRegistrationExtPeriodsGet")

                For Each sqle As SqlClient.SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationExtPeriods", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next

                result.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to retrieve DomainRegistrationExtPeriods: {0}", ex.StackTrace)

            Finally
                ' Same cleanup order as the single-record read: the reader first, then the
                ' connection if it is open.
                If Not dataReader Is Nothing Then
                    dataReader.Dispose()
                End If

        '    clean up the connection object
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Common function to save an existing DomainRegistrationExtPeriod.
        ''' </summary>
        ''' <param name="DomainRegistrationExtPeriodRef"></param>
        ''' <returns>Result</returns>
        Friend Function Save(ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod) As Result

            ' Returned with no response set when an existing object is not dirty, since neither
            ' database branch runs then.
            Dim result As New Result()

            ' Create the connection object.
            Dim oConn As New SqlClient.SqlConnection()

            Dim queryString As New StringBuilder()

            ' Receives the id produced by the add procedure; the object's own id property is not
            ' changed here, and the new id reaches the caller through the Result's integer.
            Dim DomainRegistrationExtPeriodId As Integer
            ' Passed to both procedure wrappers ByRef but not read afterwards in this method.
            Dim uniqueIdConstraint As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                String.Format("Attempting to save DomainRegistrationExtPeriod data to the database."))

            ' IsNew chooses insert over update; an object that is neither new nor dirty skips the
            ' database entirely.
            If DomainRegistrationExtPeriodRef.IsNew Then
                oConn.ConnectionString = HelmData.GetInstance().GetConnStr()

                Dim DomainRegistrationExtPeriodAddRc As Integer
                Try
                    ' Builds only the parameter text for the debug log; the values actually sent
                    ' go to the wrapper call below.
                    queryString.AppendFormat("(@DomainRegistrationExtPeriodId: {0}, @Registrar: {1}, @Years {2}, @IsAvailable {3}, @IsRenewable {4}, @AvailableStartDate {5}, @AvailableEndDate {6}, RenewalFee={7}, RegistrationFee={8} ", _
                        DomainRegistrationExtPeriodRef.DomainRegistrationExtPeriodId, _
                        DomainRegistrationExtPeriodRef.DomainRegistrationExtId, _
                        DomainRegistrationExtPeriodRef.Years, _
                        DomainRegistrationExtPeriodRef.IsAvailable, _
                        DomainRegistrationExtPeriodRef.IsRenewable, _
                        DomainRegistrationExtPeriodRef.AvailableStartDate, _
                        DomainRegistrationExtPeriodRef.AvailableEndDate, _
                        DomainRegistrationExtPeriodRef.RenewalFee, _
                        DomainRegistrationExtPeriodRef.RegistrationFee)
                    ' Creation time is logged as ticks because that is the form passed to the
                    ' database.
                    queryString.AppendFormat("CreationDate: {0})", DomainRegistrationExtPeriodRef.CreationDateUTC.Ticks)

                    oConn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        String.Format("Executing stored procedure DomainRegistrationExtPeriodAdd with parameters {0}.", queryString.ToString()))


                    ' Dates are sent as tick counts and the new period id comes back through
                    ' DomainRegistrationExtPeriodId; the period's own id is not passed because the
                    ' database assigns it.
                    DomainRegistrationExtPeriodAddRc = Helm4DB.DomainRegistrationExtPeriodAdd( _
                        oConn, _
                        DomainRegistrationExtPeriodRef.DomainRegistrationExtId, _
                        DomainRegistrationExtPeriodRef.ParentDomainRegistrationExtPeriodId, _
                        DomainRegistrationExtPeriodRef.Years, _
                        DomainRegistrationExtPeriodRef.IsAvailable, _
                        DomainRegistrationExtPeriodRef.IsRenewable, _
                        DomainRegistrationExtPeriodRef.AvailableStartDate.Ticks, _
                        DomainRegistrationExtPeriodRef.AvailableEndDate.Ticks, _
                        DomainRegistrationExtPeriodRef.RenewalFee, _
                        DomainRegistrationExtPeriodRef.RegistrationFee, _
                        DomainRegistrationExtPeriodRef.CreationDateUTC.Ticks, _
                        DomainRegistrationExtPeriodId, _
                        uniqueIdConstraint)

                    ' A non-zero return code without an exception sets no response, and IsNew and
                    ' IsDirty stay as they were, so a later Save tries the add again.
                    If DomainRegistrationExtPeriodAddRc = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        "The stored procedure DomainRegistrationExtPeriodAdd executed successfully.")

                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic", "storedprocedurename=DomainRegistrationExtPeriodAdd")

                        ' The caller reads the database-assigned id from the Result's integer
                        ' value.
                        result.SetInteger(DomainRegistrationExtPeriodId)

                        ' Clearing both flags after a confirmed add means a repeated Save with no
                        ' changes does nothing.
                        DomainRegistrationExtPeriodRef.IsNew = False
                        DomainRegistrationExtPeriodRef.IsDirty = False
                    End If

                Catch ex As SqlClient.SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        "The stored procedure DomainRegistrationExtPeriodAdd failed with the following exceptions...")

                    result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", "storedprocedurename=DomainRegistrationExtPeriodAdd")

                    For Each sqle As SqlClient.SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                            String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                    Next

                    result.AdvancedErrors = _
                        String.Format("An exception occurred while attempting to add an DomainRegistrationExtPeriod: {0} - {1}", ex.Message, ex.StackTrace)
                Finally
                    If oConn.State = ConnectionState.Open Then
                        oConn.Close()
                        oConn.Dispose()
                    End If
                End Try
            Else
                ' Only changed existing objects reach the update procedure.
                If DomainRegistrationExtPeriodRef.IsDirty Then
                    oConn.ConnectionString = HelmData.GetInstance().GetConnStr()

                    Dim DomainRegistrationExtPeriodUpdateRc As Integer
                    Try
                        ' Like the insert branch, this text only feeds the debug log and does not
                        ' affect the call.
                        queryString.AppendFormat("(@DomainRegistrationExtPeriodId: {0}, @Registrar: {1}, @Years {2}, @IsAvailable {3}, @IsRenewable {4}, @AvailablestartDate {5}, @AvailableEndDate {6}, RenewalFee={7}, RegistrationFee={8} ", _
                            DomainRegistrationExtPeriodRef.DomainRegistrationExtPeriodId, _
                            DomainRegistrationExtPeriodRef.DomainRegistrationExtId, _
                            DomainRegistrationExtPeriodRef.Years, _
                            DomainRegistrationExtPeriodRef.IsAvailable, _
                            DomainRegistrationExtPeriodRef.IsRenewable, _
                            DomainRegistrationExtPeriodRef.AvailableStartDate, _
                            DomainRegistrationExtPeriodRef.AvailableEndDate, _
                            DomainRegistrationExtPeriodRef.RenewalFee, _
                            DomainRegistrationExtPeriodRef.RegistrationFee)
                        queryString.AppendFormat("CreationDate: {0})", DomainRegistrationExtPeriodRef.CreationDateUTC.Ticks)

                        oConn.Open()
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                            String.Format("Executing stored procedure DomainRegistrationExtPeriodUpdate with parameters {0}.", queryString.ToString()))


                        ' The update sends the last-modified stamp instead of the creation stamp,
                        ' with every date as ticks, and identifies the row by the period's
                        ' existing id.
                        DomainRegistrationExtPeriodUpdateRc = Helm4DB.DomainRegistrationExtPeriodUpdate( _
                                oConn, _
                                DomainRegistrationExtPeriodRef.DomainRegistrationExtPeriodId, _
                                DomainRegistrationExtPeriodRef.DomainRegistrationExtId, _
                                DomainRegistrationExtPeriodRef.Years, _
                                DomainRegistrationExtPeriodRef.IsAvailable, _
                                DomainRegistrationExtPeriodRef.IsRenewable, _
                                DomainRegistrationExtPeriodRef.AvailableStartDate.Ticks, _
                                DomainRegistrationExtPeriodRef.AvailableEndDate.Ticks, _
                                DomainRegistrationExtPeriodRef.RenewalFee, _
                                DomainRegistrationExtPeriodRef.RegistrationFee, _
                                DomainRegistrationExtPeriodRef.LastModifiedDateUTC.Ticks, _
                                uniqueIdConstraint)

                        ' As with the insert, a non-zero return code leaves the dirty flag set and
                        ' the Result without a response.
                        If DomainRegistrationExtPeriodUpdateRc = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                            "The stored procedure DomainRegistrationExtPeriodUpdate executed successfully.")

                            result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                "Generic", "storedprocedurename=DomainRegistrationExtPeriodUpdate")

                            ' The existing id is echoed back so callers read the id the same way
                            ' after an add or an update.
                            result.SetInteger(DomainRegistrationExtPeriodRef.DomainRegistrationExtPeriodId)

                            DomainRegistrationExtPeriodRef.IsNew = False
                            DomainRegistrationExtPeriodRef.IsDirty = False
                        End If

                    Catch ex As SqlClient.SqlException

                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                            "The stored procedure DomainRegistrationExtPeriodUpdate failed with the following exceptions...")

                        result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic", "storedprocedurename=DomainRegistrationExtPeriodUpdate")

                        For Each sqle As SqlClient.SqlError In ex.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                        Next

                        result.AdvancedErrors = _
                            String.Format("An exception occurred while attempting to update an DomainRegistrationExtPeriod: {0}", ex.StackTrace)
                    Finally
                        ' Cleanup is the same as in the insert branch: only an open connection is
                        ' closed and disposed.
                        If oConn.State = ConnectionState.Open Then
                            oConn.Close()
                            oConn.Dispose()
                        End If
                    End Try
                End If
            End If
            ' The single exit for all three outcomes: insert, update, and an unchanged object.
            Return result
        End Function

    End Class

End Namespace
