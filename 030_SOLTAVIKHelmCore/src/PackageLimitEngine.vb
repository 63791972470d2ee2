' Reads, inserts, updates and deletes package limit rows through stored procedures, and scans
' accounts' package limits to queue over-usage notifications. Each data method opens its own
' SqlConnection from HelmData's connection string and calls one Helm4DB procedure. A zero return
' is the only success, and a SqlException becomes a Failure Result. GetLimit and GetLimits map
' rows to PackageLimit objects with the same column handling. Save picks insert or update from the
' IsNew and IsDirty flags, which Create sets and Save clears. The notification path runs from the
' parameterless entry, through an account's customers, down to each package limit, where
' IsLimitMatch pairs the limit with enabled OverUsage templates and the highest reached percentage
' decides what is sent.
Imports System.Text
Imports SOLTAVIK
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

'''<summary>
''' PackageLimitEngine class.
'''</summary>
Friend NotInheritable Class PackageLimitEngine
#Region "Private Member Variables"
''' <summary>
''' Holds the single instance handed out by GetInstance; every other member here is Shared, so the
''' instance carries no data of its own.
''' </summary>
Private Shared _engine As PackageLimitEngine
''' <summary>
''' Passed as the class argument of every Log call so entries can be traced back to this engine.
''' </summary>
Private Const CLASS_NAME As String = "PackageLimitEngine"
#End Region

#Region "Constructor"
''' <summary>
''' Creates a new instance of the PackageLimitEngine object.
''' </summary>
Private Sub New()
    'Write to the debug logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
End Sub
#End Region
#Region "Instance Methods"
''' <summary>
''' Creates the instance on the first call and returns that same reference afterwards; the private
''' constructor makes this the only way to obtain one.
''' </summary>
Friend Shared Function GetInstance() As PackageLimitEngine
    If _engine Is Nothing Then
        'Create a new Config Engine
        _engine = New PackageLimitEngine()
    End If
    'Return a reference to the Engine
    Return _engine
End Function
''' <summary>
''' Builds a new PackageLimit from a Limit definition and stores it at once. Name, friendly name,
''' type, provider Guid and both type codes come from LimitRef. Package id, limit, usage and the
''' unlimited flag come from the arguments. Extended limit, last notification percent and next
''' notification date get void values, and the limit is marked installed. PackageLimitRef receives
''' the new object even when saving fails.
''' </summary>
Friend Shared Function Create(ByRef LimitRef As Limit, ByVal PackageId As Integer, _
                              ByVal LimitValue As Long, ByVal UsageValue As Long, ByVal Unlimited As Boolean, _
                              ByRef PackageLimitRef As PackageLimit) As Result
    'Define the default response
    Dim Data As Result = Nothing
    ' A single timestamp is read so the creation and last-modified dates given to the constructor
    ' are identical.
    Dim CurrentDate As DateTime = DateTime.UtcNow

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a Package Limit.")

    ' IsNew is forced to True before saving because this engine's Save takes its insert branch
    ' only when that flag is set. Any exception, including the one raised when LimitRef is
    ' Nothing, is caught below and reported as a Generic Failure Result instead of propagating.
    Try
        'Instaniate the PackageLimit
        PackageLimitRef = New PackageLimit(LimitRef.Name, LimitRef.GetFriendlyName(False), LimitRef.Type, PackageId, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, LimitRef.OnlineServiceType.Code, True, LimitValue, Structures.VoidValue.VoidInteger64, UsageValue, Unlimited, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger64, CurrentDate, CurrentDate)
        'Set this object to be new
        PackageLimitRef.IsNew = True
        'Save the changes
        Data = PackageLimitRef.Save()

        ' The Result from Save is returned unchanged; the two outcomes differ only in what is
        ' logged.
        If (Data.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success) Then
            'Write to the debug logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Package Limit {0}.", PackageLimitRef.Key))
        Else
            'Write to the debug logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Package Limit {0}.", LimitRef.Name))
        End If 'Data.Status
    Catch Ex As Exception
        'Write the error to the logs
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a Package Limit.", Ex.Message))
        'Set the Response
        Data = New Result()
        ' A fresh Result is needed here because Data is still Nothing when the constructor or Save
        ' throws.
        Data.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ' The stack trace goes into AdvancedErrors, while the exception message was already
        ' written to the error log above.
        Data.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Package Limit: {0}.", Ex.StackTrace)
    End Try

    'Return the data
    Return Data
End Function
''' <summary>
''' Loads one package limit identified by name, package id, provider Guid, provider type code,
''' online service type code and parent plan template id. Only the first row read is mapped into
''' PackageLimitRef. When the procedure returns no rows the method still reports Success and leaves
''' PackageLimitRef as the caller passed it, so callers need to test the reference as well as the
''' status.
''' </summary>
Friend Shared Function GetLimit(ByVal LimitName As String, ByVal PackageId As Integer, _
                                ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Int32, _
                                ByVal OnlineServiceTypeCode As Int32, ByVal ParentPlanTemplateId As Integer, _
                                ByRef PackageLimitRef As PackageLimit) As Result
    'Define the default response
    Dim Data As New Result()
    ' Created before the Try so the Finally block can inspect its state even when Open fails.
    Dim SqlConn As New SqlClient.SqlConnection()
    ' Stays Nothing until the procedure call fills it; the Finally block disposes it only if it
    ' was set.
    Dim DataReader As IDataReader = Nothing

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", "Attempting to retrieve a Package Limit from the database.")

    ' The connection string is fetched outside the Try, so a failure here is not turned into a
    ' Result and reaches the caller directly.
    SqlConn.ConnectionString = Global.SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

    ' Only SqlException is handled. Other exceptions propagate to the caller after the Finally
    ' block has cleaned up, for example an InvalidCastException when a mapped column other than
    ' ProviderGuid holds DBNull.
    Try
        'Open the connection
        SqlConn.Open()

        'Write to the logs
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", String.Format("Executing stored procedure PackageLimitGet with parameters (@LimitName: {0}, @PackageId: {1}, @ProviderGuid: {2}, @ProviderTypeCode: {3}, @OnlineServiceTypeCode: {4}, @ParentPlanTemplateId: {5}).", LimitName, PackageId, ProviderGuid.ToString(), ProviderTypeCode, OnlineServiceTypeCode, ParentPlanTemplateId))
        ' The procedure returns an integer status and hands back the reader through its last ByRef
        ' argument; zero is the only value treated as success.
        Dim lintReturnValue As Integer = Helm4DB.PackageLimitGet(SqlConn, LimitName, PackageId, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ParentPlanTemplateId, DataReader)

        ' On a non-zero return no response is set, so the caller gets the Result exactly as
        ' constructed at the top. In the row mapping, a DBNull ProviderGuid becomes Guid.Empty and
        ' DataType is read as a byte and cast to DataTypeEnum. The creation and last-modified
        ' columns hold tick counts that are rebuilt as UTC DateTime values, while the
        ' next-notification column is passed on as raw ticks.
        If (lintReturnValue = 0) Then
            'Read the DataReader
            If (DataReader.Read()) Then
                'Create the PackageLimit
                PackageLimitRef = New PackageLimit(CStr(DataReader("LimitName")), CStr(DataReader("FriendlyName")), _
                    CType(CByte(DataReader("DataType")), Base.Enumerators.DataTypeEnum), CInt(DataReader("PackageId")), _
                    If(DataReader("ProviderGuid") Is DBNull.Value, Guid.Empty, DirectCast(DataReader("ProviderGuid"), Guid)), _
                    CInt(DataReader("ProviderTypeCode")), CInt(DataReader("OnlineServiceTypeCode")), _
                    CBool(DataReader("IsInstalled")), CLng(DataReader("Limit")), _
                    CLng(DataReader("ExtendedLimit")), CLng(DataReader("Usage")), _
                    CBool(DataReader("Unlimited")), CInt(DataReader("LastUsageNotificationPercent")), _
                    CLng(DataReader("NextUsageNotificationDate")), New DateTime(CLng(DataReader("CreationDate")), DateTimeKind.Utc), _
                    New DateTime(CLng(DataReader("LastModifiedDate")), DateTimeKind.Utc))
                'Close the DataReader
                DataReader.Close()
            End If 'DataReader.Read()

            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", "The stored procedure PackageLimitGet executed successfully.")
            Data.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitGet")
        End If 'lintReturnValue = 0
    Catch SqlExp As SqlClient.SqlException
        'Write to the logs
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", "The stored procedure PackageLimitGet failed with the following exceptions...")
        'Set the Response
        Data.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitGet")

        ' One SqlException can carry several server errors, so each is logged with its procedure
        ' name and number.
        For Each SqlErr As SqlClient.SqlError In SqlExp.Errors
            'Write the error to the logs
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))
        Next 'SqlErr 'SqlExp.Errors
        Data.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Package Limit: {0}", SqlExp.StackTrace)
    Finally
        'Ensure the DataReader is disposed
        If (DataReader IsNot Nothing) Then
            ' Disposing here also covers paths where the reader was never closed, such as a
            ' non-zero return, an empty read or an exception during mapping.
            DataReader.Dispose()
        End If 'DataReader Is Nothing

        'Ensure the connection is closed
        If (SqlConn.State = ConnectionState.Open) Then
            ' Close and Dispose run only when the connection actually reached the Open state.
            SqlConn.Close()
            SqlConn.Dispose()
        End If 'SqlConn.State = ConnectionState.Open
    End Try

    'Return the data
    Return Data
End Function
''' <summary>
''' Appends one PackageLimit per returned row to PackageLimitsRef, which must already be a
''' collection; items already in it are kept. An empty result set still reports Success with nothing
''' added. Rows are mapped exactly as in GetLimit.
''' </summary>
Friend Shared Function GetLimits(ByVal PackageId As Integer, ByVal PlanTemplateId As Integer, ByRef PackageLimitsRef As PackageLimitCollection) As Result
    'Define the default response
    Dim Data As New Result()
    ' As in GetLimit, created before the Try so the Finally block can check its state.
    Dim SqlConn As New SqlClient.SqlConnection()
    Dim DataReader As IDataReader = Nothing
    ' Reassigned for every row, so each Add receives a distinct object.
    Dim LimitRef As PackageLimit = Nothing

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "Attempting to retrieve Package Limits from the database.")

    ' Fetched outside the Try, so a failure here is not converted into a Failure Result.
    SqlConn.ConnectionString = Global.SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

    Try
        'Open the connection
        SqlConn.Open()

        'Write to the logs
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Executing stored procedure PackageLimitsGet with parameters (@PackageId: {0}, @PlanTemplateId: {1}).", PackageId, PlanTemplateId))
        ' Same contract as in GetLimit: the reader comes back through the last argument and only
        ' zero means success.
        Dim lintReturnValue As Integer = Helm4DB.PackageLimitsGet(SqlConn, PackageId, PlanTemplateId, DataReader)

        ' The collection is filled as the reader advances. If a later row fails to map, the rows
        ' added before it stay in PackageLimitsRef while the exception propagates.
        If (lintReturnValue = 0) Then
            'Read the DataReader
            While (DataReader.Read())
                'Create the PackageLimit
                LimitRef = New PackageLimit(CStr(DataReader("LimitName")), CStr(DataReader("FriendlyName")), _
                    CType(CByte(DataReader("DataType")), Base.Enumerators.DataTypeEnum), CInt(DataReader("PackageId")), _
                    If(DataReader("ProviderGuid") Is DBNull.Value, Guid.Empty, DirectCast(DataReader("ProviderGuid"), Guid)), _
                    CInt(DataReader("ProviderTypeCode")), CInt(DataReader("OnlineServiceTypeCode")), _
                    CBool(DataReader("IsInstalled")), CLng(DataReader("Limit")), _
                    CLng(DataReader("ExtendedLimit")), CLng(DataReader("Usage")), _
                    CBool(DataReader("Unlimited")), CInt(DataReader("LastUsageNotificationPercent")), _
                    CLng(DataReader("NextUsageNotificationDate")), New DateTime(CLng(DataReader("CreationDate")), DateTimeKind.Utc), _
                    New DateTime(CLng(DataReader("LastModifiedDate")), DateTimeKind.Utc))
                'Add the Limit to the collection
                PackageLimitsRef.Add(LimitRef)
            End While
            'Close the DataReader
            DataReader.Close()

            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "The stored procedure PackageLimitsGet executed successfully.")
            Data.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitsGet")
        End If 'lintReturnValue = 0
    Catch SqlExp As SqlClient.SqlException
        'Write to the logs
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "The stored procedure PackageLimitsGet failed with the following exceptions...")
        'Set the Response
        Data.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitsGet")

        For Each SqlErr As SqlClient.SqlError In SqlExp.Errors
            'Write the error to the logs
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))
        Next 'SqlErr 'SqlExp.Errors
        Data.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Package Limits: {0}", SqlExp.StackTrace)
    Finally
        'Ensure the DataReader is disposed
        If (DataReader IsNot Nothing) Then
            DataReader.Dispose()
        End If 'DataReader Is Nothing

        'Ensure the connection is closed
        If (SqlConn.State = ConnectionState.Open) Then
            SqlConn.Close()
            SqlConn.Dispose()
        End If 'SqlConn.State = ConnectionState.Open
    End Try

    'Return the data
    Return Data
End Function
''' <summary>
''' Persists a PackageLimit by choosing the procedure from its flags: IsNew runs PackageLimitAdd,
''' otherwise IsDirty runs PackageLimitUpdate. When neither flag is set, no connection is opened and
''' the unset Result created below is returned. Both flags are cleared only after a zero return, so
''' a failed call leaves the object as it was and a later Save retries the same branch.
''' </summary>
Friend Shared Function Save(ByRef PackageLimitRef As PackageLimit) As Result
    'Define the default response 
    Dim Data As New Result()
    ' One connection object serves whichever branch runs; on the no-change path it is never
    ' opened.
    Dim SqlConn As New SqlClient.SqlConnection()
    ' Collects the parameter values for the debug log only; nothing in it is sent to the database.
    Dim PropertiesString As New StringBuilder()

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Package Limit data to the database.")

    ' IsNew is tested first, so an object that is both new and dirty is inserted rather than
    ' updated.
    If (PackageLimitRef.IsNew) Then
        ' Each branch fetches its own connection string, so the no-change path does no lookup at
        ' all.
        SqlConn.ConnectionString = Global.SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        ' Only SqlException is turned into a Failure Result; the Finally block closes the
        ' connection either way.
        Try
            'Write to the logs
            PropertiesString.AppendFormat("(@LimitName: {0}, @PackageId: {1}, ", PackageLimitRef.Name, PackageLimitRef.PackageId)
            ' The log formats ProviderType itself, while the procedure call below passes
            ' ProviderType.Code.
            PropertiesString.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", PackageLimitRef.ProviderGuid.ToString(), PackageLimitRef.ProviderType)
            PropertiesString.AppendFormat("@Limit: {0}, @Usage: {1}, ", PackageLimitRef.LimitValue, PackageLimitRef.Usage)
            PropertiesString.AppendFormat("@ExtendedLimit: {0}, @Unlimited: {1}, ", PackageLimitRef.ExtendedValue, PackageLimitRef.IsUnlimited)
            ' The creation date is logged and stored as its tick count, matching how GetLimit
            ' reads it back.
            PropertiesString.AppendFormat("@CreationDate: {0})", PackageLimitRef.CreationDateUTC.Ticks)
            'Open the connection
            SqlConn.Open()

            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure PackageLimitAdd with parameters {0}.", PropertiesString.ToString()))
            Dim lintReturnValue As Integer, lintNewId As Integer
            ' Besides the identity fields, this passes the limit, extended limit, usage, unlimited
            ' flag, notification state and creation ticks. The last argument receives an output
            ' value from the procedure, and success is judged from the return value alone.
            lintReturnValue = Helm4DB.PackageLimitAdd(SqlConn, PackageLimitRef.Name, PackageLimitRef.PackageId, PackageLimitRef.ProviderGuid, PackageLimitRef.ProviderType.Code, PackageLimitRef.OnlineServiceType.Code, PackageLimitRef.LimitValue, PackageLimitRef.ExtendedValue, PackageLimitRef.Usage, PackageLimitRef.IsUnlimited, PackageLimitRef.LastUsageNotificationPercent, PackageLimitRef.NextUsageNotificationDateTicks, PackageLimitRef.CreationDateUTC.Ticks, lintNewId)

            If (lintReturnValue = 0) Then
                'Write to the logs
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PackageLimitAdd executed successfully.")
                Data.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitAdd")
                ' Carries the limit's Key back to the caller in the Result's string.
                Data.SetString(PackageLimitRef.Key)

                'Reset the Dirty flags
                PackageLimitRef.IsNew = False
                ' With both flags cleared, a repeated Save without further changes does nothing.
                PackageLimitRef.IsDirty = False
            End If 'lintReturnValue = 0
        Catch SqlExp As SqlClient.SqlException
            'Write to the logs
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PackageLimitAdd failed with the following exceptions...")
            'Set the Response
            Data.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitAdd")

            For Each SqlErr As SqlClient.SqlError In SqlExp.Errors
                'Write the error to the logs
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))
            Next 'SqlErr 'SqlExp.Errors
            Data.AdvancedErrors = String.Format("An exception occurred while attempting to add a Package: {0}", SqlExp.StackTrace)
        Finally
            'Ensure the connection is closed
            If (SqlConn.State = ConnectionState.Open) Then
                SqlConn.Close()
                SqlConn.Dispose()
            End If 'SqlConn.State = ConnectionState.Open
        End Try
    ElseIf (PackageLimitRef.IsDirty) Then
        ' Same pattern as the insert branch: the connection string is fetched only when an update
        ' is actually needed.
        SqlConn.ConnectionString = Global.SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            'Write to the logs
            PropertiesString.AppendFormat("(@LimitName: {0}, @PackageId: {1}, ", PackageLimitRef.Name, PackageLimitRef.PackageId)
            PropertiesString.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", PackageLimitRef.ProviderGuid.ToString(), PackageLimitRef.ProviderType)
            PropertiesString.AppendFormat("@Limit: {0}, @ExtendedLimit: {1}, ", PackageLimitRef.LimitValue, PackageLimitRef.ExtendedValue)
            PropertiesString.AppendFormat("@Usage: {0}, @Unlimited: {1}, ", PackageLimitRef.Usage, PackageLimitRef.IsUnlimited)
            ' Updates are stamped with LastModifiedDateUTC as currently held on the object; this
            ' method does not refresh that date itself.
            PropertiesString.AppendFormat("@LastModifiedDate: {0})", PackageLimitRef.LastModifiedDateUTC.Ticks)
            'Open the connection
            SqlConn.Open()

            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure PackageLimitUpdate with parameters {0}.", PropertiesString.ToString()))
            Dim lintReturnValue As Integer, lintRowsAffected As Integer

            ' The final argument receives a row count from the procedure, but success is decided
            ' by the return value only.
            lintReturnValue = Helm4DB.PackageLimitUpdate(SqlConn, PackageLimitRef.Name, PackageLimitRef.PackageId, PackageLimitRef.ProviderGuid, PackageLimitRef.ProviderType.Code, PackageLimitRef.OnlineServiceType.Code, PackageLimitRef.LimitValue, PackageLimitRef.ExtendedValue, PackageLimitRef.Usage, PackageLimitRef.IsUnlimited, PackageLimitRef.LastUsageNotificationPercent, PackageLimitRef.NextUsageNotificationDateTicks, PackageLimitRef.LastModifiedDateUTC.Ticks, lintRowsAffected)

            If (lintReturnValue = 0) Then
                'Write to the logs
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PackageLimitUpdate executed successfully.")
                Data.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitUpdate")
                Data.SetString(PackageLimitRef.Key)

                'Reset the Dirty flags
                PackageLimitRef.IsNew = False
                ' IsNew is cleared here as well, although this branch is reached only when it is
                ' already False.
                PackageLimitRef.IsDirty = False
            End If 'lintReturnValue = 0
        Catch SqlExp As SqlClient.SqlException
            'Write to the logs
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PackageLimitUpdate failed with the following exceptions...")
            'Set the Response
            Data.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitUpdate")

            For Each SqlErr As SqlClient.SqlError In SqlExp.Errors
                'Write the error to the logs
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))
            Next 'SqlErr 'SqlExp.Errors
            Data.AdvancedErrors = String.Format("An exception occurred while attempting to update a Package Limit: {0}", SqlExp.StackTrace)
        Finally
            'Ensure the connection is closed
            If (SqlConn.State = ConnectionState.Open) Then
                SqlConn.Close()
                SqlConn.Dispose()
            End If 'SqlConn.State = ConnectionState.Open
        End Try
    End If 'PackageLimitRef.IsNew 'PackageLimitRef.IsDirty

    'Return the data
    Return Data
End Function
''' <summary>
''' Removes the row matching the limit's name, package id, provider Guid, provider type code and
''' online service type code. The in-memory object's IsNew and IsDirty flags are left unchanged, and
''' on success its Key is returned in the Result.
''' </summary>
Friend Shared Function Delete(ByRef PackageLimitRef As PackageLimit) As Result
    'Define the default response 
    Dim Data As New Result()
    ' Created before the Try so the Finally block can check whether it was opened.
    Dim SqlConn As New SqlClient.SqlConnection()

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Package Limit from the database.")

    SqlConn.ConnectionString = Global.SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

    ' As in the other data methods, only SqlException becomes a Failure Result here.
    Try
        'Open the connection
        SqlConn.Open()

        'Write to the logs
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure PackageLimitDelete with parameters (@LimitName: {0}, @PackageId: {1}, @ProviderGuid: {2}, @ProviderTypeCode: {3}).", PackageLimitRef.Name, PackageLimitRef.PackageId, PackageLimitRef.ProviderGuid.ToString(), PackageLimitRef.ProviderType.Code))
        Dim lintReturnValue As Integer, lintRowsAffected As Integer

        ' The affected-row count is received but success depends on the return value alone, so
        ' Success does not by itself show that a row was removed.
        lintReturnValue = Helm4DB.PackageLimitDelete(SqlConn, PackageLimitRef.Name, PackageLimitRef.PackageId, PackageLimitRef.ProviderGuid, PackageLimitRef.ProviderType.Code, PackageLimitRef.OnlineServiceType.Code, lintRowsAffected)

        If (lintReturnValue = 0) Then
            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure PackageLimitDelete executed successfully.")
            Data.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitDelete")
            ' The Key of the deleted limit is returned as the Result's string.
            Data.SetString(PackageLimitRef.Key)
        End If 'lintReturnValue = 0
    Catch SqlExp As SqlClient.SqlException
        'Write to the logs
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure PackageLimitDelete failed with the following exceptions...")
        'Set the Response
        Data.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageLimitDelete")

        For Each SqlErr As SqlClient.SqlError In SqlExp.Errors
            'Write the error to the logs
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))
        Next 'SqlErr 'SqlExp.Errors
        Data.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Package Limit: {0}", SqlExp.StackTrace)
    Finally
        'Ensure the connection is closed
        If (SqlConn.State = ConnectionState.Open) Then
            SqlConn.Close()
            SqlConn.Dispose()
        End If 'SqlConn.State = ConnectionState.Open
    End Try

    'Return the data
    Return Data
End Function

''' <summary>
''' This method will check all accounts for usage limits that are over the notification level and will send the specified notification
''' </summary>
''' <returns>A 'Success' Result with no data if none were found or successfully sent, otherwise a 'Failure' Result with an error.
''' Or a 'Failure' Result </returns>
Public Shared Function ProcessOverUsageNotifications() As Result
    'Define the default response
    Dim Data As Result = Nothing
    'Define Administrator Account variable
    Dim lobjAdminAccount As Account = Nothing

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", "Processing Overusage Notifications for the Administrator Account")

    'Load the Administrator Account
    Data = AccountEngine.GetInstance.GetAccount(Structures.VoidValue.VoidInteger, lobjAdminAccount)

    ' The double negative reads as: continue only when the lookup reported Success and produced an
    ' account. Otherwise the lookup's own Result is returned unchanged. The lookup passes the void
    ' integer value as the account id, and the surrounding log messages call the result the
    ' Administrator Account.
    If (Not (Data.Status <> ResponseStatus.Success OrElse lobjAdminAccount Is Nothing)) Then
        'Process the Overusage triggers for this account
        Data = ProcessOverUsageNotifications(lobjAdminAccount)
    End If

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", "Completed Processing Overusage Notification for the Administrator Account")

    'Return the data
    Return Data
End Function
''' <summary>
''' This method will check an account for usage limits that are over the notification level
''' </summary>
''' <param name="AccountRef">The account to check for notifications to be sent</param>
''' <returns>A 'Success' Result with no data if the notification was found and successfully sent, otherwise a 'Failure' Result with error.</returns>
Public Shared Function ProcessOverUsageNotifications(ByRef AccountRef As Account) As Result
    'Define the default response
    Dim Data As New Result()
    ' Holds the Result of each customer's check in turn.
    Dim ChildData As Result = Nothing
    ' Starts True and flips to False on the first customer failure; later successes never set it
    ' back.
    Dim lblnWasQueued As Boolean = True

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Processing Overusage Notifications For Account {0}", AccountRef.Key))
    Try
        Dim objAccount As Account

        ' Only the accounts returned by Customers(True) are checked; AccountRef's own packages are
        ' not scanned in this overload. Each customer is paired with its own Parent, which
        ' supplies the notification templates in the three-argument overload.
        For Each objAccount In AccountRef.Customers(True)
            ' A failing customer does not stop the loop, so every remaining customer is still
            ' checked.
            ChildData = ProcessOverUsageNotifications(objAccount, objAccount.Parent)

            ' Only an outright Failure status counts; any other status from a customer is neither
            ' attached nor treated as failure.
            If (ChildData.Status = ResponseStatus.Failure) Then
                lblnWasQueued = False
                ' Attaching the child Result keeps each failing customer's detail under the
                ' combined response.
                Data.AppendChild(ChildData)
            End If 'ChildData.Status = ResponseStatus.Failure
        Next 'objAccount 'AccountRef.Customers(True)

        ' The combined status is Success only when no customer reported Failure, which includes an
        ' account with no customers at all.
        If (lblnWasQueued) Then
            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Successfully Processed Overusage Notifications for Account Id {0}.", AccountRef.AccountId))
            Data.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess", String.Format("accountname={0}", AccountRef.Name))
        Else
            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Failed to Process Overusage Notification for Account Id {0}.", AccountRef.AccountId))
            Data.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError", String.Format("accountname={0}", AccountRef.Name))
        End If
    Catch Ex As Exception
        'Write the error to the logs
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("The exception {0} occurred while attempting to process the Over Usage Notifications.", Ex.Message))
        'Set the response
        Data.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ' An exception from any customer ends the loop early, and the remaining customers are not
        ' checked.
        Data.AdvancedErrors = String.Format("The following exception occurred while attempting to process the Over Usage Notifications: {0}.", Ex.StackTrace)
    End Try

    'Return the data
    Return Data
End Function
''' <summary>
''' This method will check an account for usage limits that are over the notification level
''' </summary>
''' <param name="AccountRef">The account to check for notifications to be sent</param>
''' <param name="ParentAccountRef">The account's parent account (for access to Os and Provider).</param>
''' <returns>A 'Success' Result with no data if the notification was found and successfully sent, otherwise a 'Failure' Result with error.</returns>
Public Shared Function ProcessOverUsageNotifications(ByRef AccountRef As Account, ByRef ParentAccountRef As Account) As Result
    'Define the default response
    Dim Data As New Result()
    Dim SubResult As Result = Nothing
    ' The same alert and message collections are reused for every limit checked in this call; they
    ' are sent and saved after each successful queue.
    Dim alrtAlerts As New AlertCollection()
    Dim objAccountMessageCollection As New AccountMessageCollection()
    Dim cAUTemplates As ActionNotificationTemplateCollection = Nothing
    ' Percentage of Value consumed by Usage, recomputed for each limit before it is compared with
    ' templates.
    Dim decLimitPercentUsedByUsage As Decimal = 0
    ' Percentage of SharedValue consumed by SharedUsage, computed separately from the plain
    ' percentage.
    Dim decLimitPercentUsedBySharedUsage As Decimal = 0
    ' Receives each template's Percentage as it is parsed and is never reset between templates or
    ' limits.
    Dim lintNotificationPercent As Integer = 0
    ' Any failure below, whether an account save, a queue follow-up or the template lookup, sets
    ' it to False for the whole account.
    Dim lblnWasQueued As Boolean = True
    Dim objActionNotificationTemplates As New ActionNotificationTemplateCollection()

    'Write to the logs
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", _
        String.Format("Beginning check of Over Usage of System Limits For Account Id {0}.", AccountRef.AccountId))
    ' Any exception during the scan, including one thrown by IsLimitMatch for a malformed
    ' LimitType value, is caught below. It replaces the account's outcome with a Generic Failure.
    Try
        ' Templates are loaded for the parent account, not for AccountRef itself.
        SubResult = ActionNotificationTemplateEngine.GetInstance.GetActionNotificationTemplates(ParentAccountRef.AccountId, objActionNotificationTemplates)

        If SubResult.Status = ResponseStatus.Success Then

            ' Only templates for the OverUsage action take part in the scan.
            cAUTemplates = objActionNotificationTemplates.GetAction("OverUsage")

            ' An empty template set ends the check with Success without touching any limit.
            If (cAUTemplates.Count = 0) Then
                'There are no over usage notifications to process
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("There are no Overusage Notifications for Account Id {0}.", AccountRef.AccountId))
            Else
                'Run through every package
                For Each objPackage As Package In AccountRef.Packages
                    For Each objLimit As PackageLimit In objPackage.GetLimits()
                        ' Skips Usage-type limits, unlimited limits, and extended limits whose
                        ' ExtendedValue is -1; only the remaining limits are compared against
                        ' templates.
                        If (objLimit.Type <> DataTypeEnum.Usage) AndAlso
                            (objLimit.IsUnlimited = False AndAlso
                                Not (objLimit.IsExtended AndAlso objLimit.ExtendedValue = -1)) Then
                            'Has this limit been over used?
                            If (objLimit.Usage > 0 OrElse objLimit.SharedUsage > 0) Then
                                'Calculate the percent of the used limit based on the paln's limit value
                                If (objLimit.Value = 0) Then
                                    'Special case to avoid dividing by zero. If the limit is zero than capacity used is 100%
                                    decLimitPercentUsedByUsage = 100
                                Else
                                    ' Usage and Value are Long, so the / operator yields a Double
                                    ' before the conversion to Decimal. For example, Usage 45 and
                                    ' Value 50 give 45 / 50 * 100 = 90. A Value of 0 is taken as
                                    ' 100 regardless of usage.
                                    decLimitPercentUsedByUsage = Convert.ToDecimal(objLimit.Usage / objLimit.Value * 100)
                                End If

                                ' The shared percentage is computed on its own, so a SharedValue
                                ' of 0 counts as 100 even when only the plain Usage is non-zero.
                                If (objLimit.SharedValue = 0) Then
                                    'Special case to avoid dividing by zero. If the limit is zero than capacity used is 100%
                                    decLimitPercentUsedBySharedUsage = 100
                                Else
                                    ' Example: SharedUsage 30 against SharedValue 40 gives 30 / 40
                                    ' * 100 = 75.
                                    decLimitPercentUsedBySharedUsage = Convert.ToDecimal(objLimit.SharedUsage / objLimit.SharedValue * 100)
                                End If

                                If decLimitPercentUsedByUsage > 0 OrElse decLimitPercentUsedBySharedUsage > 0 Then
                                    ' Chosen plain-usage template for this limit; it stays Nothing
                                    ' when no enabled, matching template has been reached.
                                    Dim objUsageTemplate As ActionNotificationTemplate = Nothing
                                    ' Highest Percentage reached so far among plain-usage
                                    ' templates; 0 means none has been reached yet.
                                    Dim lintUsagePercent As Integer = 0
                                    ' Chosen shared-usage template, kept apart from the plain one
                                    ' so each is judged against its own percentage.
                                    Dim objSharedUsageTemplate As ActionNotificationTemplate = Nothing
                                    Dim lintSharedUsagePercent As Integer = 0

                                    ' Template order does not change the outcome: a template
                                    ' replaces the current pick only when its Percentage is
                                    ' strictly higher and has been reached. With templates at 80
                                    ' and 100, usage at 90 picks the 80 template, while usage at
                                    ' 120 picks the 100 template. Two reached templates with equal
                                    ' Percentage keep the first one met.
                                    For Each objANT As ActionNotificationTemplate In cAUTemplates
                                        ' Declared inside the loop so each template's property
                                        ' lookups start from Nothing.
                                        Dim objPropertyType As NotificationTemplateProperty = Nothing
                                        Dim objPropertyPercentage As NotificationTemplateProperty = Nothing

                                        ' Disabled templates are skipped before any of their
                                        ' properties are read.
                                        If objANT.IsEnabled Then
                                            ' The LimitType property must name this exact limit;
                                            ' IsLimitMatch compares name, provider Guid and both
                                            ' type codes. AndAlso prevents IsLimitMatch from
                                            ' running when the property is absent.
                                            If objANT.TemplateProperties.Contains("LimitType", objPropertyType) _
                                                AndAlso IsLimitMatch(objPropertyType.Value, objLimit) Then
                                                ' A template without a Percentage property, or with
                                                ' one that is not an integer, is ignored.
                                                If objANT.TemplateProperties.Contains("Percentage", objPropertyPercentage) _
                                                    AndAlso Int32.TryParse(objPropertyPercentage.Value, lintNotificationPercent) Then

                                                    Dim objPropertyShared As NotificationTemplateProperty = Nothing
                                                    Dim lblnShared As Boolean = False

                                                    ' A missing or unparsable Shared property leaves
                                                    ' lblnShared False, which puts the template in the
                                                    ' plain-usage bucket.
                                                    If objANT.TemplateProperties.Contains("Shared", objPropertyShared) Then
                                                        Boolean.TryParse(objPropertyShared.Value, lblnShared)
                                                    End If

                                                    If (lblnShared) Then
                                                        ' A shared template is judged only against the
                                                        ' shared percentage and only competes with other
                                                        ' shared templates.
                                                        If (lintSharedUsagePercent < lintNotificationPercent) AndAlso (decLimitPercentUsedBySharedUsage >= Convert.ToDecimal(lintNotificationPercent)) Then
                                                            'The notification percent has been reached
                                                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Limit (Shared) {0}: Usage {1}, Limit {2}, NotificationPercent {3}", objLimit.Name, objLimit.SharedUsage, objLimit.SharedValue, lintNotificationPercent))
                                                            'Increment the notification percentage
                                                            lintSharedUsagePercent = lintNotificationPercent
                                                            ' Once any shared template is picked, the ElseIf
                                                            ' further down skips the plain-usage pick for this
                                                            ' limit entirely.
                                                            objSharedUsageTemplate = objANT
                                                        End If
                                                    Else
                                                        ' A plain template is judged only against the plain
                                                        ' usage percentage.
                                                        If (lintUsagePercent < lintNotificationPercent) AndAlso (decLimitPercentUsedByUsage >= Convert.ToDecimal(lintNotificationPercent)) Then
                                                            'The notification percent has been reached
                                                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Limit {0}: Usage {1}, Limit {2}, NotificationPercent {3}", objLimit.Name, objLimit.Usage, objLimit.Value, lintNotificationPercent))
                                                            'Increment the notification percentage
                                                            lintUsagePercent = lintNotificationPercent
                                                            objUsageTemplate = objANT
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next 'objANT 'cAUTemplates

                                    'If a percent has been reached, then send a notification
                                    If (objSharedUsageTemplate IsNot Nothing) Then
                                        'If the account is active and the action notification template is set to disable the account, suspend the account before sending the message
                                        'Check to see if the account is active (status 1)
                                        If AccountRef.Status = AccountStatusEnum.Active Then
                                            ' The account is suspended only if it is Active and
                                            ' the chosen template's DisableAccount property parses
                                            ' as True.
                                            Dim objPropertyDisable As NotificationTemplateProperty = Nothing
                                            Dim lblnDisabled As Boolean = False

                                            ' Suspension happens before the due and suppression
                                            ' checks. It therefore takes effect even when the
                                            ' notification itself is suppressed or not yet due.
                                            If objSharedUsageTemplate.TemplateProperties.Contains("DisableAccount", objPropertyDisable) AndAlso Boolean.TryParse(objPropertyDisable.Value, lblnDisabled) Then
                                                If lblnDisabled Then
                                                    AccountRef.SetStatus(AccountStatusEnum.Suspended, False)
                                                    SubResult = AccountRef.Save()
                                                    ' A failed account save is recorded and marks the
                                                    ' account failed, but the notification for this
                                                    ' limit is still attempted.
                                                    If (SubResult.Status <> ResponseStatus.Success) Then
                                                        Data.AppendChild(SubResult)
                                                        lblnWasQueued = False
                                                    End If
                                                End If 'lblnDisabled
                                            End If
                                        End If

                                        ' A notification is due when the reached percentage is
                                        ' higher than the last one notified, or when the stored
                                        ' next-notification time has passed. For example, if the
                                        ' last notice was at 80 and 100 is now reached, it is sent
                                        ' at once. If the level is still 80, it waits until the
                                        ' repeat date.
                                        If (objLimit.LastUsageNotificationPercent < lintSharedUsagePercent OrElse objLimit.NextUsageNotificationDateTicks <= DateTime.UtcNow.Ticks) Then
                                            'Check the Account Properties for whether we're suppressing this notification
                                            Dim ownerLimitName As String = "LIMIT|" & objLimit.Name & "|" & objLimit.ProviderGuid.ToString & "|" & objLimit.ProviderType.Code & "|" & objLimit.OnlineServiceType.Code
                                            ' Suppression is looked up per limit through an
                                            ' account property whose name has the form
                                            ' LIMIT|name|providerGuid|providerTypeCode|onlineServiceTypeCode.
                                            Dim ownerLimitProperty As AccountProperty = AccountRef.GetProperty(ownerLimitName)
                                            Dim blnSuppress As Boolean = False

                                            If Not (ownerLimitProperty Is Nothing) Then
                                                ' An unparsable property value leaves blnSuppress
                                                ' False, so the notification goes ahead.
                                                Boolean.TryParse(ownerLimitProperty.Value, blnSuppress)
                                            End If

                                            If (Not blnSuppress) Then

                                                Dim objProperty As NotificationTemplateProperty = Nothing
                                                ' Seven days is the interval used when the template
                                                ' has no RepeatDays property.
                                                Dim lintRepeateDays As Integer = 7

                                                If (objSharedUsageTemplate.TemplateProperties.Contains("RepeatDays", objProperty)) Then
                                                    ' A value that fails to parse becomes 0 through
                                                    ' TryParse, which falls into the 999-year branch
                                                    ' below.
                                                    Int32.TryParse(objProperty.Value, lintRepeateDays)
                                                End If

                                                ' RepeatDays 3 sets the next notification three days
                                                ' from now. Zero or a negative value pushes it 999
                                                ' years ahead, so only a higher percentage can
                                                ' trigger another notice.
                                                If (lintRepeateDays > 0) Then
                                                    objLimit.NextUsageNotificationDateUTC = DateTime.UtcNow.AddDays(CDbl(lintRepeateDays))
                                                Else
                                                    objLimit.NextUsageNotificationDateUTC = DateTime.UtcNow.AddYears(999)
                                                End If 'lintRepeateDays > 0

                                                ' These limit fields change before queueing but
                                                ' reach the database only through the limit's Save
                                                ' after a successful queue. A failed queue leaves
                                                ' them changed in memory and unsaved.
                                                objLimit.LastUsageNotificationPercent = lintSharedUsagePercent

                                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Send Notification (shared) {0} For Limit {1}, Percent Used {2}, Shared Used {3}", objLimit.FriendlyName, lintNotificationPercent, decLimitPercentUsedByUsage, decLimitPercentUsedBySharedUsage))

                                                'Send the notification
                                                SubResult = objSharedUsageTemplate.QueueNotification(objLimit, ParentAccountRef, AccountRef, ParentAccountRef, alrtAlerts, objAccountMessageCollection)

                                                ' A queue failure is only logged; it does not clear
                                                ' lblnWasQueued or attach to Data, so the account
                                                ' can still report Success.
                                                If (SubResult.Status = ResponseStatus.Success) Then
                                                    ' Sending alerts, saving account messages and saving
                                                    ' the limit run in that order, and each Result is
                                                    ' attached as a child of the queue Result.
                                                    SubResult.AppendChild(alrtAlerts.Send())
                                                    SubResult.AppendChild(objAccountMessageCollection.Save())
                                                    SubResult.AppendChild(objLimit.Save())

                                                    ' Only when AllStatus reports Failure is the
                                                    ' combined Result attached and the account marked as
                                                    ' failed.
                                                    If (SubResult.AllStatus = ResponseStatus.Failure) Then
                                                        'Add the Result
                                                        Data.AppendChild(SubResult)
                                                        lblnWasQueued = False
                                                    End If 'SubResult.AllStatus = ResponseStatus.Failure
                                                Else
                                                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Failed to queue overusage notification. Error: {0}", SubResult.StatusDescription))
                                                End If 'SubResult.Status = ResponseStatus.Success

                                            End If 'blnSuppress 'AccountRef.GetProperty"...
                                        End If   'objLimit.LastUsageNotificationPercent < lintSharedUsagePercent
                                    ElseIf (objUsageTemplate IsNot Nothing) Then
                                        'If the account is active and the action notification template is set to disable the account, suspend the account before sending the message
                                        'Check to see if the account is active (status 1)
                                        If AccountRef.Status = AccountStatusEnum.Active Then
                                            Dim objPropertyDisable As NotificationTemplateProperty = Nothing
                                            Dim lblnDisabled As Boolean = False

                                            ' Same suspension rule as the shared branch, read from
                                            ' the plain-usage template's DisableAccount property.
                                            If objUsageTemplate.TemplateProperties.Contains("DisableAccount", objPropertyDisable) AndAlso Boolean.TryParse(objPropertyDisable.Value, lblnDisabled) Then
                                                If lblnDisabled Then
                                                    AccountRef.SetStatus(AccountStatusEnum.Suspended, False)
                                                    SubResult = AccountRef.Save()
                                                    ' As in the shared branch, a failed save is recorded
                                                    ' and the notification is still attempted.
                                                    If (SubResult.Status <> ResponseStatus.Success) Then
                                                        Data.AppendChild(SubResult)
                                                        lblnWasQueued = False
                                                    End If
                                                End If 'lblnDisabled
                                            End If
                                        End If

                                        ' Same due test as the shared branch, compared against the
                                        ' plain-usage percentage instead.
                                        If (objLimit.LastUsageNotificationPercent < lintUsagePercent OrElse objLimit.NextUsageNotificationDateTicks <= DateTime.UtcNow.Ticks) Then
                                            'Check the Account Properties for whether we're suppressing this notification
                                            Dim ownerLimitName As String = "LIMIT|" & objLimit.Name & "|" & objLimit.ProviderGuid.ToString & "|" & objLimit.ProviderType.Code & "|" & objLimit.OnlineServiceType.Code
                                            ' Uses the same per-limit suppression key as the
                                            ' shared branch, so one account property silences both
                                            ' kinds of notice for this limit.
                                            Dim ownerLimitProperty As AccountProperty = AccountRef.GetProperty(ownerLimitName)
                                            Dim blnSuppress As Boolean = False

                                            If Not (ownerLimitProperty Is Nothing) Then
                                                Boolean.TryParse(ownerLimitProperty.Value, blnSuppress)
                                            End If

                                            If (Not blnSuppress) Then

                                                Dim objProperty As NotificationTemplateProperty = Nothing
                                                Dim lintRepeateDays As Integer = 7

                                                If (objUsageTemplate.TemplateProperties.Contains("RepeatDays", objProperty)) Then
                                                    ' As above, a value that fails to parse becomes 0
                                                    ' and falls into the 999-year branch.
                                                    Int32.TryParse(objProperty.Value, lintRepeateDays)
                                                End If

                                                If (lintRepeateDays > 0) Then
                                                    objLimit.NextUsageNotificationDateUTC = DateTime.UtcNow.AddDays(CDbl(lintRepeateDays))
                                                Else
                                                    objLimit.NextUsageNotificationDateUTC = DateTime.UtcNow.AddYears(999)
                                                End If 'lintRepeateDays > 0

                                                ' Recording the plain percentage here means a later
                                                ' run only repeats this notice after the repeat
                                                ' date, unless a higher template is reached.
                                                objLimit.LastUsageNotificationPercent = lintUsagePercent

                                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Send Notification {0} For Limit {1}, Percent Used {2}, Shared Used {3}", objLimit.FriendlyName, lintNotificationPercent, decLimitPercentUsedByUsage, decLimitPercentUsedBySharedUsage))

                                                'Send the notification
                                                SubResult = objUsageTemplate.QueueNotification(objLimit, ParentAccountRef, AccountRef, ParentAccountRef, alrtAlerts, objAccountMessageCollection)

                                                ' As in the shared branch, a queue failure is logged
                                                ' without affecting the account's overall status.
                                                If (SubResult.Status = ResponseStatus.Success) Then
                                                    SubResult.AppendChild(alrtAlerts.Send())
                                                    SubResult.AppendChild(objAccountMessageCollection.Save())
                                                    SubResult.AppendChild(objLimit.Save())

                                                    ' The combined Result is attached only when
                                                    ' AllStatus reports Failure.
                                                    If (SubResult.AllStatus = ResponseStatus.Failure) Then
                                                        'Add the Result
                                                        Data.AppendChild(SubResult)
                                                        lblnWasQueued = False
                                                    End If 'SubResult.AllStatus = ResponseStatus.Failure
                                                Else
                                                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Failed to queue overusage notification. Error: {0}", SubResult.StatusDescription))
                                                End If 'SubResult.Status = ResponseStatus.Success

                                            End If 'blnSuppress 'AccountRef.GetProperty"...
                                        End If   'objLimit.LastUsageNotificationPercent < lintUsagePercent
                                    End If 'objSharedUsageTemplate 'objUsageTemplate
                                End If   'decLimitPercentUsedByUsage > 0 OrElse decLimitPercentUsedBySharedUsage > 0
                            End If 'objLimit.Usage > 0 OrElse objLimit.SharedUsage > 0
                        End If 'objLimit.Type <> DataTypeEnum.Usage...
                    Next 'objLimit 'objPackage.GetLimits()
                Next 'objPackage 'AccountRef.Packages
            End If 'cAUTemplates.Count = 0
        Else
            ' A failed template lookup marks the account as failed and attaches the lookup's
            ' Result.
            lblnWasQueued = False
            Data.AppendChild(SubResult)
        End If


        ' The final status reflects lblnWasQueued alone; limits that were skipped, suppressed or
        ' not due do not count against it.
        If (lblnWasQueued) Then
            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Successfully processed Over Usage Notifications for Account Id {0}.", AccountRef.AccountId))
            Data.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess", String.Format("accountname={0}", AccountRef.Name))
        Else
            'Write to the logs
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("Failed to process Over Usage Notifications for Account Id {0}.", AccountRef.AccountId))
            Data.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError", String.Format("accountname={0}", AccountRef.Name))
        End If
    Catch Ex As Exception
        'Write the error to the logs
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ProcessOverUsageNotifications", String.Format("The exception {0} occurred while attempting to process the Over Usage Notifications.", Ex.Message))
        'Set the response
        Data.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ' As in the other overloads, the stack trace goes to AdvancedErrors while the message is
        ' logged.
        Data.AdvancedErrors = String.Format("The following exception occurred while attempting to process the Over Usage Notifications: {0}.", Ex.StackTrace)
    End Try

    'Return the data
    Return Data
End Function

''' <summary>
''' Parses a LimitType value of the form
''' prefix|LimitName|ProviderGuid|ProviderTypeCode|OnlineServiceTypeCode. Returns True only when all
''' four trailing parts match the limit; the leading part is not checked.
''' </summary>
Private Shared Function IsLimitMatch(ByVal Notification As String, ByRef LimitRef As PackageLimit) As Boolean
    Dim lblnIsMatch As Boolean = False
    ' RemoveEmptyEntries drops empty segments, so an empty field shifts every later part down one
    ' index.
    Dim lstrProperty As String() = Notification.Split("|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

    ' parse our name and values they should be as follows
    ' (0)NewLimit|(1)LimitName|(2)ProviderGuid|(3)ProviderTypeCode|(4)OnlineServiceTypeCode
    If (String.Compare(lstrProperty(1), LimitRef.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
        ' A value with fewer than five parts, a malformed Guid or a non-numeric code throws here,
        ' in the name comparison above or in the Parse calls below. The exception is not caught in
        ' this method.
        Dim objGuid As New Guid(lstrProperty(2))
        ' Guids compare by value, so a Guid.Empty provider on the limit matches only an all-zero
        ' Guid in the property.
        If (objGuid.CompareTo(LimitRef.ProviderGuid) = 0) Then
            If (Int32.Parse(lstrProperty(3)) = LimitRef.ProviderType.Code) Then
                ' Each check runs only after the previous one passed, so the first mismatch leaves
                ' the result False.
                If (Int32.Parse(lstrProperty(4)) = LimitRef.OnlineServiceType.Code) Then
                    lblnIsMatch = True
                End If
            End If
        End If
    End If

    Return lblnIsMatch
End Function

#End Region

End Class
