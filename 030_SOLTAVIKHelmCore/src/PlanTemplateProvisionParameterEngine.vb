' Creates, reads, saves and deletes Plan Template Provision Parameters through the Helm4DB stored
' procedure wrappers, and reports each outcome as a Result rather than by throwing. Create builds
' the object in memory, marks it IsNew and calls the object's own Save, while the engine's Save
' picks an insert or an update from the IsNew and IsDirty flags. The three read methods share one
' pattern: open a connection, run a procedure that hands back a reader, turn each row into an
' object, and close everything in Finally. Timestamps cross the database boundary as Long tick
' counts and come back as UTC DateTime values, and a stored regular expression equal to a fixed
' placeholder string comes back as Nothing.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>Internal class used to perform the database calls to manage Plan Template Provision Parameters</summary>
Friend NotInheritable Class PlanTemplateProvisionParameterEngine

    ''' <summary>Stores the name of this class</summary>
    Private Const CLASS_NAME As String = "PlanTemplateProvisionParameterEngine"

    ''' <summary>
    ''' Shared constructor, so it runs once, before the class is first used, and not once per call;
    ''' the class has only Shared members and is never instantiated.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>Function used to create a new Plan Template Provision Parameter within the database</summary>
    ''' <param name="ProvisionId">The integer identifier for the Plan Template Provision this parameter applies to</param><param name="ParameterId">The integer identifier for the Plan Parameter this Plan Template Provision Parameter applies to</param><param name="ProviderMethodId">The integer identifier for the Provider Method which this parameter applies to</param><param name="ParameterName">The name of the Plan Parameter</param><param name="FriendlyName">The friendly name of the Plan Parameter which is displayed to end users</param><param name="ParameterType">The type of Plan Parameter represented as a string</param><param name="ReferenceGuid">The unique identifier for the element which this parameter is referencing</param><param name="RegularExpression">The regular expression used to validate the Plan Parameter</param><param name="MinimumValue">The minimum value permitted for this Plan Parameter</param><param name="MaximumValue">The maximum value permitted for this Plan Parameter</param><param name="DefaultValue">The default value for this Plan Parameter</param><param name="PossibleValues">The possible values permitted for this Plan Parameter, represented as a string</param><param name="IsRequired">Indicates whether or not this parameter is mandatory</param><param name="AllowTagText">Boolean flag indicating whether or not tag text is allowed in the parameter value</param><param name="PermittedTags">The permitted tags for this Plan Parameter, represented as a string</param><param name="ParameterValue">The value for the Plan Template Provision Parameter</param><param name="PlanTemplateProvisionParameterRef">The newly created Plan Template Provision Parameter object</param>
    Friend Shared Function Create(ByVal ProvisionId As Integer, ByVal ParameterId As Integer, ByVal ProviderMethodId As Integer, ByVal ParameterName As String, ByVal FriendlyName As String, ByVal ParameterType As String, ByVal ReferenceGuid As Guid, ByVal RegularExpression As System.Text.RegularExpressions.Regex, ByVal MinimumValue As Integer, ByVal MaximumValue As Integer, ByVal DefaultValue As String, ByVal PossibleValues As String, ByVal IsRequired As Boolean, ByVal AllowTagText As Boolean, ByVal PermittedTags As String, ByVal ParameterValue As String, ByRef PlanTemplateProvisionParameterRef As PlanTemplateProvisionParameter) As Result

        ' Factory for a brand new parameter, which is built in memory and then persisted before
        ' the caller gets it back.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a Plan Template Provision Parameter.")

        ' Stays Nothing until either Save returns or the Catch block builds a failure Result, so
        ' every path reaching the Return has assigned it.
        Dim res As Result = Nothing

        ' Unlike the other methods, this Try catches every Exception and not just SqlException, so
        ' an error from the constructor or from Save is turned into a failure Result instead of
        ' reaching the caller.
        Try
            ' Creation and last-modified dates are both stamped from the current UTC time, so a
            ' new object starts with two equal timestamps (each from its own UtcNow call).
            PlanTemplateProvisionParameterRef = New PlanTemplateProvisionParameter(ProvisionId, ParameterId, ProviderMethodId, ParameterName, FriendlyName, ParameterType, ReferenceGuid, RegularExpression, MinimumValue, MaximumValue, DefaultValue, PossibleValues, IsRequired, AllowTagText, PermittedTags, ParameterValue, DateTime.UtcNow, DateTime.UtcNow)
            ' Must be set before Save: the engine's Save goes to PlanTemplateProvisionParameterAdd
            ' only when IsNew is True, and it would otherwise look at IsDirty and possibly write
            ' nothing.
            PlanTemplateProvisionParameterRef.IsNew = True

            ' The object's Save result is handed back unchanged, so the caller sees the same
            ' status, messages and Key string that the save step produced.
            res = PlanTemplateProvisionParameterRef.Save()

            ' On success the Key has been put into the Result by the save step; on failure only
            ' the provision id is logged, because the pair was never stored.
            If res.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Plan Template Provision Parameter {0}.", PlanTemplateProvisionParameterRef.Key))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Plan Template Provision Parameter for Plan Template Provision Id {0}.", ProvisionId))
            End If
        Catch ex As Exception
            ' Only the exception message is logged here; the stack trace goes into AdvancedErrors
            ' below.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a Plan Template Provision Parameter.", ex.Message))

            ' Any partial Result from Save is thrown away and replaced, so the caller sees this
            ' generic failure and not whatever Save had set before the throw.
            res = New Result
            ' Code 1 is used only by this exception path; elsewhere in the class 2 marks a
            ' successful procedure call and 3 a SqlException.
            res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The ByRef argument may already hold the half-built object when this runs, so callers
            ' should go by the Result status and not by whether the reference is set.
            res.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Template Provision Parameter: {0}.", ex.StackTrace)
        End Try

        ' Returns either Save's Result or the failure built in Catch.
        Return res
    End Function

    ''' <summary>Function used to retrieve the details of the specified Plan Template Provision Parameter</summary>
    ''' <param name="ProvisionId">The integer identifier for the Plan Template Provision this parameter applies to</param><param name="ParameterId">The integer identifier for the Plan Parameter this Plan Template Provision Parameter applies to</param><param name="PlanTemplateProvisionParameterRef">The reference to the Plan Template Provision Parameter object to be populated</param>
    Friend Shared Function GetParameter(ByVal ProvisionId As Integer, ByVal ParameterId As Integer, ByRef PlanTemplateProvisionParameterRef As PlanTemplateProvisionParameter) As Result

        ' Created up front, so when the procedure's return code is not 0 the method returns this
        ' fresh Result with no response set on it.
        Dim res As Result = New Result

        ' The connection string is read from the HelmData singleton just before Open, so each call
        ' opens its own connection.
        Dim conn As New SqlConnection()
        ' Starts as Nothing so that Finally can tell whether the procedure ever handed back a
        ' reader.
        Dim reader As IDataReader = Nothing

        Dim regExp As String
        ' Nothing stands for no validation pattern; it is set only when the stored value is not
        ' the placeholder.
        Dim regularExpression As System.Text.RegularExpressions.Regex = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameter", "Attempting to retrieve a Plan Template Provision Parameter from the database.")
        ' Set outside the Try, so an exception from getting the connection string is not caught
        ' here and reaches the caller.
        conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            ' Only SqlException is handled below; any other exception, such as a bad cast from the
            ' reader, still runs Finally and then reaches the caller.
            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameter", String.Format("Executing stored procedure PlanTemplateProvisionParameterGet with parameters (@ProvisionId: {0}, @ParameterId: {1}).", ProvisionId, ParameterId))
            ' The wrapper fills reader through its last argument; a return value of 0 is the only
            ' case read as success.
            Dim reval As Integer = Helm4DB.PlanTemplateProvisionParameterGet(conn, ProvisionId, ParameterId, reader)

            If reval = 0 Then
                ' A single Read: if the key pair matches no row, the ByRef object is left as the
                ' caller passed it in and Success is still reported below, so callers must check
                ' the reference as well as the status.
                If reader.Read() Then
                    ' CStr on a DBNull would throw, so the procedure is relied on to return the
                    ' placeholder string instead of NULL when no pattern is stored.
                    regExp = CStr(reader("RegularExpression"))
                    ' The placeholder is compared exactly, so any other text, empty included, is
                    ' compiled as a pattern, and an invalid pattern throws ArgumentException,
                    ' which the SqlException handler does not catch.
                    If regExp = "!$%NULL%$!" Then
                        regularExpression = Nothing
                    Else
                        regularExpression = New System.Text.RegularExpressions.Regex(regExp)
                    End If

                    ' The date columns hold tick counts that are rebuilt with DateTimeKind.Utc;
                    ' for example a stored 0 comes back as DateTime.MinValue marked UTC.
                    ' ReferenceGuid is passed as the raw column value, leaving its conversion to
                    ' the constructor.
                    PlanTemplateProvisionParameterRef = New PlanTemplateProvisionParameter(CInt(reader("ProvisionId")), CInt(reader("ParameterId")), CInt(reader("ProviderMethodId")), CStr(reader("ParameterName")), CStr(reader("FriendlyName")), CStr(reader("ParameterType")), reader("ReferenceGuid"), regularExpression, CInt(reader("MinimumValue")), CInt(reader("MaximumValue")), CStr(reader("DefaultValue")), CStr(reader("PossibleValues")), CBool(reader("IsRequired")), CBool(reader("AllowTagText")), CStr(reader("PermittedTags")), CStr(reader("ParameterValue")), New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))

                    ' Closed only inside the row branch; when no row was read, the Dispose in
                    ' Finally is what releases the reader.
                    reader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameter", "The stored procedure PlanTemplateProvisionParameterGet executed successfully.")

                ' Success is set whenever the procedure returned 0, whether or not a row was
                ' found.
                res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParameterGet")
            End If
        Catch sqlExp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameter", "The stored procedure PlanTemplateProvisionParameterGet failed with the following exceptions...")

            ' Replaces any earlier response on res, so a SqlException always ends the call with
            ' Failure and code 3.
            res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParameterGet")

            Dim sqlErr As SqlError
            ' A single SqlException can hold several server errors, so each one is logged with its
            ' procedure, number and message.
            For Each sqlErr In sqlExp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameter", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next sqlErr

            ' The stack trace, and not the message, goes into AdvancedErrors; the server's
            ' messages are only in the log above.
            res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Plan Template Provision Parameter: {0}", sqlExp.StackTrace)
        Finally
            ' Runs on success, on SqlException and on any other exception, so the reader is
            ' released whenever the procedure produced one.
            If Not reader Is Nothing Then
                reader.Dispose()
            End If

            ' Close and Dispose are called only while the connection is still open, which covers
            ' every path that got past Open.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return res
    End Function

    ''' <summary>Function used to retrieve all Plan Template Provision Parameters for a given Plan Template Provision</summary>
    ''' <param name="ProvisionId">The integer identifier for the Plan Template Provision this parameter applies to</param><param name="PlanTemplateId">The integer identifier for the Plan Template which the Plan Template Provision resides within</param><param name="ModuleGuid">The unique identifier for the Module we are retrieving Plan Template Provision Parameters for</param><param name="PlanTemplateProvisionParametersRef">The reference to the collection of Plan Template Provision Parameter objects to be populated</param>
    Friend Shared Function GetParameters(ByVal ProvisionId As Integer, ByVal PlanTemplateId As Integer, ByVal ModuleGuid As Guid, ByRef PlanTemplateProvisionParametersRef As PlanTemplateProvisionParameterCollection) As Result

        ' As in GetParameter, a non-zero return code from the procedure leaves this Result with no
        ' response set.
        Dim res As Result = New Result

        Dim conn As New SqlConnection()
        Dim reader As IDataReader = Nothing
        ' Reused for each row; each pass assigns a new object, so items already added to the
        ' collection are not changed later.
        Dim PlanTemplateProvisionParameter As PlanTemplateProvisionParameter = Nothing

        Dim regExp As String
        Dim regularExpression As System.Text.RegularExpressions.Regex = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameters", "Attempting to retrieve Plan Template Provision Parameters from the database.")
        ' The connection is made per call from the HelmData singleton's connection string.
        conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameters", String.Format("Executing stored procedure PlanTemplateProvisionParametersGet with parameters (@ProvisionId: {0}, @PlanTemplateId: {1}, @ModuleGuid: {2}).", ProvisionId, PlanTemplateId, ModuleGuid))
            ' Rows are filtered by provision, plan template and module together; the rule that
            ' picks the rows lives in the stored procedure.
            Dim reval As Integer = Helm4DB.PlanTemplateProvisionParametersGet(conn, ProvisionId, PlanTemplateId, ModuleGuid, reader)

            If reval = 0 Then
                ' An empty result set skips the loop, so the collection is left as passed in and
                ' Success is still reported.
                Do While reader.Read()
                    ' Same placeholder handling as in GetParameter: the placeholder gives Nothing,
                    ' any other value is compiled as a pattern.
                    regExp = CStr(reader("RegularExpression"))
                    If regExp = "!$%NULL%$!" Then
                        regularExpression = Nothing
                    Else
                        regularExpression = New System.Text.RegularExpressions.Regex(regExp)
                    End If

                    ' Field order and conversions match GetParameter exactly, so a change to the
                    ' constructor's signature must be made in all three read methods.
                    PlanTemplateProvisionParameter = New PlanTemplateProvisionParameter(CInt(reader("ProvisionId")), CInt(reader("ParameterId")), CInt(reader("ProviderMethodId")), CStr(reader("ParameterName")), CStr(reader("FriendlyName")), CStr(reader("ParameterType")), reader("ReferenceGuid"), regularExpression, CInt(reader("MinimumValue")), CInt(reader("MaximumValue")), CStr(reader("DefaultValue")), CStr(reader("PossibleValues")), CBool(reader("IsRequired")), CBool(reader("AllowTagText")), CStr(reader("PermittedTags")), CStr(reader("ParameterValue")), New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))

                    ' Rows are appended to the caller's collection, which must already exist;
                    ' nothing is cleared first, so calling twice with the same collection gives
                    ' duplicate entries.
                    PlanTemplateProvisionParametersRef.Add(PlanTemplateProvisionParameter)
                Loop

                ' The reader is closed once all rows are read; Finally disposes it too.
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameters", "The stored procedure PlanTemplateProvisionParametersGet executed successfully.")

                ' Set only after every row has been turned into an object, so a cast or pattern
                ' error part way through leaves earlier rows in the collection and reaches the
                ' caller without a Result.
                res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParametersGet")
            End If
        Catch sqlExp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameters", "The stored procedure PlanTemplateProvisionParametersGet failed with the following exceptions...")

            res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParametersGet")

            Dim sqlErr As SqlError
            For Each sqlErr In sqlExp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetParameters", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next sqlErr

            ' On a SqlException the collection may already hold the rows read before the error.
            res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plan Template Provision Parameters: {0}", sqlExp.StackTrace)
        Finally
            If Not reader Is Nothing Then
                reader.Dispose()
            End If

            ' Close and Dispose run only when the connection is still open.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return res
    End Function

    ''' <summary>Function used to retrieve all Service Plan Template Provision Parameters for a given Service Plan Template Provision</summary>
    ''' <param name="ServiceId">The integer identifier for the Service we are retrieving Service Plan Template Provision Parameters for</param><param name="ProvisionId">The integer identifier for the Plan Template Provision</param><param name="PlanTemplateProvisionParametersRef">The reference to the collection of Service Plan Template Provision Parameter objects to be populated</param>
    Friend Shared Function GetServiceParameters(ByVal ServiceId As Integer, ByVal ProvisionId As Integer, ByRef PlanTemplateProvisionParametersRef As PlanTemplateProvisionParameterCollection) As Result

        ' A non-zero return code leaves this Result with no response set.
        Dim res As Result = New Result

        Dim conn As New SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim PlanTemplateProvisionParameter As PlanTemplateProvisionParameter = Nothing

        Dim regExp As String
        Dim regularExpression As System.Text.RegularExpressions.Regex = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceParameters", "Attempting to retrieve Service Plan Template Provision Parameters from the database.")
        ' Each call gets its own connection from the HelmData singleton's connection string.
        conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceParameters", String.Format("Executing stored procedure PlanTemplateProvisionServiceParametersGet with parameters (@ServiceId: {0}, @ProvisionId: {1}).", ServiceId, ProvisionId))
            ' Rows are picked by service and provision; which parameter values are returned for a
            ' service is decided by the stored procedure, not here.
            Dim reval As Integer = Helm4DB.PlanTemplateProvisionServiceParametersGet(conn, ServiceId, ProvisionId, reader)

            If reval = 0 Then
                ' Every row is turned into an object with the same column mapping as the other
                ' read methods.
                Do While reader.Read()
                    ' A DBNull in this column would make CStr throw, so the procedure is relied on
                    ' to return the placeholder for a missing pattern.
                    regExp = CStr(reader("RegularExpression"))
                    If regExp = "!$%NULL%$!" Then
                        regularExpression = Nothing
                    Else
                        regularExpression = New System.Text.RegularExpressions.Regex(regExp)
                    End If

                    ' Dates are rebuilt from tick counts as UTC values, as in the other read
                    ' methods.
                    PlanTemplateProvisionParameter = New PlanTemplateProvisionParameter(CInt(reader("ProvisionId")), CInt(reader("ParameterId")), CInt(reader("ProviderMethodId")), CStr(reader("ParameterName")), CStr(reader("FriendlyName")), CStr(reader("ParameterType")), reader("ReferenceGuid"), regularExpression, CInt(reader("MinimumValue")), CInt(reader("MaximumValue")), CStr(reader("DefaultValue")), CStr(reader("PossibleValues")), CBool(reader("IsRequired")), CBool(reader("AllowTagText")), CStr(reader("PermittedTags")), CStr(reader("ParameterValue")), New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))

                    ' The caller's collection must be non-null and is added to, not replaced.
                    PlanTemplateProvisionParametersRef.Add(PlanTemplateProvisionParameter)
                Loop

                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceParameters", "The stored procedure PlanTemplateProvisionServiceParametersGet executed successfully.")

                ' Success means the procedure returned 0; an empty collection is still a success.
                res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionServiceParametersGet")
            End If
        Catch sqlExp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceParameters", "The stored procedure PlanTemplateProvisionServiceParametersGet failed with the following exceptions...")

            res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionServiceParametersGet")

            Dim sqlErr As SqlError
            For Each sqlErr In sqlExp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceParameters", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next sqlErr

            ' The stack trace is kept for the caller; the server error details are only in the
            ' log.
            res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Service Plan Template Provision Parameters: {0}", sqlExp.StackTrace)
        Finally
            If Not reader Is Nothing Then
                reader.Dispose()
            End If

            If conn.State = ConnectionState.Open Then
                ' Close and Dispose run only when the connection is still open.
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return res
    End Function

    ''' <summary>Function used to save a new or existing Plan Template Provision Parameter</summary>
    ''' <param name="PlanTemplateProvisionParameterRef">The Plan Template Provision Parameter object to be saved</param>
    Friend Shared Function Save(ByRef PlanTemplateProvisionParameterRef As PlanTemplateProvisionParameter) As Result

        ' Returned unchanged when the object is neither new nor dirty, so a save with nothing to
        ' do calls no procedure and sets no response.
        Dim res As Result = New Result

        Dim conn As New SqlConnection()
        ' Output value filled by the Add and Update wrappers; it is not checked afterwards, and
        ' success is judged only by the wrapper's return value.
        Dim iResult As Integer

        'Check whether or not this is an insert
        If PlanTemplateProvisionParameterRef.IsNew = True Then
            ' Insert path, used when IsNew is set, as Create does.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Plan Template Provision Parameter data to the database.")
            conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

            ' Builds the parameter text for the log only; the values sent to the database are
            ' passed to the wrapper separately.
            Dim sqlParam As New StringBuilder()

            Try
                sqlParam.AppendFormat("(@ProvisionId: {0}, @ParameterId: {1}, ", PlanTemplateProvisionParameterRef.ProvisionId, PlanTemplateProvisionParameterRef.ParameterId)
                ' Only the two ids, the value from GetValue and the creation ticks are logged and
                ' sent; the descriptive fields such as name, type and limits are not written by
                ' this insert.
                sqlParam.AppendFormat("@ParameterValue: {0}, @CreationDate: {1})", PlanTemplateProvisionParameterRef.GetValue(), PlanTemplateProvisionParameterRef.CreationDateUTC.Ticks)

                ' Opened after the log text is built, so an exception from GetValue happens before
                ' any connection is opened.
                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure PlanTemplateProvisionParameterAdd with parameters {0}.", sqlParam.ToString()))
                ' CreationDateUTC is sent as a Long tick count, which is the form the read methods
                ' turn back into a UTC DateTime.
                Dim reval As Integer = Helm4DB.PlanTemplateProvisionParameterAdd(conn, PlanTemplateProvisionParameterRef.ProvisionId, PlanTemplateProvisionParameterRef.ParameterId, PlanTemplateProvisionParameterRef.GetValue(), PlanTemplateProvisionParameterRef.CreationDateUTC.Ticks, iResult)

                If reval = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PlanTemplateProvisionParameterAdd executed successfully.")
                    res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParameterAdd")
                    ' The object's Key goes into the Result's string, which Create then uses in
                    ' its success log.
                    res.SetString(PlanTemplateProvisionParameterRef.Key)

                    ' Clearing both flags only after a return code of 0 means a failed insert
                    ' leaves IsNew set, and a later Save tries the insert again.
                    PlanTemplateProvisionParameterRef.IsNew = False
                    PlanTemplateProvisionParameterRef.IsDirty = False
                End If
            Catch sqlExp As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PlanTemplateProvisionParameterAdd failed with the following exceptions...")

                ' A SqlException leaves IsNew and IsDirty as they were.
                res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParameterAdd")

                Dim sqlErr As SqlError
                For Each sqlErr In sqlExp.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next sqlErr

                ' The stack trace is kept in AdvancedErrors for callers that want details beyond
                ' the status.
                res.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan Template Provision Parameter: {0}", sqlExp.StackTrace)
            Finally
                ' Close and Dispose run only when the connection is still open.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
        ElseIf PlanTemplateProvisionParameterRef.IsDirty = True Then
            'We are updating the details of an existing Plan Template Provision Parameter
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Plan Template Provision Parameter data to the database.")
            ' Update path, reached only when the object is not new and has been marked dirty.
            conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

            Dim sqlParam As New StringBuilder()

            Try
                sqlParam.AppendFormat("(@ProvisionId: {0}, @ParameterId: {1}, ", PlanTemplateProvisionParameterRef.ProvisionId, PlanTemplateProvisionParameterRef.ParameterId)
                ' Sends LastModifiedDateUTC as it stands on the object; this method does not
                ' refresh it, so whoever changes the value is expected to update it first.
                sqlParam.AppendFormat("@ParameterValue: {0}, @LastModifiedDate: {1})", PlanTemplateProvisionParameterRef.GetValue(), PlanTemplateProvisionParameterRef.LastModifiedDateUTC.Ticks)

                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure PlanTemplateProvisionParameterUpdate with parameters {0}.", sqlParam.ToString()))
                ' As with the insert, only the ids, the value and a tick count are sent, so edits
                ' to other fields are not written by this update.
                Dim reval As Integer = Helm4DB.PlanTemplateProvisionParameterUpdate(conn, PlanTemplateProvisionParameterRef.ProvisionId, PlanTemplateProvisionParameterRef.ParameterId, PlanTemplateProvisionParameterRef.GetValue(), PlanTemplateProvisionParameterRef.LastModifiedDateUTC.Ticks, iResult)

                If reval = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PlanTemplateProvisionParameterUpdate executed successfully.")
                    res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParameterUpdate")
                    ' The Key is returned on success so callers can tell which record was written.
                    res.SetString(PlanTemplateProvisionParameterRef.Key)

                    ' IsNew is already False here; both flags are set so the object reads as saved
                    ' after a successful update.
                    PlanTemplateProvisionParameterRef.IsNew = False
                    PlanTemplateProvisionParameterRef.IsDirty = False
                End If
            Catch sqlExp As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PlanTemplateProvisionParameterUpdate failed with the following exceptions...")

                ' A failed update leaves IsDirty True, so the change is still pending for the next
                ' Save.
                res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParameterUpdate")

                Dim sqlErr As SqlError
                For Each sqlErr In sqlExp.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next sqlErr

                ' The stack trace is stored for the caller in AdvancedErrors.
                res.AdvancedErrors = String.Format("An exception occurred while attempting to update a Plan Template Provision Parameter: {0}", sqlExp.StackTrace)
            Finally
                ' Close and Dispose run only when the connection is still open.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
        End If

        ' Returns the Result of whichever branch ran, or the empty one if neither did.
        Return res
    End Function

    ''' <summary>Function used to delete the specified Plan Template Provision Parameter</summary>
    ''' <param name="PlanTemplateProvisionParameterRef">The Plan Template Provision Parameter object to be deleted from the database</param>
    Friend Shared Function Delete(ByRef PlanTemplateProvisionParameterRef As PlanTemplateProvisionParameter) As Result

        ' A non-zero return code leaves this Result with no response set.
        Dim res As Result = New Result

        Dim conn As New SqlConnection()
        ' Filled by the delete wrapper but not checked, so a delete that matched no row still
        ' reports success if the procedure returned 0.
        Dim iResult As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Plan Template Provision Parameter from the database.")
        ' Read outside the Try, so a failure to get the connection string reaches the caller.
        conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure PlanTemplateProvisionParameterDelete with parameters (@ProvisionId: {0}, @ParameterId: {1}).", PlanTemplateProvisionParameterRef.ProvisionId, PlanTemplateProvisionParameterRef.ParameterId))
            ' The record is found by the ProvisionId and ParameterId pair alone; no other field of
            ' the object is used.
            Dim reval As Integer = Helm4DB.PlanTemplateProvisionParameterDelete(conn, PlanTemplateProvisionParameterRef.ProvisionId, PlanTemplateProvisionParameterRef.ParameterId, iResult)

            If reval = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure PlanTemplateProvisionParameterDelete executed successfully.")

                res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParameterDelete")
                ' The Key of the deleted object is returned; the in-memory object and its IsNew
                ' and IsDirty flags are left unchanged.
                res.SetString(PlanTemplateProvisionParameterRef.Key)
            End If
        Catch sqlExp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure PlanTemplateProvisionParameterDelete failed with the following exceptions...")

            ' Only SqlException is turned into a failure Result; other exceptions reach the caller
            ' after Finally.
            res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionParameterDelete")

            Dim sqlErr As SqlError
            For Each sqlErr In sqlExp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next sqlErr

            ' The stack trace is kept for the caller as in the other methods.
            res.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan Template Provision Parameter: {0}", sqlExp.StackTrace)
        Finally
            ' Close and Dispose run only when the connection is still open.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        ' Returns the Result built above, which carries the deleted object's Key on success.
        Return res
    End Function

End Class
