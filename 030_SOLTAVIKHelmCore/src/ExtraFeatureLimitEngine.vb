' Provides create, read, save and delete operations for Extra Feature Limits, each as a shared
' function that returns a Result and turns database errors into failure responses instead of
' throwing them. The read functions open a SQL connection from the shared connection string and
' call a Helm4DB stored-procedure wrapper. They then rebuild ExtraFeatureLimit objects from reader
' columns, turning stored tick counts back into UTC dates. Save picks the add or the update
' procedure from the object's IsNew and IsDirty flags, and clears both flags after a successful
' call. Create builds a new limit from an existing Limit, marks it new and hands it to the
' object's own Save.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core.Data

''' <summary>
''' Holds no state of its own; every function is Shared and works only on the objects and
''' connections passed in or created within the call.
''' </summary>
Friend NotInheritable Class ExtraFeatureLimitEngine

    'Set the Class Name for Use by this Class
    Const CLASS_NAME As String = "ExtraFeatureLimitEngine"

    ''' <summary>
    ''' A shared constructor runs once, before the class is first used, so this debug entry appears
    ''' once per application domain rather than once per call, despite the "Constructor" label.
    ''' </summary>
    Shared Sub New()
        Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Builds a new Extra Feature Limit and persists it. Name, provider and type data are copied
    ''' from LimitRef, while the feature id, unlimited flag and quantity come from the arguments.
    ''' The built object is returned through ExtraFeatureLimitRef even when saving fails. Any
    ''' exception, including one from a Nothing LimitRef, is caught and turned into a failure
    ''' Result.
    ''' </summary>
    Friend Shared Function Create( _
                                ByVal ExtraFeatureId As Int32, _
                                ByVal IsUnlimited As Boolean, _
                                ByVal Quantity As Long, _
                                ByRef LimitRef As Limit, _
                                ByRef ExtraFeatureLimitRef As ExtraFeatureLimit _
                              ) As SOLTAVIK.Helm.Response.Result

        ' Filled by Save on the normal path or by the catch block; no default response is set
        ' here.
        Dim objResult As SOLTAVIK.Helm.Response.Result = Nothing
        ' Captured once so that the creation and last-modified dates of the new limit are the same
        ' instant, holding the same tick count when saved.
        Dim CreationDateUTC As DateTime = DateTime.UtcNow

        Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Create", "Attempting to create an Extra Feature Limit.")

        ' Everything from construction to saving sits in one Try. A failure at any step, including
        ' reading LimitRef's members or calling GetFriendlyName, yields the generic failure result
        ' below.
        Try
            'Create an Extra Feature Limit Object
            ExtraFeatureLimitRef = New ExtraFeatureLimit( _
                                                          LimitRef.Name, _
                                                          ExtraFeatureId, _
                                                          LimitRef.ProviderGuid, _
                                                          LimitRef.ProviderType.Code, _
                                                          LimitRef.OnlineServiceType.Code, _
                                                          True, _
                                                          LimitRef.GetFriendlyName(Nothing), _
                                                          LimitRef.Type, _
                                                          IsUnlimited, _
                                                          Quantity, _
                                                          CreationDateUTC, _
                                                          CreationDateUTC _
                                                        )
            ' Marks the object as not yet stored. The engine's Save below branches on this flag
            ' and runs the add procedure for new objects; an object that is neither new nor dirty
            ' is not written at all.
            ExtraFeatureLimitRef.IsNew = True

            'Save the Extra Feature Limit Object
            objResult = ExtraFeatureLimitRef.Save()

            ' A non-success status from Save is only logged here; the Result is returned
            ' unchanged, so the caller sees Save's own codes.
            If objResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then

                Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Create", String.Format("Successfully created Extra Feature Limit {0}).", ExtraFeatureLimitRef.Key))

            Else

                ' Logs the identifying fields of the limit that failed to save, with the provider
                ' GUID upper-cased as in the other log lines of this class.
                Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Create", _
                            String.Format( _
                                            "Failed to create Extra Feature Limit (Name: {0}, ExtraFeatureId: {1}, ProviderGuid: {2}, ProviderTypeCode: {3}, OnlineServiceTypeCode: {4}).", _
                                            LimitRef.Name, _
                                            ExtraFeatureId, _
                                            LimitRef.ProviderGuid.ToString.ToUpper, _
                                            LimitRef.ProviderType.Code, _
                                            LimitRef.OnlineServiceType.Code _
                                         ) _
                        )

            End If

        Catch ex As Exception
            ' Catches every exception type, unlike the data functions below, which catch only
            ' SqlException.
            Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create an Extra Feature Limit.", ex.Message))
            ' A fresh Result is built because any Result already returned by Save is discarded
            ' once an exception has been caught.
            objResult = New SOLTAVIK.Helm.Response.Result
            ' Code 1 with this identifier marks an unexpected exception in this class; successes
            ' use 2 and SQL failures use 3 with the same identifier.
            objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic)
            ' The stack trace, not the message, goes into AdvancedErrors; the message appears only
            ' in the log entry above.
            objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Extra Feature Limit: {0}.", ex.StackTrace)

        End Try

        Return objResult

    End Function

    ''' <summary>
    ''' This function retrieves a single Limit for a specified Extra Feature.
    ''' </summary>
    ''' <param name="LimitName">The name of the Limit.</param>
    ''' <param name="ExtraFeatureId">The identifier of the Extra Feature associated with the Limit.</param>
    ''' <param name="ProviderGuid">The global identifier of the Provider that provides the Extra Feature.</param>
    ''' <param name="ProviderTypeCode">The type of Provider.</param>
    ''' <param name="OnlineServiceTypeCode">The type of Online Service.</param>
    ''' <param name="ParentPlanTemplateId">The identifier of the Plan Template whose configuration is being retrieved.</param>
    ''' <param name="ExtraFeatureLimitRef">This object contains info of specified Limit.</param>
    ''' <returns>This object contains the result of the operation.</returns>
    Friend Shared Function GetLimit( _
                                ByVal LimitName As String, _
                                ByVal ExtraFeatureId As Integer, _
                                ByVal ProviderGuid As System.Guid, _
                                ByVal ProviderTypeCode As Integer, _
                                ByVal OnlineServiceTypeCode As Integer, _
                                ByVal ParentPlanTemplateId As Integer, _
                                ByRef ExtraFeatureLimitRef As ExtraFeatureLimit _
                             ) As SOLTAVIK.Helm.Response.Result

        ' Status returned by the Helm4DB wrapper; only a value equal to Ids.SUCCESS leads to a
        ' response being set.
        Dim Id As Integer
        ' Starts with no response set, so if the wrapper returns any other status without
        ' throwing, the caller gets this unset Result back.
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        ' Created before the Try so that the Finally block can always inspect its state.
        Dim SqlConnectionObj As New SqlClient.SqlConnection
        ' Filled by the Helm4DB call. It stays Nothing if that call fails before producing a
        ' reader, which the Finally block checks for.
        Dim drLimit As IDataReader = Nothing

        Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimit", "Attempting to retrieve an Extra Feature Limit from the database.")

        'Get the connection string and open a connection to the data store
        SqlConnectionObj.ConnectionString = HelmData.GetInstance.GetConnStr

        'Try pulling the data from the data store
        Try
            ' Only SqlException is caught below. Other exceptions, from opening the connection or
            ' from the column conversions, propagate to the caller after the Finally block has
            ' run.
            SqlConnectionObj.Open()
            Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimit", String.Format("Executing stored procedure ExtraFeatureLimitGet with parameters (@LimitName: {0}, @ExtraFeatureId: {1}, @ProviderGuid: {2}, @ProviderTypeCode: {3}, @OnlineServiceTypeCode: {4}, @ParentPlanTemplateId: {5}).", LimitName, ExtraFeatureId, ProviderGuid.ToString.ToUpper, ProviderTypeCode, OnlineServiceTypeCode, ParentPlanTemplateId))
            ' Passes all six lookup values and receives the reader through drLimit; the return
            ' value is treated as a status and compared with Ids.SUCCESS.
            Id = Helm4DB.ExtraFeatureLimitGet(SqlConnectionObj, LimitName, ExtraFeatureId, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ParentPlanTemplateId, drLimit)

            ' Any other status skips both the read and SetResponse, and no exception is raised for
            ' it.
            If Id = SOLTAVIK.Helm.Ids.SUCCESS Then
                ' Only the first row is read. If no row comes back, ExtraFeatureLimitRef keeps
                ' whatever the caller passed in and the result is still Success, so callers must
                ' check the reference as well as the status. Dates are stored as tick counts and
                ' rebuilt as UTC; for example, 864000000000 ticks is one day of 100-nanosecond
                ' units and becomes midnight on 2 January of year 1.
                If drLimit.Read Then
                    'Create an Extra Feature Limit object
                    ExtraFeatureLimitRef = New ExtraFeatureLimit( _
                                                                    CStr(drLimit("LimitName")), _
                                                                    CInt(drLimit("ExtraFeatureId")), _
                                                                    DirectCast(drLimit("ProviderGuid"), System.Guid), _
                                                                    CInt(drLimit("ProviderTypeCode")), _
                                                                    CInt(drLimit("OnlineServiceTypeCode")), _
                                                                    CBool(drLimit("IsInstalled")), _
                                                                    CStr(drLimit("FriendlyName")), _
                                                                    CType(CByte(drLimit("DataType")), DataTypeEnum), _
                                                                    CBool(drLimit("IsUnlimited")), _
                                                                    CLng(drLimit("Quantity")), _
                                                                    New Date(CLng(drLimit("CreationDate")), DateTimeKind.Utc), _
                                                                    New Date(CLng(drLimit("LastModifiedDate")), DateTimeKind.Utc) _
                                                                  )
                    ' Closed here only when a row was read; the Finally block disposes the reader
                    ' in every case.
                    drLimit.Close()
                End If
                Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimit", "The stored procedure ExtraFeatureLimitGet executed successfully.")
                ' Code 2 signals success, and the detail string carries the procedure name.
                objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitGet")
            End If

        Catch ex As SqlException
            'Set the result object
            Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimit", "The stored procedure ExtraFeatureLimitGet failed with the following exceptions...")
            ' Code 3 signals a SQL failure, with the failing procedure named in the detail.
            objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitGet")

            ' A SqlException can carry several errors; each one is logged separately with its
            ' procedure and error number.
            For Each SqlError As SqlClient.SqlError In ex.Errors
                Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next SqlError

            objResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Extra Feature Limit: {0}", ex.StackTrace)

        Finally
            ' Runs whether the read succeeded, threw an exception, or never produced a reader.
            If drLimit IsNot Nothing Then drLimit.Dispose()
            ' Close and Dispose are skipped when the connection never reached the Open state.
            If SqlConnectionObj.State = ConnectionState.Open Then
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If
        End Try

        ' Returns Success, a SQL failure, or the unset Result when the wrapper reports a
        ' non-success status.
        Return objResult

    End Function

    ''' <summary>
    ''' This function retrieves all Limits for a specified Extra Feature.
    ''' </summary>
    ''' <param name="ExtraFeatureId">The identifier of the Extra Feature associated with the Limit.</param>
    ''' <param name="ParentPlanTemplateId">The identifier of the Plan Template whose configuration is being retrieved.</param>
    ''' <param name="ExtraFeatureLimitsRef">The collection to which the retrieved Limits are added.</param>
    ''' <returns>This object contains the result of the operation.</returns>
    Friend Shared Function GetLimits( _
                                ByVal ExtraFeatureId As Integer, _
                                ByVal ParentPlanTemplateId As Integer, _
                                ByRef ExtraFeatureLimitsRef As ExtraFeatureLimitCollection _
                             ) As SOLTAVIK.Helm.Response.Result

        Dim Id As Integer
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim SqlConnectionObj As New SqlClient.SqlConnection
        ' Assigned by the Helm4DB call and disposed in the Finally block.
        Dim drLimits As IDataReader = Nothing
        ' Reused for each row; each new object is added to the collection before the next one is
        ' built.
        Dim objLimit As ExtraFeatureLimit = Nothing

        Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimits", "Attempting to retrieve Extra Feature Limits from the database.")

        'Get the connection string and open a connection to the data store
        SqlConnectionObj.ConnectionString = HelmData.GetInstance.GetConnStr

        'Try pulling the data from the data store
        Try
            SqlConnectionObj.Open()
            Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimits", String.Format("Executing stored procedure ExtraFeatureLimitsGet with parameters (@ExtraFeatureId: {0}, @ParentPlanTemplateId: {1}).", ExtraFeatureId, ParentPlanTemplateId))
            ' The status is checked against Ids.SUCCESS before the reader is touched, so a
            ' non-success status leaves the collection untouched and the Result unset.
            Id = Helm4DB.ExtraFeatureLimitsGet(SqlConnectionObj, ExtraFeatureId, ParentPlanTemplateId, drLimits)

            If Id = SOLTAVIK.Helm.Ids.SUCCESS Then
                ' Each row becomes one ExtraFeatureLimit appended to the caller's collection. The
                ' collection is not cleared first, so repeated calls accumulate items, and a
                ' Nothing collection raises an exception that is not caught here. Columns are cast
                ' directly, so a DBNull in any of them raises an InvalidCastException that also
                ' escapes this function. DataType is read as a byte and then cast to DataTypeEnum.
                While drLimits.Read
                    'Create an Extra Feature Limit object
                    objLimit = New ExtraFeatureLimit( _
                                                        CStr(drLimits("LimitName")), _
                                                        CInt(drLimits("ExtraFeatureId")), _
                                                        DirectCast(drLimits("ProviderGuid"), System.Guid), _
                                                        CInt(drLimits("ProviderTypeCode")), _
                                                        CInt(drLimits("OnlineServiceTypeCode")), _
                                                        CBool(drLimits("IsInstalled")), _
                                                        CStr(drLimits("FriendlyName")), _
                                                        CType(CByte(drLimits("DataType")), DataTypeEnum), _
                                                        CBool(drLimits("IsUnlimited")), _
                                                        CLng(drLimits("Quantity")), _
                                                        New Date(CLng(drLimits("CreationDate")), DateTimeKind.Utc), _
                                                        New Date(CLng(drLimits("LastModifiedDate")), DateTimeKind.Utc) _
                                                     )

                    'Place the object into the collection object
                    ExtraFeatureLimitsRef.Add(objLimit)
                End While
                ' An empty result set still reaches this line, leaving the collection unchanged
                ' and reporting Success.
                drLimits.Close()
                Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimits", "The stored procedure ExtraFeatureLimitsGet executed successfully.")
                ' Success is reported only after the whole reader has been consumed. A conversion
                ' failure part way through therefore leaves the earlier rows in the collection and
                ' no response set.
                objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitsGet")
            End If

        Catch ex As SqlException
            'Set the result object
            Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimits", "The stored procedure ExtraFeatureLimitsGet failed with the following exceptions...")
            objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitsGet")

            For Each SqlError As SqlClient.SqlError In ex.Errors
                Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "GetLimits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next SqlError

            ' Unlike the single-limit read, the extra feature id is included, so the failing
            ' lookup can be identified from AdvancedErrors alone.
            objResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Extra Feature Limits for Extra Feature Id {0}: {1}", ExtraFeatureId, ex.StackTrace)

        Finally
            If drLimits IsNot Nothing Then drLimits.Dispose()
            If SqlConnectionObj.State = ConnectionState.Open Then
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If
        End Try

        Return objResult

    End Function

    ''' <summary>
    ''' Writes the limit with the add procedure when IsNew is set, or with the update procedure when
    ''' only IsDirty is set. When neither flag is set, nothing is written and an unset Result is
    ''' returned. Both flags are cleared only after the procedure reports success, so a failed write
    ''' leaves the object marked for another attempt.
    ''' </summary>
    Friend Shared Function Save(ByRef ExtraFeatureLimitRef As ExtraFeatureLimit) As SOLTAVIK.Helm.Response.Result

        Dim Id As Integer
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim SqlConnectionObj As New System.Data.SqlClient.SqlConnection
        ' Holds a readable copy of the parameters for the debug log only; the procedure receives
        ' the values directly, not this text.
        Dim sbParameters As New StringBuilder

        Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", "Attempting to save Extra Feature Limit data to the database.")

        ' IsNew takes precedence, so an object that is both new and dirty is added, not updated.
        If ExtraFeatureLimitRef.IsNew Then

            'Get the connection string and open a connection to the data store
            SqlConnectionObj.ConnectionString = HelmData.GetInstance.GetConnStr

            'Try adding the Limit to the data store
            Try
                'Build the string w/ parameters that will be passed to Add Stored Procedure
                sbParameters.AppendFormat("(@LimitName: {0}, @ExtraFeatureId: {1}, ", ExtraFeatureLimitRef.Name, ExtraFeatureLimitRef.ExtraFeatureId)
                sbParameters.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", ExtraFeatureLimitRef.ProviderGuid.ToString.ToUpper, ExtraFeatureLimitRef.ProviderType.Code)
                sbParameters.AppendFormat("@IsUnlimited: {0}, @Quantity: {1}, ", ExtraFeatureLimitRef.IsUnlimited, ExtraFeatureLimitRef.Quantity)
                ' The creation date is sent and logged as its Ticks count, the same form that
                ' GetLimit and GetLimits convert back with New Date(ticks, DateTimeKind.Utc).
                sbParameters.AppendFormat("@CreationDate: {0})", ExtraFeatureLimitRef.CreationDateUTC.Ticks)

                ' The connection is opened only in a branch that writes, and only after the log
                ' text is built, so the unchanged case never touches the database.
                SqlConnectionObj.Open()
                Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", String.Format("Executing stored procedure ExtraFeatureLimitAdd with parameters {0}.", sbParameters.ToString))

                ' OnlineServiceType.Code is passed to the procedure although it is absent from the
                ' logged parameters. CreationDateUTC is stored exactly as the object holds it; no
                ' new date is set here.
                Id = Helm4DB.ExtraFeatureLimitAdd(SqlConnectionObj, ExtraFeatureLimitRef.Name, ExtraFeatureLimitRef.ExtraFeatureId, ExtraFeatureLimitRef.ProviderGuid, ExtraFeatureLimitRef.ProviderType.Code, ExtraFeatureLimitRef.OnlineServiceType.Code, ExtraFeatureLimitRef.IsUnlimited, ExtraFeatureLimitRef.Quantity, ExtraFeatureLimitRef.CreationDateUTC.Ticks, Nothing)

                If Id = SOLTAVIK.Helm.Ids.SUCCESS Then
                    Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", "The stored procedure ExtraFeatureLimitAdd executed successfully.")
                    objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitAdd")
                    ' The limit's Key is placed in the Result so callers can identify the stored
                    ' record without keeping the object.
                    objResult.SetString(ExtraFeatureLimitRef.Key)
                    ' Clearing IsNew sends a later Save of this object to the update branch, and
                    ' only once IsDirty is set again.
                    ExtraFeatureLimitRef.IsNew = False
                    ExtraFeatureLimitRef.IsDirty = False
                End If

            Catch ex As SqlClient.SqlException
                'Set the result object
                Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", "The stored procedure ExtraFeatureLimitAdd failed with the following exceptions...")
                objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitAdd")

                For Each SqlError As SqlClient.SqlError In ex.Errors
                    Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
                Next SqlError

                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an Extra Feature Limit: {0}", ex.StackTrace)

            Finally
                If SqlConnectionObj.State = ConnectionState.Open Then
                    SqlConnectionObj.Close()
                    SqlConnectionObj.Dispose()
                End If

            End Try

        ElseIf ExtraFeatureLimitRef.IsDirty Then

            'Get the connection string and open a connection to the data store
            SqlConnectionObj.ConnectionString = HelmData.GetInstance.GetConnStr

            'Try updating the Extra Feature Limit in the data store
            Try
                'Build the string w/ parameters that will be passed to Update Stored Procedure
                sbParameters.AppendFormat("(@LimitName: {0}, @ExtraFeatureId: {1}, ", ExtraFeatureLimitRef.Name, ExtraFeatureLimitRef.ExtraFeatureId)
                sbParameters.AppendFormat("@ProviderGuid: {0} @ProviderTypeCode: {1}, ", ExtraFeatureLimitRef.ProviderGuid.ToString.ToUpper, ExtraFeatureLimitRef.ProviderType.Code)
                sbParameters.AppendFormat("@IsUnlimited: {0} @Quantity: {1}, ", ExtraFeatureLimitRef.IsUnlimited, ExtraFeatureLimitRef.Quantity)
                ' The update sends LastModifiedDateUTC as the object already holds it. This
                ' function does not refresh it, so the caller sets it before saving if the stored
                ' date should change.
                sbParameters.AppendFormat("@LastModifiedDate: {0})", ExtraFeatureLimitRef.LastModifiedDateUTC.Ticks)

                SqlConnectionObj.Open()
                Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", String.Format("Executing stored procedure ExtraFeatureLimitUpdate with parameters {0}.", sbParameters.ToString))

                ' Passes the same identifying fields as the add call, plus the unlimited flag, the
                ' quantity and the last-modified ticks.
                Id = Helm4DB.ExtraFeatureLimitUpdate(SqlConnectionObj, ExtraFeatureLimitRef.Name, ExtraFeatureLimitRef.ExtraFeatureId, ExtraFeatureLimitRef.ProviderGuid, ExtraFeatureLimitRef.ProviderType.Code, ExtraFeatureLimitRef.OnlineServiceType.Code, ExtraFeatureLimitRef.IsUnlimited, ExtraFeatureLimitRef.Quantity, ExtraFeatureLimitRef.LastModifiedDateUTC.Ticks, Nothing)

                If Id = SOLTAVIK.Helm.Ids.SUCCESS Then
                    Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", "The stored procedure ExtraFeatureLimitUpdate executed successfully.")
                    objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitUpdate")
                    ' As in the add branch, the Key is returned and both flags are cleared only on
                    ' success.
                    objResult.SetString(ExtraFeatureLimitRef.Key)
                    ExtraFeatureLimitRef.IsNew = False
                    ExtraFeatureLimitRef.IsDirty = False
                End If

            Catch ex As SqlClient.SqlException
                'Set the result object
                Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", "The stored procedure ExtraFeatureLimitUpdate failed with the following exceptions...")

                objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitUpdate")

                For Each SqlError As SqlClient.SqlError In ex.Errors
                    Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
                Next SqlError

                objResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an Extra Feature Limit: {0}", ex.StackTrace)

            Finally
                If SqlConnectionObj.State = ConnectionState.Open Then
                    SqlConnectionObj.Close()
                    SqlConnectionObj.Dispose()
                End If

            End Try

        End If

        ' Reached with an unset Result when the object was neither new nor dirty, or when the
        ' wrapper returned a non-success status without throwing.
        Return objResult

    End Function

    ''' <summary>
    ''' Removes the stored limit identified by name, extra feature id, provider GUID, provider type
    ''' code and online service type code, whatever the object's IsNew or IsDirty flags. The object
    ''' itself is not changed, and its Key is returned in the Result on success.
    ''' </summary>
    Friend Shared Function Delete(ByRef ExtraFeatureLimitRef As ExtraFeatureLimit) As SOLTAVIK.Helm.Response.Result

        Dim Id As Integer
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim SqlConnectionObj As New System.Data.SqlClient.SqlConnection

        Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Delete", "Attempting to delete an Extra Feature Limit from the database.")

        'Get the connection string and open a connection to the data store
        SqlConnectionObj.ConnectionString = HelmData.GetInstance.GetConnStr

        'Try deleting the Extra Feature Limit from the data store
        Try

            'Open the connection
            SqlConnectionObj.Open()
            Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Delete", String.Format("Executing stored procedure ExtraFeatureLimitDelete with parameters (@LimitName: {0}, @ExtraFeatureId: {1}, @ProviderGuid: {2}, @ProviderTypeCode: {3}).", ExtraFeatureLimitRef.Name, ExtraFeatureLimitRef.ExtraFeatureId, ExtraFeatureLimitRef.ProviderGuid.ToString.ToUpper, ExtraFeatureLimitRef.ProviderType.Code))
            ' The online service type code is passed to the procedure but is not included in the
            ' log line above.
            Id = Helm4DB.ExtraFeatureLimitDelete(SqlConnectionObj, ExtraFeatureLimitRef.Name, ExtraFeatureLimitRef.ExtraFeatureId, ExtraFeatureLimitRef.ProviderGuid, ExtraFeatureLimitRef.ProviderType.Code, ExtraFeatureLimitRef.OnlineServiceType.Code, Nothing)
            If Id = SOLTAVIK.Helm.Ids.SUCCESS Then
                Log.Debug(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Delete", "The stored procedure ExtraFeatureLimitDelete executed successfully.")
                objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitDelete")
                objResult.SetString(ExtraFeatureLimitRef.Key)
            End If

        Catch ex As SqlClient.SqlException
            'Set the result object
            Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Delete", "The stored procedure ExtraFeatureLimitDelete failed with the following exceptions...")
            objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ResponseModule.Generic, "storedprocedurename=ExtraFeatureLimitDelete")

            For Each SqlError As SqlClient.SqlError In ex.Errors
                Log.Error(Log.SOLTAVIK_HELM_CORE, ExtraFeatureLimitEngine.CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next SqlError

            objResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Extra Feature Limit: {0}", ex.StackTrace)

        Finally
            If SqlConnectionObj.State = ConnectionState.Open Then
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If

        End Try

        ' The result is Success with the Key, a SQL failure with the errors logged, or unset when
        ' the wrapper reports any other status.
        Return objResult

    End Function

End Class
