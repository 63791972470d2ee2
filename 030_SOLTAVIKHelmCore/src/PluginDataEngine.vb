' Reads and writes plugin data for an account through stored-procedure wrappers on Helm4DB, and
' reports each outcome as a Result. The data has three levels, all keyed by account id and plugin
' GUID: categories, items within a category, and properties within an item. Each level has its own
' read method, which appends rows to a collection the caller supplies. Save chooses between an add
' and an update from the property's IsNew and IsDirty flags and clears both flags after success.
' Delete removes one property by its five key fields. Every method opens its own connection from
' HelmData's connection string, turns a SqlException into a failed Result with one log line per
' SQL error, and closes the connection in Finally.
Imports System.Data.SqlClient
Imports System.Text

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data


''' <summary>
''' Holds only a constant and Shared methods, so callers use the class name directly and no state
''' carries over between calls; each call builds and tears down its own connection.
''' </summary>
Friend NotInheritable Class PluginDataEngine
    ''' <summary>
    ''' Passed as the class argument of every Log call so that log lines can be traced back to this
    ''' class.
    ''' </summary>
    Private Const CLASS_NAME As String = "PluginDataEngine"

    ''' <summary>
    ''' The caller must pass a non-null collection, because rows are added to it with Add and
    ''' nothing is cleared first, so earlier contents remain. The returned Result carries the
    ''' status. When the wrapper returns anything other than ReturnValue.OKAY, no rows are added and
    ''' SetResponse is never called.
    ''' </summary>
    Friend Shared Function GetCategories(ByVal AccountId As Integer, _
                                          ByVal PluginGuid As Guid, _
                                          ByRef PluginDataCategoriesRef As PluginDataCategories) As Result

        Dim result As New Result
        Dim sqlConn As New SqlConnection
        ' Stays Nothing until Helm4DB.PluginDataCategoriesGet fills it through its ByRef argument,
        ' which is why Finally checks it before disposing.
        Dim reader As IDataReader = Nothing
        Dim item As PluginDataCategory = Nothing
        Dim sb As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCategories", "Attempting to retrieve Plugin Data Categories from the database.")
        ' Set before the Try, so an exception from HelmData here escapes the method without
        ' producing a Result.
        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            ' Built once and reused in the debug log and in AdvancedErrors. The GUID is
            ' upper-cased so that logged values look the same whatever case Guid.ToString yields.
            sb.AppendFormat("(@AccountId: {0}, @PluginGuid: {1})", AccountId, PluginGuid.ToString.ToUpper)

            sqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCategories", String.Format("Executing stored procedure PluginDataCategoriesGet with parameters {0}.", _
                                                                        sb.ToString))

            ' The wrapper's integer return value decides success, and the open reader comes back
            ' through the last ByRef argument.
            Dim retVal As Integer = Helm4DB.PluginDataCategoriesGet(sqlConn, AccountId, PluginGuid, reader)
            ' On any status other than OKAY the loop is skipped and the Result is returned exactly
            ' as constructed.
            If retVal = ReturnValue.OKAY Then
                Do While reader.Read
                    ' Each column arrives as an Object from the indexer and is converted
                    ' implicitly to the constructor's parameter type. A DBNull or mismatched
                    ' column therefore throws a cast exception that the SqlException handler does
                    ' not catch, although Finally still runs.
                    item = New PluginDataCategory(reader("AccountId"), _
                                                  reader("PluginGuid"), _
                                                  reader("CategoryName"))
                    PluginDataCategoriesRef.Add(item)
                Loop
                ' Closed here once all rows are read; Finally disposes the same reader again,
                ' which covers the paths that never reach this line.
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCategories", "The stored procedure PluginDataCategoriesGet executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Okay, _
                                   SuccessCodes.Success, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=PluginDataCategoriesGet")
            End If

        Catch ex As SqlException

            ' Only SqlException is handled. Any other exception leaves the method after Finally
            ' has run, and the caller receives no Result.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCategories", "The stored procedure PluginDataCategoriesGet failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, _
                               FailedCodes.SPCallFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=PluginDataCategoriesGet")

            ' A single SqlException can carry several SqlError entries, so each one is logged on
            ' its own line with its procedure, number and message.
            For Each Err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCategories", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                           Err.Procedure, Err.Number, Err.Message))
            Next

            ' AdvancedErrors gets the parameter text and the stack trace. The SQL error messages
            ' themselves go only to the log.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plugin Data Categories {0}: {1}", sb.ToString, ex.StackTrace)

        Finally

            ' The reader can still be Nothing if Open or the wrapper threw before assigning it.
            If Not reader Is Nothing Then
                reader.Dispose()
            End If

            ' Close and Dispose run only when the connection reached the Open state.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If

        End Try

        Return result

    End Function


    ''' <summary>
    ''' Same pattern as GetCategories, one level down and filtered also by CategoryName. Rows are
    ''' appended to the caller's non-null collection, and on a non-OKAY status the Result is left
    ''' unset.
    ''' </summary>
    Friend Shared Function GetItems(ByVal AccountId As Integer, _
                                    ByVal PluginGuid As Guid, _
                                    ByVal CategoryName As String, _
                                    ByRef PluginDataItemsRef As PluginDataItems) As Result

        Dim result As New Result
        Dim sqlConn As New SqlConnection
        Dim reader As IDataReader = Nothing
        Dim item As PluginDataItem = Nothing
        Dim sb As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetItems", "Attempting to retrieve Plugin Data Items from the database.")
        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            sb.AppendFormat("(@AccountId: {0}, @PluginGuid: {1}, ", AccountId, PluginGuid.ToString.ToUpper)
            ' A CategoryName of Nothing is formatted as empty text, so the log then shows nothing
            ' after the parameter name.
            sb.AppendFormat("@CategoryName: {0}) ", CategoryName)

            sqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetItems", String.Format("Executing stored procedure PluginDataItemsGet with parameters {0}.", _
                                                                   sb.ToString))

            Dim retVal As Integer = Helm4DB.PluginDataItemsGet(sqlConn, AccountId, PluginGuid, CategoryName, reader)
            If retVal = ReturnValue.OKAY Then
                Do While reader.Read
                    ' Items carry the category keys plus ItemName; all four columns are converted
                    ' implicitly, as in GetCategories.
                    item = New PluginDataItem(reader("AccountId"), _
                                              reader("PluginGuid"), _
                                              reader("CategoryName"), _
                                              reader("ItemName"))
                    PluginDataItemsRef.Add(item)
                Loop
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetItems", "The stored procedure PluginDataItemsGet executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Okay, _
                                   SuccessCodes.Success, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=PluginDataItemsGet")
            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetItems", "The stored procedure PluginDataItemsGet failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, _
                               FailedCodes.SPCallFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=PluginDataItemsGet")

            For Each Err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetItems", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                      Err.Procedure, Err.Number, Err.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plugin Data Items {0}: {1}", sb.ToString, ex.StackTrace)

        Finally

            If Not reader Is Nothing Then
                reader.Dispose()
            End If

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If

        End Try

        Return result

    End Function


    ''' <summary>
    ''' The deepest read, filtered by the full path of account, plugin, category and item. Each row
    ''' becomes a PluginDataProperty that includes its value and two timestamps, and rows are
    ''' appended to the caller's collection.
    ''' </summary>
    Friend Shared Function GetProperties(ByVal AccountId As Integer, _
                                              ByVal PluginGuid As Guid, _
                                              ByVal CategoryName As String, _
                                              ByVal ItemName As String, _
                                              ByRef PluginDataPropertiesRef As PluginDataProperties) As Result

        Dim result As New Result
        Dim sqlConn As New SqlConnection
        Dim reader As IDataReader = Nothing
        Dim item As PluginDataProperty = Nothing
        Dim sb As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", "Attempting to retrieve Plugin Data Properties from the database.")
        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            sb.AppendFormat("(@AccountId: {0}, @PluginGuid: {1}, ", AccountId, PluginGuid.ToString.ToUpper)
            sb.AppendFormat("@CategoryName: {0}, @ItemName: {1}) ", CategoryName, ItemName)

            sqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", String.Format("Executing stored procedure PluginDataPropertiesGet with parameters {0}.", _
                                                                       sb.ToString))

            Dim retVal As Integer = Helm4DB.PluginDataPropertiesGet(sqlConn, AccountId, PluginGuid, CategoryName, ItemName, reader)
            If retVal = ReturnValue.OKAY Then
                Do While reader.Read
                    ' Both dates are stored as Int64 tick counts. CLng reads each count and New
                    ' DateTime marks the result as UTC. For example, 864000000000 ticks is exactly
                    ' one day after DateTime.MinValue. Save writes .Ticks back, so values
                    ' round-trip at 100-nanosecond precision.
                    item = New PluginDataProperty(reader("AccountId"), _
                                                  reader("PluginGuid"), _
                                                  reader("CategoryName"), _
                                                  reader("ItemName"), _
                                                  reader("PropertyName"), _
                                                  reader("PropertyValue"), _
                                                  New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc), _
                                                  New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc))
                    PluginDataPropertiesRef.Add(item)
                Loop
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", "The stored procedure PluginDataPropertiesGet executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Okay, _
                                   SuccessCodes.Success, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=PluginDataPropertiesGet")
            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", "The stored procedure PluginDataPropertiesGet failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, _
                               FailedCodes.SPCallFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=PluginDataPropertiesGet")

            For Each Err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                           Err.Procedure, Err.Number, Err.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plugin Data Properties {0}: {1}", sb.ToString, ex.StackTrace)

        Finally

            If Not reader Is Nothing Then
                reader.Dispose()
            End If

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If

        End Try

        Return result

    End Function


    ''' <summary>
    ''' Writes a single property. IsNew triggers PluginDataAdd, otherwise IsDirty triggers
    ''' PluginDataUpdate, and otherwise nothing is sent. The object is taken ByRef so its flags can
    ''' be reset after a successful write.
    ''' </summary>
    Friend Shared Function Save(ByRef PluginDataPropertyRef As PluginDataProperty) As Result

        Dim result As New Result
        Dim sqlConn As New SqlConnection
        Dim sb As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Plugin Data to the database.")
        ' IsNew is tested first, so a new property is always added even when IsDirty is also set.
        If PluginDataPropertyRef.IsNew Then
            sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

            Try

                sb.AppendFormat("(@AccountId: {0}, @PluginGuid: {1}, ", PluginDataPropertyRef.AccountId, PluginDataPropertyRef.PluginGuid.ToString.ToUpper)
                sb.AppendFormat("@CategoryName: {0}, @ItemName: {1}, ", PluginDataPropertyRef.CategoryName, PluginDataPropertyRef.ItemName)
                sb.AppendFormat("@PropertyName: {0}, @PropertyValue: {1}, ", PluginDataPropertyRef.PropertyName, PluginDataPropertyRef.PropertyValue)
                ' The add sends only the creation tick count; LastModifiedDateUTC is neither
                ' logged nor passed on this path.
                sb.AppendFormat("@CreationDate: {0})", PluginDataPropertyRef.CreationDateUTC.Ticks)

                sqlConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure PluginDataAdd with parameters {0}.", sb.ToString))

                Dim retVal As Integer
                ' Success is judged by the wrapper's function return compared with
                ' ReturnValue.OKAY. retVal is only handed over as the ByRef argument.
                If Helm4DB.PluginDataAdd(sqlConn, _
                                          PluginDataPropertyRef.AccountId, _
                                          PluginDataPropertyRef.PluginGuid, _
                                          PluginDataPropertyRef.CategoryName, _
                                          PluginDataPropertyRef.ItemName, _
                                          PluginDataPropertyRef.PropertyName, _
                                          PluginDataPropertyRef.PropertyValue, _
                                          PluginDataPropertyRef.CreationDateUTC.Ticks, _
                                          retVal) = ReturnValue.OKAY Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PluginDataAdd executed successfully.")
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Okay, _
                                       SuccessCodes.Success, _
                                       "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                       "Generic", _
                                       "storedprocedurename=PluginDataAdd")
                    ' The flags are cleared only after OKAY. On a non-OKAY status or a
                    ' SqlException the object stays new, so a later Save attempts the add again.
                    PluginDataPropertyRef.IsNew = False
                    PluginDataPropertyRef.IsDirty = False
                End If

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PluginDataAdd failed with the following exceptions...")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, _
                                   FailedCodes.SPCallFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=PluginDataAdd")

                For Each Err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                       Err.Procedure, Err.Number, Err.Message))
                Next

                ' Unlike the read methods, the text here holds only the stack trace, and the
                ' parameter values appear only in the debug log.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to add Plugin Data: {0}", ex.StackTrace)

            Finally

                If sqlConn.State = ConnectionState.Open Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If

            End Try
        Else
            ' A property that is neither new nor dirty opens no connection, calls no procedure,
            ' and returns the Result as constructed.
            If PluginDataPropertyRef.IsDirty Then
                sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

                Try

                    sb.AppendFormat("(@AccountId: {0}, @PluginGuid: {1}, ", PluginDataPropertyRef.AccountId, PluginDataPropertyRef.PluginGuid.ToString.ToUpper)
                    sb.AppendFormat("@CategoryName: {0}, @ItemName: {1}, ", PluginDataPropertyRef.CategoryName, PluginDataPropertyRef.ItemName)
                    sb.AppendFormat("@PropertyName: {0}, @PropertyValue: {1}, ", PluginDataPropertyRef.PropertyName, PluginDataPropertyRef.PropertyValue)
                    ' The update sends LastModifiedDateUTC ticks and leaves out CreationDateUTC,
                    ' so it supplies no creation time.
                    sb.AppendFormat("@LastModifiedDate: {0})", PluginDataPropertyRef.LastModifiedDateUTC.Ticks)

                    sqlConn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure PluginDataUpdate with parameters {0}.", sb.ToString))

                    Dim retVal As Integer
                    If Helm4DB.PluginDataUpdate(sqlConn, _
                                                 PluginDataPropertyRef.AccountId, _
                                                 PluginDataPropertyRef.PluginGuid, _
                                                 PluginDataPropertyRef.CategoryName, _
                                                 PluginDataPropertyRef.ItemName, _
                                                 PluginDataPropertyRef.PropertyName, _
                                                 PluginDataPropertyRef.PropertyValue, _
                                                 PluginDataPropertyRef.LastModifiedDateUTC.Ticks, _
                                                 retVal) = ReturnValue.OKAY Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PluginDataUpdate executed successfully.")
                        result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Okay, _
                                           SuccessCodes.Success, _
                                           "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                           "Generic", _
                                           "storedprocedurename=PluginDataUpdate")
                        ' IsNew is already False on this branch; both flags end up False after a
                        ' successful update, as they do after an add.
                        PluginDataPropertyRef.IsNew = False
                        PluginDataPropertyRef.IsDirty = False
                    End If

                Catch ex As SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PluginDataUpdate failed with the following exceptions...")
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, _
                                       FailedCodes.SPCallFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                       "Generic", _
                                       "storedprocedurename=PluginDataUpdate")

                    For Each Err As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                           Err.Procedure, Err.Number, Err.Message))
                    Next

                    ' As with the add, only the stack trace is stored here.
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update Plugin Data: {0}", ex.StackTrace)

                Finally

                    If sqlConn.State = ConnectionState.Open Then
                        sqlConn.Close()
                        sqlConn.Dispose()
                    End If

                End Try
            End If
        End If

        Return result

    End Function


    ''' <summary>
    ''' Deletes the row identified by AccountId, PluginGuid, CategoryName, ItemName and
    ''' PropertyName; PropertyValue plays no part. The object's IsNew and IsDirty flags are left
    ''' unchanged whatever the outcome.
    ''' </summary>
    Friend Shared Function Delete(ByRef PluginDataPropertyRef As PluginDataProperty) As Result

        Dim result As New Result
        Dim sqlConn As New SqlConnection
        Dim sb As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete Plugin Data from the database.")
        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            sb.AppendFormat("(@AccountId: {0}, @PluginGuid: {1}, ", _
                            PluginDataPropertyRef.AccountId, PluginDataPropertyRef.PluginGuid.ToString.ToUpper)
            sb.AppendFormat("@CategoryName: {0}, @ItemName: {1}, ", _
                            PluginDataPropertyRef.CategoryName, PluginDataPropertyRef.ItemName)
            sb.AppendFormat("@PropertyName: {0})", _
                            PluginDataPropertyRef.PropertyName)

            sqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure PluginDataDelete with parameters {0}.", _
                                                                 sb.ToString))

            Dim retVal As Integer
            ' As in Save, the function's return value decides success and retVal is only passed by
            ' reference. A non-OKAY status leaves the Result unset.
            If Helm4DB.PluginDataDelete(sqlConn, _
                                         PluginDataPropertyRef.AccountId, _
                                         PluginDataPropertyRef.PluginGuid, _
                                         PluginDataPropertyRef.CategoryName, _
                                         PluginDataPropertyRef.ItemName, _
                                         PluginDataPropertyRef.PropertyName, _
                                         retVal) = ReturnValue.OKAY Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure PluginDataDelete executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Okay, _
                                   SuccessCodes.Success, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=PluginDataDelete")
            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure PluginDataDelete failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, _
                               FailedCodes.SPCallFailed, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=PluginDataDelete")

            For Each Err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                    Err.Procedure, Err.Number, Err.Message))
            Next

            ' Only the stack trace is recorded; the key values appear only in the earlier debug
            ' log.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete Plugin Data: {0}", ex.StackTrace)

        Finally

            ' There is no reader here, so Finally only has to release the connection, and it does
            ' so only if the connection was opened.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If

        End Try

        ' A Result whose SetResponse was never called is returned as constructed; callers should
        ' not read that as an explicit success or failure set by this method.
        Return result

    End Function

End Class
