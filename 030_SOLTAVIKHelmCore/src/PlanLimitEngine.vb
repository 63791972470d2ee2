' Stores and loads plan limit records through stored procedures called via Helm4DB, turning each
' result row into a PlanLimit and each database outcome into a Result object instead of letting a
' SqlException escape. Create builds a PlanLimit from a Limit template plus plan-specific values,
' marks it new and hands it to the object's own Save. Save here uses the IsNew and IsDirty flags
' to choose between the PlanLimitAdd insert, the PlanLimitUpdate update, or no database work, and
' clears both flags after a zero exit code. GetLimit and GetLimits read rows through a data reader
' and rebuild the two dates from stored tick counts. Each database method opens its own connection
' from the HelmData connection string and closes it in a Finally block, and the class holds no
' state beyond its logging name.
Option Strict On
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Text

Friend NotInheritable Class PlanLimitEngine
#Region "Class Members Declaration"
    ''' <summary>
    ''' Passed as the class-name argument to every Log call in this class, so log lines from all
    ''' five functions can be grouped under one source.
    ''' </summary>
    Private Const CLASS_NAME As String = "PlanLimitEngine"
#End Region 'Class Members Declaration

#Region "Constructors"
    ''' <summary>
    ''' Private, so the class cannot be created from outside and is used only through its shared
    ''' functions.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
            "Creating a new object instance.")
    End Sub
#End Region 'Constructors

#Region "Friend Functions"
    ''' <summary>
    ''' Copies the identity fields (name, friendly name, type, provider and service codes) from the
    ''' Limit template and takes the plan id, limit, usage and unlimited flag from the caller. The
    ''' new object comes back through PlanLimitRef even when saving fails, so the caller must check
    ''' the Result status before trusting it as stored.
    ''' </summary>
    Friend Shared Function Create(ByRef LimitRef As Limit, _
                ByVal PlanId As Integer, ByVal LimitValue As Long, _
                ByVal UsageValue As Long, ByVal Unlimited As Boolean, _
                ByRef PlanLimitRef As PlanLimit) As Result
        ' One timestamp is read and used for both the creation and last-modified dates, so a new
        ' plan limit starts with the two values exactly equal.
        Dim myDTUTC As DateTime
        Dim myResult As Result = Nothing
        Dim myException As Exception

        myDTUTC = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
            "Attempting to create a Plan Limit.")

        Try
            ' IsInstalled is always passed as True for a newly created plan limit, whatever the
            ' template holds.
            PlanLimitRef = New PlanLimit(LimitRef.Name, LimitRef.GetFriendlyName(False), _
                LimitRef.Type, PlanId, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, _
                LimitRef.OnlineServiceType.Code, True, LimitValue, UsageValue, _
                Unlimited, myDTUTC, myDTUTC)

            ' IsNew is the flag this class's Save checks to choose the PlanLimitAdd insert;
            ' without it an object would take the update path or be skipped.
            PlanLimitRef.IsNew = True

            ' Now with this method we save the object on the database
            ' while the 'create' method is only for instantiating the PlanLimit object.
            myResult = PlanLimitRef.Save()

            ' Success is judged only by the status of the Result returned by the object's Save;
            ' that Result is what the caller receives.
            If myResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.OK Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format( _
                    "Successfully created Plan Limit (Name: {0}, Plan Id: {1}).", _
                    PlanLimitRef.Name, PlanLimitRef.PlanId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format( _
                    "Failed to create Plan Limit (Name: {0}, Plan Id {1}).", _
                    LimitRef.Name, PlanId))
            End If
        Catch myException
            ' Unlike the other functions, Create catches any Exception type, not only
            ' SqlException, so a failure while building or saving the object is turned into an
            ' error Result.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format( _
                "The exception {0} occurred while attempting to create a Plan Limit.", _
                myException.Message))

            ' A fresh Result replaces any partial one from Save, so the caller sees only this
            ' error status with code 1.
            myResult = New Result()
            myResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Error, 1, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic")

            ' The stack trace goes into AdvancedErrors, while the exception message is only
            ' logged.
            myResult.AdvancedErrors = String.Format( _
                "The following exception occurred while attempting to create a Plan Limit: {0}.", _
                myException.StackTrace)
        End Try

        Return myResult
    End Function


    ''' <summary>
    ''' Retrieves the Limit
    ''' </summary>
    ''' <returns>A Result object which contains any error messages.</returns>
    Friend Shared Function GetLimit(ByVal LimitName As String, ByVal PlanId As Integer, ByVal PlanTemplateId As Integer, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByRef PlanLimitRef As PlanLimit) As Result
        ' If the stored procedure returns a nonzero exit code, no SetResponse call is made and
        ' this Result is returned just as constructed.
        Dim myResult As Result = New Result()
        Dim myConnection As New SqlClient.SqlConnection()
        ' Starts as Nothing so the Finally block can tell whether PlanLimitGet ever produced a
        ' reader before disposing it.
        Dim myDataReader As IDataReader = Nothing
        Dim mySQLException As SqlClient.SqlException
        Dim mySQLError As SqlClient.SqlError
        Dim myMessage As New StringBuilder()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "GetLimit", "Attempting to retrieve a Plan Limit from the " + _
            "database.")

        ' Each call opens its own connection; nothing is shared between calls apart from the
        ' HelmData singleton that supplies the string.
        myConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            ' The text built here is used only for the debug log line; the stored procedure
            ' receives its arguments separately. OnlineServiceTypeCode is passed to the procedure
            ' but does not appear in this message.
            myMessage.AppendFormat("(@LimitName: {0}, @PlanId: {1}, ", LimitName, PlanId)
            myMessage.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", ProviderGuid.ToString, ProviderTypeCode)
            myMessage.AppendFormat("@ParentPlanTemplateId: {0}", PlanTemplateId)

            myConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetLimit", String.Format("Executing stored procedure " + _
                "PlanLimitGet with parameters {0}.", myMessage.ToString))


            ' The exit code, not an exception, signals a procedure-level failure; only zero leads
            ' on to reading rows.
            Dim myExitCode As Integer = Helm4DB.PlanLimitGet(myConnection, _
                LimitName, PlanId, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, PlanTemplateId, myDataReader)

            If myExitCode = 0 Then

                ' Only the first row is read. If the procedure returns no rows, PlanLimitRef is
                ' left as the caller passed it and the Result is still set to OK, so an OK status
                ' alone does not prove a limit was found.
                If myDataReader.Read Then

                    Dim myLimitName As String = CStr(myDataReader.Item("LimitName"))
                    Dim myFriendlyName As String = CStr(myDataReader.Item("FriendlyName"))
                    Dim myDataType As Byte = CByte(myDataReader.Item("DataType"))
                    Dim myPlanId As Integer = CInt(myDataReader.Item("PlanId"))
                    Dim myProviderGuid As Guid
                    ' A NULL ProviderGuid column maps to Guid.Empty. The Nothing check also covers
                    ' readers that return Nothing instead of DBNull for a missing value.
                    If myDataReader.Item("ProviderGuid") Is Nothing OrElse IsDBNull(myDataReader.Item("ProviderGuid")) Then
                        myProviderGuid = Guid.Empty
                    Else
                        myProviderGuid = CType(myDataReader.Item("ProviderGuid"), Guid)
                    End If
                    Dim myProviderType As Integer = CInt(myDataReader.Item("ProviderTypeCode"))
                    Dim myOnlineServiceType As Integer = CInt(myDataReader.Item("OnlineServiceTypeCode"))
                    Dim myIsInstalled As Boolean = CBool(myDataReader.Item("IsInstalled"))
                    ' The remaining columns are converted with CInt, CLng and CBool, which throw
                    ' on DBNull; such an exception is not a SqlException and so is not caught
                    ' here.
                    Dim myValue As Long = CLng(myDataReader.Item("Limit"))
                    Dim myUsage As Long = CLng(myDataReader.Item("Usage"))
                    Dim myIsUnlimited As Boolean = CBool(myDataReader.Item("Unlimited"))

                    ' Dates are stored as tick counts and rebuilt with New DateTime(ticks), which
                    ' gives a Kind of Unspecified even though the values are treated as UTC. For
                    ' example, a stored 864000000000 is exactly one day after DateTime.MinValue.
                    Dim myCreationDateUTC As DateTime = _
                       New DateTime(CLng(myDataReader("CreationDate")))

                    Dim myLastModifiedDateUTC As DateTime = _
                        New DateTime(CLng(myDataReader.Item("LastModifiedDate")))

                    PlanLimitRef = New PlanLimit(myLimitName, myFriendlyName, CType(myDataType, DataTypeEnum), _
                        myPlanId, myProviderGuid, myProviderType, _
                        myOnlineServiceType, myIsInstalled, myValue, _
                        myUsage, myIsUnlimited, myCreationDateUTC, _
                        myLastModifiedDateUTC)

                    ' The reader is closed once the row is consumed; the Finally block still
                    ' disposes it, which also covers the path where no row was read.
                    myDataReader.Close()

                    'Completed successfully
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetLimit", "The stored procedure PlanLimitGet " + _
                    "executed successfully.")
                ' Code 2 marks success and code 3 failure in every database function of this
                ' class; the stored procedure name is passed as extra response data.
                myResult.SetResponse(ResponseStatus.OK, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PlanLimitGet")
            End If
        Catch mySQLException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetLimit", "The stored procedure PlanLimitGet failed " + _
                "with the following exceptions...")

            ' The error status is set first, then each SqlError in the exception is logged one by
            ' one with its procedure, number and message.
            myResult.SetResponse(ResponseStatus.Error, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PlanLimitGet")

            For Each mySQLError In mySQLException.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", _
                        String.Format("Procedure: {0}, Error Number: {1}, " + _
                            "Message: {2}.", mySQLError.Procedure, _
                        mySQLError.Number, mySQLError.Message))
            Next

            ' Only the stack trace of the exception goes into AdvancedErrors; the individual SQL
            ' error details appear only in the log.
            myResult.AdvancedErrors = String.Format("An exception occurred " + _
                    "while attempting to retrieve a Plan Limit: {0}", _
                    mySQLException.StackTrace)

        Finally

            'Closes the active data reader connection to prevent
            'memory leaks when connection pooling is off.
            If Not (myDataReader Is Nothing) Then
                ' Disposing the reader releases it before the connection is closed below.
                myDataReader.Dispose()
            End If

            ' Close and Dispose run only when the connection reached the Open state; if Open
            ' itself threw, neither call is made here.
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
                myConnection.Dispose()
            End If
        End Try

        Return myResult
    End Function


    ''' <summary>
    ''' Appends every returned row to the caller's collection, so PlanLimitsRef must already exist.
    ''' Existing items are not cleared, and if a later row fails to convert, the rows added before
    ''' it stay in the collection.
    ''' </summary>
    Friend Shared Function GetLimits(ByVal PlanId As Integer, ByVal PlanTemplateId As Integer, ByRef PlanLimitsRef As PlanLimitCollection) As Result
        Dim myResult As Result = New Result()
        Dim myConnection As New SqlClient.SqlConnection()
        Dim myDataReader As IDataReader = Nothing
        Dim mySQLException As SqlClient.SqlException
        Dim mySQLError As SqlClient.SqlError
        Dim myPlanLimit As PlanLimit = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "GetLimits", "Attempting to retrieve Plan Limits " + _
            "from the database.")

        ' The connection string is read before the Try, so a failure to obtain it is not turned
        ' into a Result.
        myConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            myConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetLimits", String.Format("Executing stored procedure " + _
                "PlanLimitsGet with parameters (@PlanId: {0}, " + _
                "@PlanTemplateId: {1}).", PlanId, PlanTemplateId))

            Dim myExitCode As Integer = Helm4DB.PlanLimitsGet(myConnection, _
                        PlanId, PlanTemplateId, myDataReader)

            If myExitCode = 0 Then

                ' Zero rows still lead to an OK Result with nothing added; each row becomes a
                ' separate PlanLimit built the same way as in GetLimit.
                Do While myDataReader.Read

                    Dim myLimitName As String = CStr(myDataReader.Item("LimitName"))
                    Dim myFriendlyName As String = CStr(myDataReader.Item("FriendlyName"))
                    Dim myDataType As Byte = CByte(myDataReader.Item("DataType"))
                    Dim myPlanId As Integer = CInt(myDataReader.Item("PlanId"))
                    Dim myProviderGuid As Guid
                    ' A NULL provider column becomes Guid.Empty, so limits that have no provider
                    ' are still loaded rather than failing.
                    If myDataReader.Item("ProviderGuid") Is Nothing OrElse IsDBNull(myDataReader.Item("ProviderGuid")) Then
                        myProviderGuid = Guid.Empty
                    Else
                        myProviderGuid = CType(myDataReader.Item("ProviderGuid"), Guid)
                    End If
                    Dim myProviderType As Integer = CInt(myDataReader.Item("ProviderTypeCode"))
                    Dim myOnlineServiceType As Integer = CInt(myDataReader.Item("OnlineServiceTypeCode"))
                    Dim myIsInstalled As Boolean = CBool(myDataReader.Item("IsInstalled"))
                    Dim myValue As Long = CLng(myDataReader.Item("Limit"))
                    Dim myUsage As Long = CLng(myDataReader.Item("Usage"))
                    Dim myIsUnlimited As Boolean = CBool(myDataReader.Item("Unlimited"))

                    ' Both dates are rebuilt from stored tick counts with Kind Unspecified, as in
                    ' GetLimit.
                    Dim myCreationDateUTC As DateTime = _
                       New DateTime(CLng(myDataReader("CreationDate")))

                    Dim myLastModifiedDateUTC As DateTime = _
                        New DateTime(CLng(myDataReader.Item("LastModifiedDate")))

                    myPlanLimit = New PlanLimit(myLimitName, myFriendlyName, CType(myDataType, DataTypeEnum), _
                        myPlanId, myProviderGuid, myProviderType, _
                        myOnlineServiceType, myIsInstalled, myValue, _
                        myUsage, myIsUnlimited, myCreationDateUTC, _
                        myLastModifiedDateUTC)

                    PlanLimitsRef.Add(myPlanLimit)
                Loop
                ' The reader is closed only after the loop has consumed all rows, and the Finally
                ' block disposes it again.
                myDataReader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetLimits", "The stored procedure PlanLimitsGet " + _
                    "executed successfully.")
                ' As in GetLimit, a nonzero exit code skips this branch and leaves the Result
                ' without a response.
                myResult.SetResponse(ResponseStatus.OK, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PlanLimitsGet")
            End If
        Catch mySQLException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetLimits", "The stored procedure PlanLimitsGet failed " + _
                "with the following exceptions...")

            myResult.SetResponse(ResponseStatus.Error, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PlanLimitsGet")

            For Each mySQLError In mySQLException.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", _
                        String.Format("Procedure: {0}, Error Number: {1}, " + _
                            "Message: {2}.", mySQLError.Procedure, _
                        mySQLError.Number, mySQLError.Message))
            Next

            ' AdvancedErrors receives only the stack trace; the per-error details are written to
            ' the log in the loop above.
            myResult.AdvancedErrors = String.Format("An exception occurred " + _
                    "while attempting to retrieve Plan Limits: {0}", _
                    mySQLException.StackTrace)

        Finally

            'Closes the active data reader connection to prevent
            'memory leaks when connection pooling is off.
            If Not (myDataReader Is Nothing) Then
                myDataReader.Dispose()
            End If

            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
                myConnection.Dispose()
            End If
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Chooses its work from the object's flags: IsNew leads to PlanLimitAdd, otherwise IsDirty
    ''' leads to PlanLimitUpdate, and an object that is neither new nor dirty causes no database
    ''' call and returns an unset Result.
    ''' </summary>
    Friend Shared Function Save(ByRef PlanLimitRef As PlanLimit) As Result
        Dim myResult As New Result()
        Dim myConnection As New SqlClient.SqlConnection()
        Dim mySQLException As SqlClient.SqlException
        Dim mySQLError As SqlClient.SqlError
        Dim myMessage As New StringBuilder
        Dim myReturnCode As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
            "Attempting to save Plan Limit data to the " + _
            "database.")

        ' The insert path ignores IsDirty, so a new object is always inserted, whatever its dirty
        ' state.
        If PlanLimitRef.IsNew Then

            myConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                myMessage.AppendFormat("(@LimitName: {0}, @PlanId: {1}, ", PlanLimitRef.Name, PlanLimitRef.PlanId)
                myMessage.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", PlanLimitRef.ProviderGuid.ToString, PlanLimitRef.ProviderType.Code)
                myMessage.AppendFormat("@Limit: {0}, @Usage: {1}, ", PlanLimitRef.Value, PlanLimitRef.Usage)
                ' CreationDateUTC is logged and sent as its tick count, the same form GetLimit and
                ' GetLimits read back with New DateTime.
                myMessage.AppendFormat("@IsUnlimited: {0}, @CreationDate: {1})", PlanLimitRef.IsUnlimited, PlanLimitRef.CreationDateUTC.Ticks)

                myConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Save", String.Format("Executing stored procedure PlanLimitAdd with parameters {0}.", myMessage.ToString))

                ' The OnlineServiceType code is sent to the procedure even though the log message
                ' leaves it out.
                Dim myExitCode As Integer = Helm4DB.PlanLimitAdd(myConnection, PlanLimitRef.Name, PlanLimitRef.PlanId, _
                            PlanLimitRef.ProviderGuid, PlanLimitRef.ProviderType.Code, PlanLimitRef.OnlineServiceType.Code, _
                            PlanLimitRef.Value, PlanLimitRef.Usage, PlanLimitRef.IsUnlimited, PlanLimitRef.CreationDateUTC.Ticks, myReturnCode)

                If myExitCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", String.Format("The stored procedure PlanLimitAdd executed successfully."))
                    myResult.SetResponse(ResponseStatus.OK, 2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=PlanLimitAdd")
                    ' The object's Key is placed in the Result so the caller can identify the
                    ' saved record from the response alone.
                    myResult.SetString(PlanLimitRef.Key)

                    ' Both flags are cleared only after a zero exit code, so a failed insert
                    ' leaves IsNew set and a later Save call tries the insert again.
                    PlanLimitRef.IsNew = False
                    PlanLimitRef.IsDirty = False
                End If

            Catch mySQLException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Save", "The stored procedure PlanLimitAdd failed " + _
                    "with the following exceptions...")

                myResult.SetResponse(ResponseStatus.Error, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PlanLimitAdd")

                For Each mySQLError In mySQLException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                            "Save", String.Format("Procedure: {0}, " + _
                                "Error Number: {1}, Message: {2}.", _
                            mySQLError.Procedure, mySQLError.Number, _
                            mySQLError.Message))
                Next

                myResult.AdvancedErrors = String.Format("An exception " + _
                        "occurred while attempting to add a Plan Limit: " + _
                        "{0}", mySQLException.StackTrace)

            Finally
                ' The connection is closed here on success, on a caught SqlException and on any
                ' other exception passing through.
                If myConnection.State = ConnectionState.Open Then
                    myConnection.Close()
                    myConnection.Dispose()
                End If
            End Try

        Else
            ' With IsNew False and IsDirty False, this branch is skipped and the method returns a
            ' Result that SetResponse was never called on.
            If PlanLimitRef.IsDirty Then

                myConnection.ConnectionString = _
                          HelmData.GetInstance().GetConnStr()

                Try
                    myMessage.AppendFormat("(@LimitName: {0}, @PlanId: {1}, ", PlanLimitRef.Name, PlanLimitRef.PlanId)
                    myMessage.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", PlanLimitRef.ProviderGuid.ToString, PlanLimitRef.ProviderType.Code)
                    myMessage.AppendFormat("@Limit: {0}, @Usage: {1}, ", PlanLimitRef.Value, PlanLimitRef.Usage)
                    ' LastModifiedDateUTC is sent as it stands on the object; this method does not
                    ' refresh it before the update.
                    myMessage.AppendFormat("@IsUnlimited: {0}, @LastModifiedDate: {1})", PlanLimitRef.IsUnlimited, PlanLimitRef.LastModifiedDateUTC.Ticks)

                    myConnection.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", String.Format("Executing stored procedure " + _
                            "PlanLimitUpdate with parameters {0}.", myMessage.ToString))

                    Dim myExitCode As Integer = Helm4DB.PlanLimitUpdate(myConnection, PlanLimitRef.Name, _
                                PlanLimitRef.PlanId, PlanLimitRef.ProviderGuid, PlanLimitRef.ProviderType.Code, _
                                PlanLimitRef.OnlineServiceType.Code, PlanLimitRef.Value, PlanLimitRef.Usage, _
                                PlanLimitRef.IsUnlimited, PlanLimitRef.LastModifiedDateUTC.Ticks, myReturnCode)

                    If myExitCode = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                            "Save", String.Format("The stored procedure PlanLimitUpdate executed successfully."))
                        myResult.SetResponse(ResponseStatus.OK, 2, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                            "storedprocedurename=PlanLimitUpdate")
                        myResult.SetString(PlanLimitRef.Key)

                        ' Clearing IsDirty after a successful update means a second Save call
                        ' without further changes does no database work.
                        PlanLimitRef.IsNew = False
                        PlanLimitRef.IsDirty = False
                    End If
                Catch mySQLException

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", "The stored procedure PlanLimitUpdate " + _
                        "failed with the following exceptions...")

                    myResult.SetResponse(ResponseStatus.Error, 3, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=PlanLimitUpdate")

                    ' Each SqlError is logged on its own line, so several errors from one failed
                    ' update can be told apart in the log.
                    For Each mySQLError In mySQLException.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                                "Save", String.Format("Procedure: {0}, " + _
                                    "Error Number: {1}, Message: {2}.", _
                                    mySQLError.Procedure, _
                                    mySQLError.Number, mySQLError.Message))
                    Next

                    myResult.AdvancedErrors = String.Format("An exception " + _
                            "occurred while attempting to update a Plan Limit: " + _
                            "{0}", mySQLException.StackTrace)
                Finally
                    ' Only a connection that reached the Open state is closed and disposed here.
                    If myConnection.State = ConnectionState.Open Then
                        myConnection.Close()
                        myConnection.Dispose()
                    End If
                End Try
            End If
        End If

        Return myResult
    End Function


    ''' <summary>
    ''' Deletes a Limit.
    ''' </summary>
    ''' <param name="PlanLimitRef">Reference to a PlanLimit object which contains the information of the Plan Limit 
    ''' to delete.</param>
    ''' <returns>A Result object which contains any error messages.</returns>
    Friend Shared Function Delete(ByRef PlanLimitRef As PlanLimit) As Result
        ' Delete does not look at IsNew or IsDirty and does not change them, so the caller's
        ' object keeps its flags after the row is removed.
        Dim myResult As New Result()
        Dim myConnection As New SqlClient.SqlConnection()
        Dim mySQLException As SqlClient.SqlException
        Dim mySQLError As SqlClient.SqlError
        Dim myMessage As New StringBuilder
        Dim myReturnCode As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
            "Attempting to delete a Plan Limit from the database.")

        myConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            ' The log message lists the name, plan id and provider fields; the OnlineServiceType
            ' code sent to the procedure is not included.
            myMessage.AppendFormat("(@LimitName: {0}, @PlanId: {1}, ", PlanLimitRef.Name, PlanLimitRef.PlanId)
            myMessage.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", PlanLimitRef.ProviderGuid.ToString, PlanLimitRef.ProviderType.Code)

            myConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "Delete", String.Format("Executing stored procedure " + _
                "PlanLimitDelete with parameters {0}.", myMessage.ToString))

            ' The row is identified by the name, plan id, provider guid and the two type codes,
            ' the same identifying fields that Save sends.
            Dim myExitCode As Integer = Helm4DB.PlanLimitDelete(myConnection, PlanLimitRef.Name, _
                        PlanLimitRef.PlanId, PlanLimitRef.ProviderGuid, PlanLimitRef.ProviderType.Code, _
                        PlanLimitRef.OnlineServiceType.Code, myReturnCode)

            If myExitCode = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Delete", String.Format("The stored procedure " + _
                    "PlanLimitDelete executed successfully."))
                myResult.SetResponse(ResponseStatus.OK, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PlanLimitDelete")
                ' As in Save, the Key of the deleted object is returned in the Result after a zero
                ' exit code.
                myResult.SetString(PlanLimitRef.Key)
            End If
        Catch mySQLException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "Delete", "The stored procedure PlanLimitDelete failed " + _
                "with the following exceptions...")

            ' The error status uses code 3 and the procedure name PlanLimitDelete, the same
            ' pattern as the other database functions.
            myResult.SetResponse(ResponseStatus.Error, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PlanLimitDelete")

            For Each mySQLError In mySQLException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Delete", String.Format("Procedure: {0}, " + _
                            "Error Number: {1}, Message: {2}.", _
                        mySQLError.Procedure, mySQLError.Number, _
                        mySQLError.Message))
            Next

            myResult.AdvancedErrors = String.Format("An exception occurred " + _
                    "while attempting to delete a Plan Limit: " + _
                    "{0}", mySQLException.StackTrace)

        Finally
            ' Closed and disposed only when open, matching the cleanup pattern used by the other
            ' database functions.
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
                myConnection.Dispose()
            End If
        End Try

        Return myResult
    End Function


#End Region

End Class
