' Moves online service service settings between callers and the database through stored
' procedures, and keeps a keyed in-memory list of them. Create builds a setting with both dates
' set to one UTC instant and asks the object to save itself. Save then picks the add or the update
' procedure from the object's IsNew and IsDirty flags. GetSettings and GetSetting turn reader rows
' into setting objects and rebuild their dates from stored tick counts. Each database method opens
' its own connection from the HelmData connection string, reports through a Result, and closes the
' connection in Finally; the list's default property falls back to GetSetting when a setting is
' not already held.
#Region " Imports "

Option Explicit On
Option Strict On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Imports System.Text

#End Region

#Region " OnlineServiceServiceSettingEngine "

''' <summary>
''' Shared-only engine with no instance state. Each call depends only on its arguments, the HelmData
''' connection string and the Helm4DB procedure wrappers, so calls do not affect one another.
''' </summary>
Friend NotInheritable Class OnlineServiceServiceSettingEngine

#Region " Class Constants "

    ''' <summary>
    ''' Passed as the class argument to every log call, so log entries from this engine can be told
    ''' apart from those of the list class below.
    ''' </summary>
    Private Const CLASS_NAME As String = "OnlineServiceServiceSettingEngine"

#End Region

#Region " Constructors "

    ''' <summary>
    ''' A shared constructor runs once, before the first shared member is used, so this debug entry
    ''' appears once per application domain and not once per call.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Public Interface "

    ''' <summary>
    ''' Builds a new setting from the arguments, has it saved, and returns that save's Result. Once
    ''' construction succeeds, the ByRef argument holds the new object whether or not the save
    ''' worked, so callers must check the Result's Status before treating it as stored. Unlike the
    ''' database methods below, this one catches every exception type, not only SqlException.
    ''' </summary>
    Friend Shared Function Create( _
        ByVal OnlineServiceId As Integer, _
        ByVal ServiceId As Integer, _
        ByVal ServiceExtensionId As Integer, _
        ByVal Name As String, _
        ByVal Value As String, _
        ByRef OnlineServiceServiceSettingRef As OnlineServiceServiceSetting) _
            As Result

        ' Initialize the addResult object
        Dim addResult As Result = Nothing
        ' A single timestamp is used for both the creation and last-modified dates, so a new
        ' setting starts with the two equal. UtcNow matches the UTC kind that the reader methods
        ' give to dates they rebuild from ticks.
        Dim creationdate As DateTime = DateTime.UtcNow

        ' Add the Online Service Service Setting
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create an Online Service Service Setting.")

        Try

            ' The setting id passed here is -1; the id assigned by the add procedure comes back
            ' through the Result's integer and is not written into this object by the engine's
            ' Save.
            OnlineServiceServiceSettingRef = New OnlineServiceServiceSetting( _
                -1, _
                OnlineServiceId, _
                ServiceId, _
                ServiceExtensionId, _
                Name, _
                Value, _
                creationdate, _
                creationdate)

            ' Save the new Online Service Service Setting
            addResult = OnlineServiceServiceSettingRef.Save()

            ' Only the log message depends on the outcome. The Result from Save is returned
            ' unchanged either way, so any failure detail is whatever Save put into it.
            If addResult.Status = ResponseStatus.Success Then
                ' Done
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Create", _
                    String.Format("Successfully created Online Service Service Setting (Setting Id: {0}, Online Service Id: {1}).", _
                        OnlineServiceServiceSettingRef.SettingId, _
                        OnlineServiceServiceSettingRef.OnlineServiceId))
            Else
                ' Error
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Create", _
                    String.Format("Failed to create the Online Service Service Setting {0}.", _
                        Name))
            End If

        Catch exc As Exception
            ' Only the exception message is logged; the stack trace goes into AdvancedErrors
            ' below, so the caller receives it with the Result.
            Log.Error("SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "Create", _
                String.Format("The exception {0} occurred while attempting to create an Online Service Setting.", _
                    exc.Message))

            ' Initialize the resultObj and set the error
            addResult = New Result()
            ' A new Result replaces addResult because the exception may have been raised before
            ' Save returned, and addResult would otherwise be returned as Nothing.
            addResult.SetResponse( _
                ResponseStatus.Failure, _
                1, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic")
            addResult.AdvancedErrors = _
                String.Format("The following exception occurred while attempting to create an Online Service Service Setting: {0}.", _
                    exc.StackTrace)

        End Try

        Return addResult

    End Function

    ''' <summary>
    ''' Appends every setting the procedure returns for the three ids to the caller's list. The list
    ''' must already exist because rows go in through Add, and entries already in it are kept. A
    ''' SqlException yields a failure Result with the stack trace in AdvancedErrors; any other
    ''' exception reaches the caller after the Finally cleanup.
    ''' </summary>
    Friend Shared Function GetSettings( _
        ByVal OnlineServiceId As Integer, _
        ByVal ServiceId As Integer, _
        ByVal ServiceExtensionId As Integer, _
        ByRef OnlineServiceServiceSettingsRef As OnlineServiceServiceSettingList) _
            As Result

        ' Initialize the resultObj and DB references
        Dim resultObj As Result = New Result()
        ' Created before the Try so the Finally block can always test its State, even when Open
        ' throws.
        Dim connectionObj As New System.Data.SqlClient.SqlConnection()
        Dim settingObj As OnlineServiceServiceSetting = Nothing

        ' Retrieve the online service service settings from the database
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "GetSettings", _
            "Attempting to retrieve the Online Service Service Settings from the database.")
        ' Assigned outside the Try, so an exception while reading the connection string goes
        ' straight to the caller with no Result.
        connectionObj.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        ' Starts as Nothing so Finally can tell whether the procedure ever handed back a reader.
        Dim dataReader As IDataReader = Nothing
        Try
            ' Open the connection and obtain a reader
            connectionObj.Open()

            ' Execute the Stored Procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "GetSettings", _
                String.Format("Executing stored procedure OnlineServiceServiceSettingsGet with parameters (@OnlineServiceId: {0}, @ServiceId: {1}, @ServiceExtensionId: {2}).", _
                    OnlineServiceId, _
                    ServiceId, _
                    ServiceExtensionId))
            ' The wrapper returns a status and hands the reader back through its last argument.
            ' Only a status of 0 leads to reading rows and to a success response; any other status
            ' leaves resultObj as newly constructed, with no response set and the list untouched.
            Dim spResult As Integer = _
                Helm4DB.OnlineServiceServiceSettingsGet( _
                    connectionObj, _
                    OnlineServiceId, _
                    ServiceId, _
                    ServiceExtensionId, _
                    dataReader)

            ' Check for database errors
            If spResult = 0 Then

                ' Loop through the DataReader
                Do While dataReader.Read()

                    ' Create a new online service setting instance
                    Dim settingId As Integer = CInt(dataReader("SettingId"))
                    ' Each column is converted with CInt or CStr. A DBNull in any of these columns
                    ' raises an InvalidCastException, which the SqlException handler below does
                    ' not catch.
                    Dim settingOnlineServiceId As Integer = CInt(dataReader("OnlineServiceId"))
                    Dim settingServiceId As Integer = CInt(dataReader("ServiceId"))
                    Dim settingServiceExtensionId As Integer = CInt(dataReader("ServiceExtensionId"))
                    Dim name As String = CStr(dataReader("SettingName"))
                    Dim value As String = CStr(dataReader("SettingValue"))
                    ' Dates are stored as tick counts, 100-nanosecond units since
                    ' DateTime.MinValue, and rebuilt with the UTC kind. For example, a stored
                    ' 10,000,000 becomes one second past MinValue.
                    Dim creationDate As DateTime = New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc)
                    ' Same tick conversion for the last-modified column, marked UTC so it is
                    ' consistent with the UtcNow values that Create supplies.
                    Dim lastModifiedDate As DateTime = New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc)
                    settingObj = New OnlineServiceServiceSetting( _
                        settingId, _
                        settingOnlineServiceId, _
                        settingServiceId, _
                        settingServiceExtensionId, _
                        name, _
                        value, _
                        creationDate, _
                        lastModifiedDate)
                    ' Settings are appended in the order the procedure returns its rows.
                    OnlineServiceServiceSettingsRef.Add(settingObj)

                Loop

                ' Close the DataReader
                dataReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetSettings", _
                    "The stored procedure OnlineServiceServiceSettingsGet executed successfully.")
                ' Success is set only after the whole reader has been read. A SqlException partway
                ' through sets failure, but rows added before it stay in the caller's list.
                resultObj.SetResponse( _
                    ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=OnlineServiceServiceSettingsGet")
            End If

        Catch sqlExc As SqlClient.SqlException
            ' Log and return a failure
            Log.Error("SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "GetSettings", _
                "The stored procedure OnlineServiceServiceSettingsGet failed with the following exceptions...")
            ' Failure is recorded first. Then each SqlError in the exception is logged with its
            ' procedure, number and message.
            resultObj.SetResponse( _
                ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=OnlineServiceServiceSettingsGet")
            Dim sqlerror As SqlClient.SqlError
            For Each sqlerror In sqlExc.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetSettings", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        sqlerror.Procedure, _
                        sqlerror.Number, _
                        sqlerror.Message))
            Next
            ' Set the error info in the Status Block
            resultObj.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve Online Service Service Settings: {0}", _
                    sqlExc.StackTrace)

        Finally
            ' Tidy up
            If Not dataReader Is Nothing Then
                ' The reader is disposed before the connection is closed, because it reads through
                ' that connection.
                dataReader.Dispose()
            End If

            ' Checking State first means an Open that threw leaves nothing to close here.
            If connectionObj.State = ConnectionState.Open Then
                connectionObj.Close()
                connectionObj.Dispose()
            End If
        End Try

        Return resultObj

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' GetSetting: Gets a specific setting for an Online Service
    ''' </summary>
    ''' <param name="OnlineServiceId">Online Service ID</param>
    ''' <param name="ServiceId">Service ID</param>
    ''' <param name="ServiceExtensionId">Service Extension ID</param>
    ''' <param name="SettingName">Setting Name</param>
    ''' <param name="OnlineServiceServiceSettingRef">
    ''' Stores the setting upon return from the function.
    ''' </param>
    ''' <returns>
    ''' A Result object describing the outcome of the retrieval.
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Friend Shared Function GetSetting( _
        ByVal OnlineServiceId As Integer, _
        ByVal ServiceId As Integer, _
        ByVal ServiceExtensionId As Integer, _
        ByVal SettingName As String, _
        ByRef OnlineServiceServiceSettingRef As OnlineServiceServiceSetting) _
            As Result

        ' Initialize the resultObj and DB references
        Dim resultObj As Result = New Result()
        ' Same connection handling as GetSettings: created outside the Try so Finally can inspect
        ' it whatever fails.
        Dim connectionObj As New System.Data.SqlClient.SqlConnection()

        ' Retrieve the online service service setting from the database
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "GetSetting", _
            "Attempting to retrieve an Online Service Service Setting from the database.")
        ' As in GetSettings, an exception while fetching the connection string occurs outside the
        ' Try and goes to the caller.
        connectionObj.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Dim dataReader As IDataReader = Nothing
        Try
            ' Open the connection and obtain a reader
            connectionObj.Open()

            ' Execute the Stored Procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "GetSetting", _
                String.Format("Executing stored procedure OnlineServiceServiceSettingGet with parameters (@OnlineServiceId: {0}, @ServiceId: {1}, @ServiceExtensionId: {2}, @SettingName: {3}).", _
                    OnlineServiceId, _
                    ServiceId, _
                    ServiceExtensionId, _
                    SettingName))
            ' Adds the setting name to the three ids as a filter. A status of 0 gives success even
            ' when no row matches, and then the ByRef setting is left exactly as the caller passed
            ' it.
            Dim spResult As Integer = _
                Helm4DB.OnlineServiceServiceSettingGet( _
                    connectionObj, _
                    OnlineServiceId, _
                    ServiceId, _
                    ServiceExtensionId, _
                    SettingName, _
                    dataReader)

            ' Check for database errors
            If spResult = 0 Then

                ' Only the first row is read; further rows are ignored. The reader is closed here
                ' only when a row was found; otherwise the Dispose in Finally releases it.
                If dataReader.Read() Then

                    ' Create a new online service setting instance
                    OnlineServiceServiceSettingRef = New OnlineServiceServiceSetting( _
                        CInt(dataReader("SettingId")), _
                        CInt(dataReader("OnlineServiceId")), _
                        CInt(dataReader("ServiceId")), _
                        CInt(dataReader("ServiceExtensionId")), _
                        CStr(dataReader("SettingName")), _
                        CStr(dataReader("SettingValue")), _
                        New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc))

                    ' Close the DataReader
                    dataReader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetSetting", _
                    "The stored procedure OnlineServiceServiceSettingGet executed successfully.")
                ' Success here means the procedure ran, not that a setting was found. This is why
                ' the list's Entry property also tests the returned object for Nothing.
                resultObj.SetResponse( _
                    ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=OnlineServiceServiceSettingGet")
            End If

        Catch sqlExc As SqlClient.SqlException
            ' Log and return a failure
            Log.Error("SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "GetSetting", _
                "The stored procedure OnlineServiceServiceSettingGet failed with the following exceptions...")
            ' Errors are handled as in GetSettings. Non-SQL exceptions, such as an invalid cast
            ' from a null column, pass to the caller with no Result.
            resultObj.SetResponse( _
                ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=OnlineServiceServiceSettingGet")
            Dim sqlerror As SqlClient.SqlError
            For Each sqlerror In sqlExc.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetSetting", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        sqlerror.Procedure, _
                        sqlerror.Number, _
                        sqlerror.Message))
            Next
            ' Set the error info in the Status Block
            resultObj.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve an Online Service Service Setting: {0}", _
                    sqlExc.StackTrace)

        Finally
            ' Tidy up
            If Not dataReader Is Nothing Then
                ' Cleanup order matches GetSettings: reader first, then connection.
                dataReader.Dispose()
            End If

            If connectionObj.State = ConnectionState.Open Then
                connectionObj.Close()
                connectionObj.Dispose()
            End If
        End Try

        Return resultObj

    End Function

    ''' <summary>
    ''' Uses the add procedure when IsNew is set, and otherwise the update procedure when IsDirty is
    ''' set. A setting that is neither makes no database call and gets back a Result with no
    ''' response set. On status 0 both flags are cleared. The ByRef object is never replaced, only
    ''' its flags change.
    ''' </summary>
    Friend Shared Function Save(ByRef OnlineServiceServiceSettingRef As OnlineServiceServiceSetting) As Result
        Dim resultObj As Result = New Result()
        Dim connectionObj As New System.Data.SqlClient.SqlConnection()
        ' Collects a readable parameter list used only in the debug log; it is not sent to the
        ' database.
        Dim stringObj As New StringBuilder()

        ' Declare the result, error id and setting id
        Dim result As Integer
        Dim errorId As Integer
        ' Passed to the add procedure and afterwards put into the Result with SetInteger. It stays
        ' 0 unless that call changes it.
        Dim settingId As Integer = 0

        ' Save the Online Service Setting
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "Save", _
            "Attempting to save Online Service Service Setting data to the database.")

        ' IsNew is tested first, so a new object that is also dirty is added, not updated.
        If OnlineServiceServiceSettingRef.IsNew = True Then
            ' Save the online service setting to the database

            ' Set the connection string
            connectionObj.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

            Try
                ' Create the parameters string
                stringObj.AppendFormat("(@OnlineServiceId: {0}, @ServiceId: {1}, ", _
                    OnlineServiceServiceSettingRef.OnlineServiceId, OnlineServiceServiceSettingRef.ServiceId)
                stringObj.AppendFormat("@ServiceExtensionId: {0}, @SettingName: {1}, ", _
                                OnlineServiceServiceSettingRef.ServiceExtensionId, OnlineServiceServiceSettingRef.Name)
                ' The creation date is sent as Ticks, the Int64 form that GetSettings and
                ' GetSetting turn back into UTC dates.
                stringObj.AppendFormat("@SettingValue: {0}, @CreationDate: {1})", _
                                OnlineServiceServiceSettingRef.SettingValue, OnlineServiceServiceSettingRef.CreationDateUTC.Ticks)

                ' Open the connection
                connectionObj.Open()

                ' Execute the Stored Procedure
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Save", _
                    String.Format("Executing stored procedure OnlineServiceServiceSettingAdd with parameters {0}.", _
                        stringObj.ToString))
                ' Sends the three ids, name, value and creation ticks. A non-zero status sets no
                ' response and leaves both flags as they were, so a later Save takes this add
                ' branch again.
                result = Helm4DB.OnlineServiceServiceSettingAdd( _
                    connectionObj, _
                    OnlineServiceServiceSettingRef.OnlineServiceId, _
                    OnlineServiceServiceSettingRef.ServiceId, _
                    OnlineServiceServiceSettingRef.ServiceExtensionId, _
                    OnlineServiceServiceSettingRef.Name, _
                    OnlineServiceServiceSettingRef.SettingValue, _
                    OnlineServiceServiceSettingRef.CreationDateUTC.Ticks, _
                    settingId, _
                    errorId)

                ' Check for database errors
                If result = 0 Then

                    ' Add worked
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        "The stored procedure OnlineServiceServiceSettingAdd executed successfully.")
                    resultObj.SetResponse( _
                        ResponseStatus.Success, _
                        2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=OnlineServiceServiceSettingAdd")
                    ' The new id is returned only through the Result's integer. This method does
                    ' not store it in the object's SettingId.
                    resultObj.SetInteger(settingId)

                    ' Reset the state of the object
                    OnlineServiceServiceSettingRef.IsNew = False
                    ' With both flags cleared, the next Save takes neither branch until something
                    ' sets a flag again.
                    OnlineServiceServiceSettingRef.IsDirty = False

                End If

            Catch sqlExc As SqlClient.SqlException
                ' Log and return a failure
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Save", _
                    "The stored procedure OnlineServiceServiceSettingAdd failed with the following exceptions...")
                ' On a SqlException the flags are left unchanged, so a retry repeats the add.
                resultObj.SetResponse( _
                    ResponseStatus.Failure, _
                    3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=OnlineServiceServiceSettingAdd")
                Dim sqlerror As SqlClient.SqlError
                For Each sqlerror In sqlExc.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        sqlerror.Procedure, _
                        sqlerror.Number, _
                        sqlerror.Message))
                Next
                ' Set the error info in the Status Block
                resultObj.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to add an Online Service Service Setting: {0}", _
                        sqlExc.StackTrace)

            Finally
                ' If we have a valid connection object, close it and dispose it
                If connectionObj.State = ConnectionState.Open Then
                    connectionObj.Close()
                    connectionObj.Dispose()
                End If

            End Try

        ElseIf OnlineServiceServiceSettingRef.IsDirty = True Then
            ' Update the existing online service setting in the database

            ' Set the connection string
            connectionObj.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

            ' Update branch: reached only when IsNew is False and IsDirty is True.
            Try
                ' Create the parameters string
                stringObj.AppendFormat("(@SettingId: {0}, @OnlineServiceId: {1}, ", _
                            OnlineServiceServiceSettingRef.SettingId, OnlineServiceServiceSettingRef.OnlineServiceId)
                stringObj.AppendFormat("@ServiceId: {0}, @ServiceExtensionId: {1}, ", _
                            OnlineServiceServiceSettingRef.ServiceId, OnlineServiceServiceSettingRef.ServiceExtensionId)
                stringObj.AppendFormat("@SettingName: {0}, @SettingValue: {1}, ", _
                            OnlineServiceServiceSettingRef.Name, OnlineServiceServiceSettingRef.SettingValue)
                ' Only the last-modified ticks are sent here; the update procedure does not
                ' receive the creation date.
                stringObj.AppendFormat("@LastModifiedDate: {0})", _
                            OnlineServiceServiceSettingRef.LastModifiedDateUTC.Ticks)

                ' Open the connection
                connectionObj.Open()

                ' Execute the Stored Procedure
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Save", _
                    String.Format("Executing stored procedure OnlineServiceServiceSettingUpdate with parameters {0}.", _
                        stringObj.ToString))
                ' Passes SettingId first, then the object's current ids, name, value and
                ' last-modified ticks. LastModifiedDateUTC is sent as it stands; this method does
                ' not set it to the current time.
                result = Helm4DB.OnlineServiceServiceSettingUpdate( _
                    connectionObj, _
                    OnlineServiceServiceSettingRef.SettingId, _
                    OnlineServiceServiceSettingRef.OnlineServiceId, _
                    OnlineServiceServiceSettingRef.ServiceId, _
                    OnlineServiceServiceSettingRef.ServiceExtensionId, _
                    OnlineServiceServiceSettingRef.Name, _
                    OnlineServiceServiceSettingRef.SettingValue, _
                    OnlineServiceServiceSettingRef.LastModifiedDateUTC.Ticks, _
                    errorId)

                ' Check for database errors
                If result = 0 Then
                    ' Update worked
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        "The stored procedure OnlineServiceServiceSettingUpdate executed successfully.")
                    resultObj.SetResponse( _
                        ResponseStatus.Success, _
                        2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=OnlineServiceServiceSettingUpdate")
                    ' The Result's integer is the object's existing id, so after either branch
                    ' callers can read the id from the Result.
                    resultObj.SetInteger(OnlineServiceServiceSettingRef.SettingId)

                    ' IsNew is already False on this branch. Both flags are reset to match the add
                    ' branch.
                    OnlineServiceServiceSettingRef.IsNew = False
                    OnlineServiceServiceSettingRef.IsDirty = False

                End If

            Catch sqlExc As SqlClient.SqlException
                ' Log and return a failure
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Save", _
                    "The stored procedure OnlineServiceServiceSettingUpdate failed with the following exceptions...")
                ' Failure handling mirrors the add branch; the flags stay set so the update can be
                ' retried.
                resultObj.SetResponse( _
                    ResponseStatus.Failure, _
                    3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=OnlineServiceServiceSettingUpdate")
                Dim sqlerror As SqlClient.SqlError
                For Each sqlerror In sqlExc.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        sqlerror.Procedure, _
                        sqlerror.Number, _
                        sqlerror.Message))
                Next
                ' Set the error info in the Status Block
                resultObj.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to update an Online Service Service Setting: {0}", _
                        sqlExc.StackTrace)

            Finally
                ' If we have a valid connection object, close it and dispose it
                If connectionObj.State = ConnectionState.Open Then
                    connectionObj.Close()
                    connectionObj.Dispose()
                End If
            End Try

        End If

        ' Returned as newly constructed when the object was neither new nor dirty, or when the
        ' procedure returned a non-zero status.
        Return resultObj
    End Function

    ''' <summary>
    ''' Deletes by the object's SettingId alone. The object and its IsNew and IsDirty flags are not
    ''' changed. Only a SqlException produces a failure Result; other exceptions reach the caller
    ''' after cleanup.
    ''' </summary>
    Friend Shared Function Delete(ByRef OnlineServiceServiceSettingRef As OnlineServiceServiceSetting) As Result
        Dim resultObj As Result = New Result()
        Dim connectionObj As New System.Data.SqlClient.SqlConnection()

        ' Declare the result and errorId
        Dim result As Integer
        Dim errorId As Integer

        ' Delete the Online Service Setting
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "Delete", _
                "Attempting to delete an Online Service Service Setting from the database.")

        ' Set the connection string
        connectionObj.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try
            ' Open the connection
            connectionObj.Open()

            ' Execute the Stored Procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Delete", _
                    String.Format("Executing stored procedure OnlineServiceServiceSettingDelete with parameters (@SettingId: {0}).", _
                        OnlineServiceServiceSettingRef.SettingId))
            ' A non-zero status sets no response, as in the other database methods.
            result = Helm4DB.OnlineServiceServiceSettingDelete( _
                connectionObj, _
                OnlineServiceServiceSettingRef.SettingId, _
                errorId)

            ' Check for database errors
            If result = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Delete", _
                    "The stored procedure OnlineServiceServiceSettingDelete executed successfully.")
                ' Unlike Save, no id is placed in the Result on success.
                resultObj.SetResponse( _
                    ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=OnlineServiceServiceSettingDelete")
            End If

        Catch sqlExc As SqlClient.SqlException
            ' Log and return a failure
            Log.Error("SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "Delete", _
                "The stored procedure OnlineServiceServiceSettingDelete failed with the following exceptions...")
            resultObj.SetResponse( _
                ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=OnlineServiceServiceSettingDelete")
            Dim sqlerror As SqlClient.SqlError
            For Each sqlerror In sqlExc.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlerror.Procedure, _
                    sqlerror.Number, _
                    sqlerror.Message))
            Next
            ' Set the error info in the Status Block
            resultObj.AdvancedErrors = _
                String.Format("An exception occurred while attempting to delete an Online Service Service Setting: {0}", _
                    sqlExc.StackTrace)

        Finally
            ' If we have a valid connection object, close it and dispose it
            If connectionObj.State = ConnectionState.Open Then
                connectionObj.Close()
                connectionObj.Dispose()
            End If
        End Try

        Return resultObj
    End Function

#End Region

End Class

#End Region

#Region " OnlineServiceServiceSettingList "

''' <summary>
''' OnlineServiceServiceSettingList is a collection of Online Service Service Setting objects
''' </summary>
Public Class OnlineServiceServiceSettingList
    Inherits HelmObjectList(Of OnlineServiceServiceSetting)

#Region " Class Constants "

    Private Const CLASS_NAME As String = "OnlineServiceServiceSettingList"

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Looks a setting up in the list by its three ids and name. If it is absent, the getter loads
    ''' it with GetSetting and adds it to the list, so later reads of the same key come from memory.
    ''' Returns Nothing when the database has no match or when any exception occurs; the exception
    ''' is only logged.
    ''' </summary>
    Default Friend Overloads ReadOnly Property Entry(ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal ServiceExtensionId As Integer, ByVal Name As String) As OnlineServiceServiceSetting
        Get
            Dim settingObj As OnlineServiceServiceSetting = Nothing
            Dim serviceResult As Result = Nothing

            Try
                ' Check to see if the collection contains Online Service Service Setting instance
                ' for the requested Online Service Service Setting.
                If Me.Contains(OnlineServiceId, ServiceId, ServiceExtensionId, Name, settingObj) = False Then

                    ' Not found in the collection, try getting it from the database
                    serviceResult = OnlineServiceServiceSettingEngine.GetSetting(OnlineServiceId, ServiceId, ServiceExtensionId, Name, settingObj)
                    ' Both checks are needed because GetSetting reports success even when no row
                    ' matched, leaving settingObj Nothing.
                    If serviceResult.Status = ResponseStatus.Success AndAlso Not (settingObj Is Nothing) Then
                        ' Add it to the collection
                        Me.Add(settingObj)
                    End If
                End If
            Catch exc As Exception
                ' An exception is logged and swallowed, so the caller sees only the Nothing return
                ' and no error detail.
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Entry", _
                    String.Format("The exception {0} occurred while attempting to retrieve the OnlineService Service Setting (OnlineService Id: {1}, Service Id: {2}, Service Extension Id: {3}) from the collection.", _
                        exc.Message, OnlineServiceId, ServiceId, ServiceExtensionId))
            End Try

            ' Return the online service setting object
            Return settingObj
        End Get
    End Property

#End Region

#Region " Overload Methods "

    Public Overloads Function Contains(ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal ServiceExtensionId As Integer, ByVal Name As String, ByRef OnlineServiceServiceSettingRef As OnlineServiceServiceSetting) As Boolean
        ' Joins the three ids and the name with pipe characters into one string key, then calls
        ' the other Contains overload. For ids 12, 3, 0 and name Timeout the key is
        ' 12|3|0|Timeout. Any setting found comes back through the ByRef argument.
        Return Me.Contains(CStr(OnlineServiceId) + "|" + CStr(ServiceId) + "|" + CStr(ServiceExtensionId) + "|" + Name, OnlineServiceServiceSettingRef)
    End Function

#End Region

End Class
#End Region
