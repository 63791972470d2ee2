' Manages the persistence of SendProperty records through one shared engine instance obtained from
' GetInstance. Each record is keyed by a property name, a plugin Guid and an account id. Every
' database method builds its own SqlConnection from the HelmData connection string, calls one
' Helm4DB stored-procedure wrapper, and closes the connection in a Finally block, so nothing but
' the engine object is shared between calls. Reads turn tick counts from the CreationDate and
' LastModifiedDate columns into UTC DateTime values, and Save picks an insert or an update from
' the object's IsNew and IsDirty flags. Create builds a new object, marks it new and calls the
' object's own Save, and outcomes come back as Result objects with SQL error details written to
' the log.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Data

''' <summary>
''' Provides the data access interface for SendProperty objects.
''' This class implements the Singleton software design pattern.
''' </summary>
Friend NotInheritable Class SendPropertyEngine

    ''' <summary>
    ''' Creates one instance of the <see cref="SendPropertyEngine"/> class.
    ''' </summary>
    Private Shared _engine As SendPropertyEngine

    ''' <summary>
    ''' Represents the class name in log messages.
    ''' </summary>
    Private Const ClassName As String = "SendPropertyEngine"

    ''' <summary>
    ''' Prevents a default instance of <see cref="SendPropertyEngine"/> from being created.
    ''' </summary>
    Private Sub New()
        ' The private constructor forces callers through GetInstance, so this message marks the
        ' moment the shared instance is first built.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Creates or returns a single instance of <see cref="SendPropertyEngine"/> class.
    ''' </summary>
    ''' <returns>A <see cref="SendPropertyEngine"/> object.</returns>
    Friend Shared Function GetInstance() As SendPropertyEngine
        ' The instance is built lazily on the first call, and every later call returns the same
        ' object held in _engine.
        If _engine Is Nothing Then _engine = New SendPropertyEngine()
        Return _engine
    End Function

    ''' <summary>
    ''' Creates a new <see cref="SendProperty"/> in the database. This method
    ''' also calls the <see cref="SendProperty.Save"/> method
    ''' of the newly created <see cref="SendProperty"/> object to add the
    ''' object to the database.
    ''' </summary>
    ''' <param name="PropertyName">Specifies a <see cref="SendProperty"/> object's
    ''' Property Name value.</param>
    ''' <param name="PluginGuid">Specifies a <see cref="SendProperty"/> object's
    ''' Plugin Guid value.</param>
    ''' <param name="AccountId">Specifies a <see cref="SendProperty"/> object's
    ''' Account Id value.</param>
    ''' <param name="PropertyValue">Specifies a <see cref="SendProperty"/> object's
    ''' Property Value value.</param>
    ''' <param name="SendPropertyRef"> A ByRef <see cref="SendProperty"/> object reference.</param>
    ''' <returns>A <see cref="Result"/> object that indicates the status of the method call.</returns>
    Friend Function Create(ByVal PropertyName As String, ByVal PluginGuid As System.Guid, _
                           ByVal AccountId As Integer, ByVal PropertyValue As String, _
                           ByRef SendPropertyRef As SendProperty) _
                           As Result

        ' Stays Nothing until either the object's Save returns or the catch block builds an error
        ' Result, so the value returned is one of those two.
        Dim response As Result = Nothing
        ' Captured once and passed as both the creation and the last-modified timestamp, so a
        ' freshly created property carries identical values for the two.
        Dim createDateUtc As System.DateTime = System.DateTime.UtcNow
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Send Property.")

        '-  Try to create the SendProperty object.
        Try
            ' The new object is assigned to the ByRef argument before saving, so the caller
            ' receives it even when Save fails or throws.
            SendPropertyRef = New SendProperty(PropertyName, PluginGuid, AccountId, PropertyValue, createDateUtc, createDateUtc)

            '-  Mark the SendProperty object as a new object instance.
            SendPropertyRef.IsNew = True

            '-  Save this newly created SendProperty to the database.
            response = SendPropertyRef.Save()
            ' Success is judged only by the Status of the Result returned from the object's own
            ' Save.
            If (response.Status = ResponseStatus.Success) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Send Property {0} for Account Id {1}.", SendPropertyRef.Name, SendPropertyRef.AccountId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Send Property {0} for Account Id {1}.", PropertyName, AccountId))
            End If

        Catch ex As Exception
            ' Unlike the other methods here, which catch only SqlException, Create catches any
            ' exception, including one from the SendProperty constructor or from Save, and turns
            ' it into an error Result.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Send Property.", ex.Message))
            response = New Result()
            ' Uses status Error with code 1. The same identifier string and category appear in
            ' every Result this engine builds, and the numeric code separates the cases: 1 for an
            ' unexpected exception here, 2 for success and 3 for a SQL failure.
            response.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The stack trace goes into AdvancedErrors because the exception message was already
            ' written to the log above.
            response.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Send Property: {0}.", ex.StackTrace)
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Retrieves a <see cref="SendProperty"/> object from the database.
    ''' </summary>
    ''' <param name="PropertyName">Specifies the <see cref="SendProperty"/> object's 
    ''' Property Name data value.</param>
    ''' <param name="PluginGuid">Specifies the plugin that owns the 
    ''' <see cref="SendProperty"/> object.</param>
    ''' <param name="AccountId">Specifies the account that owns the 
    ''' <see cref="SendProperty"/> object.</param>
    ''' <param name="SendPropertyRef">A ByRef <see cref="SendProperty"/> object reference.</param>
    ''' <returns>a <see cref="Result"/> object that indicates the status of the method call.</returns>
    Friend Function GetProperty(ByVal PropertyName As String, ByVal PluginGuid As System.Guid, _
                                ByVal AccountId As Integer, _
                                ByRef SendPropertyRef As SendProperty) _
                                As Result

        ' Created up front so every path returns a Result. If the Helm4DB call returns a non-zero
        ' count, SetResponse is never called and this freshly constructed Result is returned as
        ' is.
        Dim response As New Result
        Dim sqlConnection As New SqlClient.SqlConnection()
        Dim sqlDataReader As System.Data.IDataReader = Nothing
        Dim count As Integer
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "Attempting to retrieve a Send Property from the database.")
        ' The connection string is assigned outside the Try, so an exception from HelmData reaches
        ' the caller directly instead of becoming an error Result.
        sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            ' Only SqlException is caught below. Any other exception, such as a failed cast of a
            ' column value, leaves the method after the Finally block has released the reader and
            ' the connection.
            sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Executing stored procedure SendPropertyGet with parameters (@PropertyName: {0}, @PluginGuid: {1}, @AccountId: {2}).", PropertyName, PluginGuid, AccountId))
            ' The wrapper returns a count and hands back a data reader through its ByRef argument.
            ' The reader is consumed only when the count is zero, which this code treats as
            ' success.
            count = Helm4DB.SendPropertyGet(sqlConnection, PropertyName, PluginGuid, _
                                            AccountId, sqlDataReader)

            If (count = 0) Then
                ' At most one row is read. When no row comes back, SendPropertyRef keeps whatever
                ' the caller passed in and the response is still marked as success, so callers
                ' must check the reference as well as the status.
                If (sqlDataReader.Read()) Then
                    ' The column holds a tick count, converted with CLng and tagged as UTC. For
                    ' example, a stored value of 10000000 gives one second after
                    ' DateTime.MinValue, since one tick is 100 nanoseconds.
                    Dim smallCreateDate As System.DateTime = New System.DateTime(CLng(sqlDataReader("CreationDate")), DateTimeKind.Utc)
                    Dim smallLastModifiedDate As System.DateTime = New System.DateTime(CLng(sqlDataReader("LastModifiedDate")), DateTimeKind.Utc)

                    ' Columns are read by name, so the procedure's result set must supply
                    ' PropertyName, PluginGuid, AccountId, Value, CreationDate and
                    ' LastModifiedDate with types that fit these casts.
                    SendPropertyRef = New SendProperty(CType(sqlDataReader("PropertyName"), String), _
                                             CType(sqlDataReader("PluginGuid"), System.Guid), _
                                             CType(sqlDataReader("AccountId"), Integer), _
                                             CType(sqlDataReader("Value"), String), _
                                             smallCreateDate, smallLastModifiedDate)

                    ' Closed here only when a row was read; otherwise the Dispose in the Finally
                    ' block releases the reader.
                    sqlDataReader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure SendPropertyGet executed successfully.")
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertyGet")
            End If

        Catch sqlException As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure SendPropertyGet failed with the following exceptions...")
            response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertyGet")
            ' One SqlException can carry several server errors, so each SqlError is logged
            ' separately with its procedure, number and message.
            For Each sqlError As SqlClient.SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Send Property: {0}", sqlException.StackTrace)
        Finally
            ' The reader is still Nothing if Open or the stored-procedure call failed before
            ' assigning it, so it is disposed only when it was actually set.
            If (Not (sqlDataReader) Is Nothing) Then
                sqlDataReader.Dispose()
            End If
            ' Close and Dispose run whenever the connection reports Open, which holds after a
            ' successful Open whether or not the procedure call succeeded.
            If (sqlConnection.State = ConnectionState.Open) Then
                sqlConnection.Close()
                sqlConnection.Dispose()
            End If
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Retrieves a <see cref="SendProperty"/> collection from the database.
    ''' </summary>
    ''' <param name="PluginGuid">Specifies the specific plugin's 
    ''' <see cref="SendProperty"/> objects to retrieve.</param>
    ''' <param name="AccountId">Specifies the specific account's 
    ''' <see cref="SendProperty"/> objects to retrieve.</param>
    ''' <param name="SendPropertiesRef">A ByRef <see cref="SendPropertyCollection"/> object reference.</param>
    ''' <returns>a <see cref="Result"/> object that indicates the status of the method call.</returns>
    Friend Function GetProperties(ByVal PluginGuid As System.Guid, ByVal AccountId As Integer, _
                                  ByRef SendPropertiesRef As SendPropertyCollection) As Result

        ' Returned unchanged, without SetResponse, when the wrapper returns a non-zero count.
        Dim response As New Result()
        Dim sqlConnection As New SqlClient.SqlConnection()
        Dim sqlDataReader As System.Data.IDataReader = Nothing
        Dim count As Integer
        Dim currentProperty As SendProperty = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "Attempting to retrieve Send Properties from the database.")
        ' As in GetProperty, an exception from reading the connection string escapes before the
        ' Try begins.
        sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Executing stored procedure SendPropertiesGet with parameters (@PluginGuid: {0}, @AccountId: {1}).", PluginGuid, AccountId))
            ' Same contract as SendPropertyGet: a zero count is treated as success, and the reader
            ' then holds one row per property for this plugin and account.
            count = Helm4DB.SendPropertiesGet(sqlConnection, PluginGuid, _
                                              AccountId, sqlDataReader)

            If (count = 0) Then
                ' Every row becomes a new SendProperty appended to the caller's collection. A
                ' result with no rows still yields success with nothing added.
                While sqlDataReader.Read()
                    Dim smallCreateDate As System.DateTime = New System.DateTime(CLng(sqlDataReader("CreationDate")), DateTimeKind.Utc)
                    Dim smallLastModifiedDate As System.DateTime = New System.DateTime(CLng(sqlDataReader("LastModifiedDate")), DateTimeKind.Utc)

                    currentProperty = New SendProperty(CType(sqlDataReader("PropertyName"), String), _
                                             CType(sqlDataReader("PluginGuid"), System.Guid), _
                                             CType(sqlDataReader("AccountId"), Integer), _
                                             CType(sqlDataReader("Value"), String), _
                                             smallCreateDate, smallLastModifiedDate)

                    ' SendPropertiesRef must already refer to a collection, because this method
                    ' adds to it without creating one. Existing items are kept, so reusing one
                    ' collection across calls accumulates entries.
                    SendPropertiesRef.Add(currentProperty)
                End While
                sqlDataReader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure SendPropertiesGet executed successfully.")
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertiesGet")
            End If

        Catch sqlException As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure SendPropertiesGet failed with the following exceptions...")
            ' Rows added before a SqlException stay in the caller's collection even though the
            ' response reports an error.
            response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertiesGet")
            For Each sqlError As SqlClient.SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Send Properties: {0}", sqlException.StackTrace)
        Finally
            If (Not (sqlDataReader) Is Nothing) Then
                sqlDataReader.Dispose()
            End If
            If (sqlConnection.State = ConnectionState.Open) Then
                sqlConnection.Close()
                sqlConnection.Dispose()
            End If
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Saves a new or modified <see cref="SendProperty"/> object to the
    ''' database.
    ''' </summary>
    ''' <param name="SendPropertyRef">A ByRef <see cref="SendProperty"/> object reference.</param>
    ''' <returns>a <see cref="Result"/> object that indicates the status of the method call.</returns>
    Friend Function Save(ByRef SendPropertyRef As SendProperty) As Result
        ' Returned without SetResponse when the object is neither new nor dirty, or when the
        ' wrapper returns a non-zero count.
        Dim response As New Result()
        Dim sqlConnection As New SqlClient.SqlConnection()
        ' Used only to build the logged parameter text; the values themselves go to Helm4DB as
        ' typed arguments.
        Dim sqlParameterString As New System.Text.StringBuilder()
        Dim count As Integer
        Dim returnCode As Integer
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Send Property data to the database.")

        '-  If the SendProperty object is new then...
        If (SendPropertyRef.IsNew) Then
            ' Insert path. The connection string is read only when there is work to do.
            sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

            Try
                sqlParameterString.AppendFormat("(@PropertyName: {0}, ", SendPropertyRef.Name)
                ' The Guid is upper-cased only for the logged text; the Guid value itself is what
                ' the stored procedure receives.
                sqlParameterString.AppendFormat("@PluginGuid: {0}, @AccountId: {1}, ", SendPropertyRef.PluginGuid.ToString.ToUpper, SendPropertyRef.AccountId)
                sqlParameterString.AppendFormat("@PropertyValue : {0}, @CreationDate: {1})", SendPropertyRef.Value, SendPropertyRef.CreationDateUTC.Ticks)
                sqlConnection.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure SendPropertyAdd with parameters {0}.", sqlParameterString.ToString))
                ' CreationDateUTC is sent as ticks, the same form the read methods turn back into
                ' a UTC DateTime with New DateTime(ticks, Utc).
                count = Helm4DB.SendPropertyAdd(sqlConnection, SendPropertyRef.Name, SendPropertyRef.PluginGuid, SendPropertyRef.AccountId, SendPropertyRef.Value, SendPropertyRef.CreationDateUTC.Ticks, returnCode)

                If (count = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure SendPropertyAdd executed successfully.")
                    response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertyAdd")
                    ' Both flags are cleared only on success, so after a failed insert the object
                    ' stays new and a later Save tries the insert again.
                    SendPropertyRef.IsNew = False
                    SendPropertyRef.IsDirty = False
                End If
            Catch sqlException As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure SendPropertyAdd failed with the following exceptions...")
                response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertyAdd")
                For Each sqlError As SqlClient.SqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                response.AdvancedErrors = String.Format("An exception occurred while attempting to add a Send Property: {0}", sqlException.StackTrace)
            Finally
                If (sqlConnection.State = ConnectionState.Open) Then
                    sqlConnection.Close()
                    sqlConnection.Dispose()
                End If
            End Try
        Else
            '-  If the SendProperty object is modified then...
            If (SendPropertyRef.IsDirty) Then
                ' Update path, taken only for an object that is not new and is marked dirty.
                sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

                Try
                    sqlParameterString.AppendFormat("(@PropertyName: {0}, ", SendPropertyRef.Name)
                    sqlParameterString.AppendFormat("@PluginGuid: {0} @AccountId: {1}, ", SendPropertyRef.PluginGuid.ToString.ToUpper, SendPropertyRef.AccountId)
                    sqlParameterString.AppendFormat("@PropertyValue : {0}, @LastModifiedDate: {1})", SendPropertyRef.Value, SendPropertyRef.LastModifiedDateUTC.Ticks)
                    sqlConnection.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure SendPropertyUpdate with parameters {0}.", sqlParameterString.ToString))
                    ' LastModifiedDateUTC is sent exactly as the object holds it. This method does
                    ' not refresh it, so the caller must set it before saving if a new timestamp
                    ' should be stored.
                    count = Helm4DB.SendPropertyUpdate(sqlConnection, SendPropertyRef.Name, SendPropertyRef.PluginGuid, SendPropertyRef.AccountId, SendPropertyRef.Value, SendPropertyRef.LastModifiedDateUTC.Ticks, returnCode)

                    If (count = 0) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure SendPropertyUpdate executed successfully.")
                        response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertyUpdate")
                        ' Clearing the flags makes a repeated Save do nothing until the object is
                        ' marked dirty again.
                        SendPropertyRef.IsNew = False
                        SendPropertyRef.IsDirty = False
                    End If
                Catch sqlException As SqlClient.SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure SendPropertyUpdate failed with the following exceptions...")
                    response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertyUpdate")
                    For Each sqlError As SqlClient.SqlError In sqlException.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next
                    response.AdvancedErrors = String.Format("An exception occurred while attempting to update a Send Property: {0}", sqlException.StackTrace)
                Finally
                    If (sqlConnection.State = ConnectionState.Open) Then
                        sqlConnection.Close()
                        sqlConnection.Dispose()
                    End If
                End Try
            End If
        End If
        Return response
    End Function

    ''' <summary>
    ''' Deletes a <see cref="SendProperty"/> object from the database.
    ''' </summary>
    ''' <param name="SendPropertyRef">A ByRef <see cref="SendProperty"/> object reference.</param>
    ''' <returns>a <see cref="Result"/> object that indicates the status of the method call.</returns>
    Friend Function Delete(ByRef SendPropertyRef As SendProperty) As Result
        ' Returned as constructed when the wrapper returns a non-zero count.
        Dim response As New Result()
        Dim sqlConnection As New SqlClient.SqlConnection()
        Dim sqlParameterString As New System.Text.StringBuilder()
        Dim count As Integer
        Dim returnCode As Integer
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Send Property from the database.")
        sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            ' Only Name, PluginGuid and AccountId identify the row to delete; the object's value
            ' and dates are not sent.
            sqlParameterString.AppendFormat("(@PropertyName: {0}, ", SendPropertyRef.Name)
            sqlParameterString.AppendFormat("@PluginGuid : {0}, @AccountId: {1})", SendPropertyRef.PluginGuid.ToString.ToUpper, SendPropertyRef.AccountId)
            sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "Delete", _
                      String.Format("Executing stored procedure SendPropertyDelete with parameters {0}.", sqlParameterString.ToString))

            ' The object itself is left as it was, so its IsNew and IsDirty flags keep their
            ' current values after the row is removed.
            count = Helm4DB.SendPropertyDelete(sqlConnection, SendPropertyRef.Name, SendPropertyRef.PluginGuid, SendPropertyRef.AccountId, returnCode)
            If (count = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure SendPropertyDelete executed successfully.")
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertyDelete")
            End If

        Catch sqlException As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure SendPropertyDelete failed with the following exceptions...")
            response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertyDelete")
            For Each sqlError As SqlClient.SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            response.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Send Property: {0}", sqlException.StackTrace)
        Finally
            If (sqlConnection.State = ConnectionState.Open) Then
                sqlConnection.Close()
                sqlConnection.Dispose()
            End If
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Deletes all <see cref="SendProperty"/> objects from the database.
    ''' </summary>
    ''' <param name="PluginGuid">Specifies the <see cref="SendProperty"/> object's 
    ''' Plugin Guid value.</param>
    ''' <param name="AccountId">Specifies the <see cref="SendProperty"/> object's 
    ''' Account Id value.</param>
    ''' <returns>a <see cref="Result"/> object that indicates the status of the method call.</returns>
    Friend Function DeleteAll(ByVal PluginGuid As System.Guid, ByVal AccountId As Integer) As Result
        ' Removes every property for one plugin and account pair in a single stored-procedure
        ' call, without loading the properties first.
        Dim response As New Result()
        Dim sqlConnection As New SqlClient.SqlConnection()
        Dim count As Integer
        Dim returnCode As Integer
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "Attempting to delete Send Properties from the database.")
        sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Executing stored procedure SendPropertiesDelete with parameters (@PluginGuid: {0}, @AccountId: {1}).", PluginGuid, AccountId))
            ' Success depends only on the returned count being zero; the method does not report
            ' how many properties were removed.
            count = Helm4DB.SendPropertiesDelete(sqlConnection, PluginGuid, AccountId, returnCode)
            If (count = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure SendPropertiesDelete executed successfully.")
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertiesDelete")
            End If

        Catch sqlException As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure SendPropertiesDelete failed with the following exceptions...")
            response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SendPropertiesDelete")
            For Each sqlError As SqlClient.SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            response.AdvancedErrors = String.Format("An exception occurred while attempting to delete Send Properties: {0}", sqlException.StackTrace)
        Finally
            If (sqlConnection.State = ConnectionState.Open) Then
                sqlConnection.Close()
                sqlConnection.Dispose()
            End If
        End Try
        Return response
    End Function
End Class
