' Stores named properties for each account in SQL Server, through one shared engine instance that
' GetInstance creates on first use. Each retrieval, save and delete method opens its own
' SqlConnection from the shared connection string and calls one Helm4DB stored procedure wrapper.
' A zero return code becomes a Successful Result, and a caught SqlException becomes a Failure
' Result after each SQL error is logged. Rows are mapped to AccountProperty objects, with dates
' kept as UTC tick counts. Save picks insert or update from the object's IsNew and IsDirty flags
' and clears both after success, while Create builds a new property and persists it through the
' property's own Save.
Option Explicit On
Option Strict On

Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

Friend NotInheritable Class AccountPropertyEngine

#Region "Member Variables"

    ''' <summary>
    ''' Holds the single instance handed out by GetInstance; it is Nothing until the first call, and
    ''' nothing in this class resets it afterwards.
    ''' </summary>
    Private Shared _engine As AccountPropertyEngine
    ''' <summary>
    ''' Passed as the class argument of every Log call, so all entries from this engine share the
    ''' same class label.
    ''' </summary>
    Private Const ClassName As String = "AccountPropertyEngine"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The constructor is private, so instances come only from GetInstance; it does nothing beyond
    ''' logging.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Creates the engine on the first call and returns that same object on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As AccountPropertyEngine

        If _engine Is Nothing Then
            _engine = New AccountPropertyEngine
        End If

        Return _engine

    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Builds a property whose creation and last modified times are the same UTC instant, marks it
    ''' new and lets the property save itself. AccountPropertyRef is assigned before saving, so the
    ''' caller receives the new object even when the save fails or throws. Any exception, not only a
    ''' SQL one, is turned into a Failure result.
    ''' </summary>
    Friend Function Create(ByVal PropertyName As String, ByVal PropertyType As DataTypeEnum, ByVal PropertyValue As String, ByVal AccountId As Integer, ByRef AccountPropertyRef As AccountProperty) As SOLTAVIK.Helm.Response.Result

        Dim result As SOLTAVIK.Helm.Response.Result = Nothing
        ' The clock is read once, so CreationDate and LastModifiedDate get identical values; two
        ' separate reads could differ by some ticks.
        Dim dateTimeNowUTC As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Account Property.")

        Try

            AccountPropertyRef = New AccountProperty(PropertyName, PropertyType, PropertyValue, AccountId, dateTimeNowUTC, dateTimeNowUTC)
            ' IsNew is the flag this engine's Save checks first to choose the AccountPropertyAdd
            ' insert path.
            AccountPropertyRef.IsNew = True

            ' The Result from the property's Save is returned to the caller unchanged; its Status
            ' only decides which debug message is written.
            result = AccountPropertyRef.Save()

            If result.Status = SOLTAVIK.Helm.Response.ResponseStatus.Successful Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Account Property {0} for Account Id {1}.", AccountPropertyRef.Name, AccountPropertyRef.AccountId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Account Property {0} for Account Id {1}.", PropertyName, AccountId))
            End If

        Catch ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create an Account Property.", ex.Message))
            ' result may still be Nothing here if the exception was thrown before Save returned,
            ' so a fresh Result is built.
            result = New SOLTAVIK.Helm.Response.Result
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, SOLTAVIK.Helm.Response.ResponseStatusDetail.ExceptionOccurred, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' AdvancedErrors holds the stack trace, while the exception message goes only to the
            ' log.
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Account Property: {0}.", ex.StackTrace)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Looks up one property by name and account. If the procedure returns no row, the result is
    ''' still Successful and AccountPropertyRef keeps whatever the caller passed in, so success does
    ''' not prove the property exists. A non-zero return code leaves the result with no response
    ''' set.
    ''' </summary>
    Friend Function GetAccountProperty(ByVal PropertyName As String, ByVal AccountId As Integer, ByRef AccountPropertyRef As AccountProperty) As SOLTAVIK.Helm.Response.Result

        Dim result As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim sqlConnection As New SqlClient.SqlConnection
        Dim dataReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperty", "Attempting to retrieve an Account Property from the database.")
        ' The connection string is read outside the Try, so a failure while getting it is not
        ' caught by this method.
        sqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperty", String.Format("Executing stored procedure AccountPropertyGet with parameters (@PropertyName: {0}, @AccountId: {1}).", PropertyName, AccountId))
            ' Helm4DB fills dataReader through its ByRef argument; zero is the only return value
            ' treated as success.
            Dim retval As Integer = Helm4DB.AccountPropertyGet(sqlConnection, PropertyName, AccountId, dataReader)

            If retval = 0 Then

                ' Only the first row is read; any further rows are ignored.
                If dataReader.Read Then

                    ' PropertyType is read as a byte and then converted to the enum. Both dates
                    ' are rebuilt from stored tick counts with Utc kind, and a tick is 100
                    ' nanoseconds. For example, a stored CreationDate of 10,000,000 becomes one
                    ' second after DateTime.MinValue.
                    AccountPropertyRef = New AccountProperty(CStr(dataReader("PropertyName")), _
                                                                CType(CByte(dataReader("PropertyType")), DataTypeEnum), _
                                                                CStr(dataReader("PropertyValue")), _
                                                                CInt(dataReader("AccountId")), _
                                                                New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc), _
                                                                New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc))
                    ' The reader is closed here only when a row was found; the Finally block
                    ' disposes it in every case.
                    dataReader.Close()

                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperty", "The stored procedure AccountPropertyGet executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Successful, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrieved, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertyGet")

            End If

        Catch ex As SqlClient.SqlException

            ' Only SqlException is caught. Any other exception, such as a failed conversion of a
            ' column value, leaves the method once the Finally block has run.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperty", "The stored procedure AccountPropertyGet failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrievalFailed, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertyGet")

            ' Each SqlError carried by the exception is logged on its own, with its procedure name
            ' and error number.
            For Each myError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
            Next

            ' The stack trace goes into AdvancedErrors; the individual SQL messages appear only in
            ' the log lines above.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Account Property: {0}", ex.StackTrace)

        Finally

            ' The reader stays Nothing if the failure came before Helm4DB assigned it, so it is
            ' checked first.
            If Not (dataReader Is Nothing) Then
                dataReader.Dispose()
            End If

            ' Close and Dispose run only when the connection reached the Open state.
            If sqlConnection.State = ConnectionState.Open Then
                sqlConnection.Close()
                sqlConnection.Dispose()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Appends every row for the account to the collection the caller supplies, so
    ''' AccountPropertiesRef must already exist. The method does not clear it first. An account with
    ''' no stored properties yields Successful with nothing added.
    ''' </summary>
    Friend Function GetAccountProperties(ByVal AccountId As Integer, ByRef AccountPropertiesRef As AccountPropertyCollection) As SOLTAVIK.Helm.Response.Result

        Dim result As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim sqlConnection As New SqlClient.SqlConnection
        Dim dataReader As IDataReader = Nothing
        ' Reassigned for each row, so every row becomes its own AccountProperty instance.
        Dim currentProperty As AccountProperty = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperties", "Attempting to retrieve Account Properties from the database.")
        sqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperties", String.Format("Executing stored procedure AccountPropertiesGet with parameters (@AccountId: {0}).", AccountId))
            Dim retval As Integer = Helm4DB.AccountPropertiesGet(sqlConnection, AccountId, dataReader)

            If retval = 0 Then

                ' Rows are added in the order the stored procedure returns them, and each date is
                ' rebuilt from UTC ticks as in GetAccountProperty.
                Do While dataReader.Read

                    currentProperty = New AccountProperty(CStr(dataReader("PropertyName")), _
                                                            CType(CByte(dataReader("PropertyType")), DataTypeEnum), _
                                                            CStr(dataReader("PropertyValue")), _
                                                            CInt(dataReader("AccountId")), _
                                                            New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc), _
                                                            New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc))

                    AccountPropertiesRef.Add(currentProperty)

                Loop

                ' The reader is closed after the loop ends; if a row conversion throws, the
                ' Finally block still disposes it.
                dataReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperties", "The stored procedure AccountPropertiesGet executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Successful, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrieved, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertiesGet")

            End If

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperties", "The stored procedure AccountPropertiesGet failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrievalFailed, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertiesGet")

            For Each myError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
            Next

            ' As in GetAccountProperty, a non-SQL exception is not caught here and leaves the
            ' collection holding only the rows added before it.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Account Properties: {0}", ex.StackTrace)

        Finally

            If Not (dataReader Is Nothing) Then
                dataReader.Dispose()
            End If

            If sqlConnection.State = ConnectionState.Open Then
                sqlConnection.Close()
                sqlConnection.Dispose()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' IsNew selects an insert through AccountPropertyAdd, and otherwise IsDirty selects an update
    ''' through AccountPropertyUpdate. An object with neither flag causes no database call and gets
    ''' back a Result with no response set. After a zero return code both flags are cleared and the
    ''' property's Key is stored on the result, so saving the same unchanged object again does
    ''' nothing.
    ''' </summary>
    Friend Function Save(ByRef AccountPropertyRef As AccountProperty) As SOLTAVIK.Helm.Response.Result

        Dim outputValue As Integer
        Dim result As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim sqlConnection As New SqlClient.SqlConnection
        ' Used only to show the parameter values in the debug log; it is not sent to the database.
        Dim myValues As New System.Text.StringBuilder
        Dim retval As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Account Property data to the database.")

        ' IsNew is tested before IsDirty, so a property that is both new and dirty is inserted,
        ' not updated.
        If AccountPropertyRef.IsNew Then

            sqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try

                myValues.AppendFormat("(@PropertyName: {0}, @AccountId: {1}, ", AccountPropertyRef.Name, AccountPropertyRef.AccountId)
                myValues.AppendFormat("@PropertyType: {0}, @PropertyValue: {1}, ", AccountPropertyRef.Type, AccountPropertyRef.Value)
                ' The insert sends only the creation time; LastModifiedDateUTC is not passed to
                ' AccountPropertyAdd.
                myValues.AppendFormat("@CreationDate: {0})", AccountPropertyRef.CreationDateUTC.Ticks)

                sqlConnection.Open()

                ' Execute the add stored procedure...
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure AccountPropertyAdd with parameters {0}.", myValues.ToString))
                ' Type is sent as an Integer, and the Get methods convert it back through a byte.
                ' Dates are sent as Ticks, matching how the Get methods rebuild them.
                retval = Helm4DB.AccountPropertyAdd(sqlConnection, AccountPropertyRef.Name, AccountPropertyRef.AccountId, CInt(AccountPropertyRef.Type), _
                                                    AccountPropertyRef.Value, AccountPropertyRef.CreationDateUTC.Ticks, outputValue)

                If retval = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountPropertyAdd executed successfully.")
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Successful, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrieved, _
                                       "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertyAdd")

                    result.SetString(AccountPropertyRef.Key)
                    ' Clearing IsNew keeps a later Save from inserting the same row a second time.
                    AccountPropertyRef.IsNew = False
                    AccountPropertyRef.IsDirty = False

                End If

            Catch ex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountPropertyAdd failed with the following exceptions...")
                ' On failure the flags are left as they were, so IsNew stays True and another Save
                ' retries the insert.
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrievalFailed, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertyAdd")

                For Each myError As SqlClient.SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to add an Account Property: {0}", ex.StackTrace)

            Finally

                If sqlConnection.State = ConnectionState.Open Then
                    sqlConnection.Close()
                    sqlConnection.Dispose()
                End If

            End Try

        ElseIf AccountPropertyRef.IsDirty Then

            ' Update path, reached only for an object that is not new but has IsDirty set.
            sqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try

                myValues.AppendFormat("(@PropertyName: {0}, @AccountId: {1}, ", AccountPropertyRef.Name, AccountPropertyRef.AccountId)
                myValues.AppendFormat("@PropertyType: {0}, @PropertyValue: {1}, ", AccountPropertyRef.Type, AccountPropertyRef.Value)
                ' The update sends LastModifiedDateUTC and not CreationDateUTC, so only the
                ' modification time is passed.
                myValues.AppendFormat("@LastModifiedDate: {0})", AccountPropertyRef.LastModifiedDateUTC.Ticks)

                sqlConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure AccountPropertyUpdate with parameters {0}.", myValues.ToString))
                retval = Helm4DB.AccountPropertyUpdate(sqlConnection, AccountPropertyRef.Name, AccountPropertyRef.AccountId, CInt(AccountPropertyRef.Type), _
                                                       AccountPropertyRef.Value, AccountPropertyRef.LastModifiedDateUTC.Ticks, outputValue)

                If retval = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountPropertyUpdate executed successfully.")
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Successful, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrieved, _
                                       "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertyUpdate")

                    result.SetString(AccountPropertyRef.Key)
                    ' IsNew is already False on this path; it is set anyway so that both success
                    ' branches leave the object in the same state.
                    AccountPropertyRef.IsNew = False
                    AccountPropertyRef.IsDirty = False

                End If

            Catch ex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountPropertyUpdate failed with the following exceptions...")
                ' As on the insert path, IsDirty stays True after a failed update, so another Save
                ' retries it.
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrievalFailed, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertyUpdate")

                For Each sqlError As SqlClient.SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to update an Account Property: {0}", ex.StackTrace)

            Finally

                If sqlConnection.State = ConnectionState.Open Then
                    sqlConnection.Close()
                    sqlConnection.Dispose()
                End If

            End Try

        End If

        Return result

    End Function

    ''' <summary>
    ''' Deletes the row that matches the Name and AccountId read from the given object; the object
    ''' itself is not changed. On success the result carries its Key, as Save does.
    ''' </summary>
    Friend Function Delete(ByRef AccountPropertyRef As AccountProperty) As SOLTAVIK.Helm.Response.Result

        Dim outputValue As Integer
        Dim result As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim sqlConnection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Account Property from the database.")
        sqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure AccountPropertyDelete with parameters (@PropertyName: {0}, @AccountId: {1}).", AccountPropertyRef.Name, AccountPropertyRef.AccountId))
            Dim retval As Integer = Helm4DB.AccountPropertyDelete(sqlConnection, AccountPropertyRef.Name, AccountPropertyRef.AccountId, outputValue)

            ' Any non-zero return leaves the result without a response and logs nothing further.
            If retval = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure AccountPropertyDelete executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Successful, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrieved, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertyDelete")
                result.SetString(AccountPropertyRef.Key)

            End If

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure AccountPropertyDelete failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrievalFailed, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertyDelete")

            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Account Property: {0}", ex.StackTrace)

        Finally

            If sqlConnection.State = ConnectionState.Open Then
                sqlConnection.Close()
                sqlConnection.Dispose()
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Removes every property stored for the account in one procedure call. Unlike Delete, it
    ''' places no key on the result.
    ''' </summary>
    Friend Function DeleteAll(ByVal AccountId As Integer) As SOLTAVIK.Helm.Response.Result

        Dim outputValue As Integer
        Dim result As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim sqlConnection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "Attempting to delete Account Properties from the database.")
        sqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Executing stored procedure AccountPropertiesDelete with parameters (@AccountId: {0}).", AccountId))
            ' A zero return is the only case treated as success; any other value leaves the result
            ' with no response set.
            Dim retval As Integer = Helm4DB.AccountPropertiesDelete(sqlConnection, AccountId, outputValue)

            If retval = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure AccountPropertiesDelete executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Successful, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrieved, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertiesDelete")

            End If

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure AccountPropertiesDelete failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, SOLTAVIK.Helm.Response.ResponseStatusDetail.DataRetrievalFailed, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountPropertiesDelete")

            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete Account Properties: {0}", ex.StackTrace)

        Finally

            ' Same cleanup as the other methods: the connection is closed and disposed only if it
            ' was opened.
            If sqlConnection.State = ConnectionState.Open Then
                sqlConnection.Close()
                sqlConnection.Dispose()
            End If

        End Try

        Return result

    End Function

#End Region

End Class
