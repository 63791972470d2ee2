' Loads, adds, updates and deletes name/value properties tied to a login id, with each call
' opening its own SqlConnection from the HelmData connection string and running a stored procedure
' through Helm4DB. Callers take the one shared instance from GetInstance, and every operation
' reports its outcome through a returned Result, while loaded objects come back through ByRef
' parameters. Create builds a LoginProperty flagged IsNew and hands it to the object's own Save,
' while this class's Save picks the add or update procedure from the IsNew and IsDirty flags and
' clears both after success. Dates cross the database boundary as Int64 tick counts read back as
' UTC, and SQL failures are logged once per SqlError.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base.Enumerators

Friend NotInheritable Class LoginPropertyEngine
    ''' <summary>
    ''' Holds the single instance handed out by GetInstance; it is Nothing until the first call and
    ''' is then reused for the life of the process.
    ''' </summary>
    Private Shared _engine As LoginPropertyEngine
    Private Const ClassName As String = "LoginPropertyEngine"

    ''' <summary>
    ''' Private so that GetInstance is the only way to obtain an instance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    Friend Shared Function GetInstance() As LoginPropertyEngine
        If _engine Is Nothing Then
            _engine = New LoginPropertyEngine()
        End If

        Return _engine
    End Function

    ''' <summary>
    ''' Builds the property in memory, then persists it and passes back the Result of that save.
    ''' LoginPropertyRef is assigned before saving, so the caller receives the object even when the
    ''' save fails or throws.
    ''' </summary>
    Friend Function Create(ByVal PropertyName As String, ByVal PropertyType As DataTypeEnum, ByVal PropertyValue As String, ByVal LoginId As Integer, ByRef LoginPropertyRef As LoginProperty) As Result
        Dim functionReturnValue As Result = Nothing

        ' One timestamp is taken so the creation and last-modified dates start out identical.
        Dim loginpropertydate As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Login Property.")

        Try
            'Create a new LoginProperty object using the supplied input parameters.
            LoginPropertyRef = New LoginProperty(PropertyName, PropertyType, PropertyValue, LoginId, loginpropertydate, loginpropertydate)

            ' Flags the object as not yet stored, which is the flag this class's Save checks first
            ' to run LoginPropertyAdd instead of LoginPropertyUpdate.
            LoginPropertyRef.IsNew = True

            'Next we save the Login Property.
            functionReturnValue = LoginPropertyRef.Save()

            ' The status only chooses which message is logged; the Result from Save is returned
            ' unchanged either way.
            If functionReturnValue.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Login Property {0} for Login Id {1}).", LoginPropertyRef.Name, LoginPropertyRef.LoginId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Login Property {0}.", PropertyName))
            End If
        Catch exc As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Login Property.", exc.Message))

            ' A fresh Result is needed because, if Save threw, functionReturnValue is still
            ' Nothing at this point.
            functionReturnValue = New Result()
            functionReturnValue.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            functionReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Login Property: {0}.", exc.StackTrace)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Reads one property identified by name and login id. When no row matches, LoginPropertyRef
    ''' keeps whatever value it had and the status is still Success, so callers must test the
    ''' reference rather than the status. When Helm4DB returns a non-zero code, the Result is
    ''' returned as constructed, with no response set.
    ''' </summary>
    Friend Function GetLoginProperty(ByVal PropertyName As String, ByVal LoginId As Integer, ByRef LoginPropertyRef As LoginProperty) As Result
        Dim functionReturnValue As New Result()
        Dim connection As New SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim loginpropertydate As DateTime
        Dim lastmodifieddate As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperty", "Attempting to retrieve a Login Property from the database.")

        ' This runs before the Try, so an exception from GetConnStr leaves the method without any
        ' logging or Finally.
        connection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperty", String.Format("Executing stored procedure LoginPropertyGet with parameters (@PropertyName: {0}, @LoginId: {1}).", PropertyName, LoginId))

            ' Helm4DB signals success with 0 and supplies the open reader through its ByRef
            ' argument, and only then is the reader read.
            If Helm4DB.LoginPropertyGet(connection, PropertyName, LoginId, reader) = 0 Then
                If reader.Read() Then
                    ' The columns hold tick counts of 100 nanoseconds. For example,
                    ' 621355968000000000 becomes 1970-01-01 00:00 UTC, and 0 becomes 0001-01-01.
                    loginpropertydate = New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc)
                    lastmodifieddate = New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc)
                    ' PropertyType is read as a byte before the enum cast, so a stored value above
                    ' 255 raises an OverflowException, which is not a SqlException and escapes
                    ' this method once Finally has run.
                    LoginPropertyRef = New LoginProperty(CStr(reader("PropertyName")), CType(CByte(reader("PropertyType")), DataTypeEnum), CStr(reader("PropertyValue")), CInt(reader("LoginId")), _
                                                         loginpropertydate, _
                                                         lastmodifieddate)
                    ' The reader is closed here only when a row was found; the Finally block
                    ' disposes it on every path.
                    reader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperty", "The stored procedure LoginPropertyGet executed successfully.")

                functionReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertyGet")
            End If
        Catch exc As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperty", "The stored procedure LoginPropertyGet failed with the following exceptions...")

            functionReturnValue.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertyGet")

            For Each dbError As SqlError In exc.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", dbError.Procedure, dbError.Number, dbError.Message))
            Next

            functionReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Login Property: {0}", exc.StackTrace)
        Finally
            ' When Open failed, the state is not Open and nothing is closed here; a reader is
            ' disposed only if Helm4DB assigned one.
            If reader IsNot Nothing Then reader.Dispose()
            If connection.State = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Appends every property of the login to the caller's collection. The collection must already
    ''' exist, because Add is called on it directly, and items already in it are kept. A login with
    ''' no properties leaves it unchanged and still reports Success.
    ''' </summary>
    Friend Function GetLoginProperties(ByVal LoginId As Integer, ByRef LoginPropertiesRef As LoginPropertyCollection) As Result
        Dim functionReturnValue As New Result()
        Dim connection As New SqlConnection
        Dim reader As IDataReader = Nothing
        Dim LoginPropertyRef As LoginProperty = Nothing
        Dim loginpropertydate As DateTime
        Dim lastmodifieddate As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperties", "Attempting to retrieve Login Properties from the database.")

        connection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperties", String.Format("Executing stored procedure LoginPropertiesGet with parameter (@LoginId: {0}).", LoginId))

            ' Each row becomes its own LoginProperty object. The shared local only carries the
            ' current one into Add.
            If Helm4DB.LoginPropertiesGet(connection, LoginId, reader) = 0 Then
                While reader.Read()
                    loginpropertydate = New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc)
                    lastmodifieddate = New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc)
                    LoginPropertyRef = New LoginProperty(CStr(reader("PropertyName")), CType(CByte(reader("PropertyType")), DataTypeEnum), CStr(reader("PropertyValue")), CInt(reader("LoginId")), _
                                                         loginpropertydate, _
                                                         lastmodifieddate)
                    LoginPropertiesRef.Add(LoginPropertyRef)
                End While

                ' Closed once the loop has consumed every row, before the success response is set.
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperties", "The stored procedure LoginPropertiesGet executed successfully.")

                functionReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertiesGet")
            End If
        Catch exc As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperties", "The stored procedure LoginPropertiesGet failed with the following exceptions...")

            functionReturnValue.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertiesGet")

            For Each dbError As SqlError In exc.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", dbError.Procedure, dbError.Number, dbError.Message))
            Next

            ' The login id is included so the failing request can be told apart in the error
            ' detail.
            functionReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Login Properties for Login Id {0}): {1}", LoginId, exc.StackTrace)
        Finally
            If reader IsNot Nothing Then reader.Dispose()
            If connection.State = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Removes every property of one login in a single procedure call. The rows-affected count is
    ''' not checked, so deleting from a login that has no properties still succeeds, and the Result
    ''' carries the login id back through SetInteger.
    ''' </summary>
    Friend Function DeleteAll(ByVal LoginId As Integer) As Result
        Dim functionReturnValue As New Result()
        Dim connection As New SqlConnection()
        Dim rowseffected As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "Attempting to delete Login Properties from the database.")

        connection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Executing stored procedure LoginPropertiesDelete with parameter (@LoginId: {0}).", LoginId))

            If Helm4DB.LoginPropertiesDelete(connection, LoginId, rowseffected) = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure LoginPropertiesDelete executed successfully.")

                functionReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertiesDelete")
                functionReturnValue.SetInteger(LoginId)
            End If
        Catch exc As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure LoginPropertiesDelete failed with the following exceptions...")

            functionReturnValue.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertiesDelete")

            For Each dbError As SqlError In exc.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", dbError.Procedure, dbError.Number, dbError.Message))
            Next

            functionReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to delete Login Properties: {0}", exc.StackTrace)
        Finally
            If connection.State = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Writes the object to the database according to its flags. IsNew is checked first, so a new
    ''' object is always added even if it is also dirty. An object that is neither new nor dirty
    ''' causes no database call and gets the Result as constructed. The flags are cleared only when
    ''' the procedure returns 0, so a failed save leaves the object marked for another attempt.
    ''' </summary>
    Friend Function Save(ByRef LoginPropertyRef As LoginProperty) As Result
        Dim functionReturnValue As New Result()
        Dim connection As New SqlConnection()
        Dim sql As New StringBuilder()
        Dim rowseffected As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Login Property data to the database.")

        If LoginPropertyRef.IsNew Then
            connection.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                ' This builder only produces log text; the values reach the database as separate
                ' arguments to Helm4DB. For Name "Theme" and LoginId 7, the text begins
                ' "(@PropertyName: Theme, @LoginId: 7, ".
                sql.AppendFormat("(@PropertyName: {0}, @LoginId: {1}, ", LoginPropertyRef.Name, LoginPropertyRef.LoginId)
                sql.AppendFormat("@PropertyType: {0}, @PropertyValue: {1}, ", LoginPropertyRef.Type, LoginPropertyRef.Value)
                ' The add path sends only the creation ticks; no last-modified value is passed to
                ' LoginPropertyAdd.
                sql.AppendFormat("@CreationDate: {0})", LoginPropertyRef.CreationDateUTC.Ticks)

                connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure LoginPropertyAdd with parameters {0}.", sql.ToString))

                If Helm4DB.LoginPropertyAdd(connection, LoginPropertyRef.Name, LoginPropertyRef.LoginId, LoginPropertyRef.Type, LoginPropertyRef.Value, LoginPropertyRef.CreationDateUTC.Ticks, rowseffected) = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginPropertyAdd executed successfully.")

                    functionReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertyAdd")
                    ' The object's Key is returned so the caller can identify what was stored.
                    functionReturnValue.SetString(LoginPropertyRef.Key)

                    ' Clearing both flags makes a repeated Save with no further changes a no-op.
                    LoginPropertyRef.IsNew = False
                    LoginPropertyRef.IsDirty = False
                End If
            Catch exc As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginPropertyAdd failed with the following exceptions...")

                functionReturnValue.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertyAdd")

                For Each dbError As SqlError In exc.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", dbError.Procedure, dbError.Number, dbError.Message))
                Next

                functionReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to add a Login Property: {0}", exc.StackTrace)
            Finally
                If connection.State = ConnectionState.Open Then
                    connection.Close()
                    connection.Dispose()
                End If
            End Try
        ElseIf LoginPropertyRef.IsDirty Then
            connection.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                sql.AppendFormat("(@PropertyName: {0}, @LoginId: {1}, ", LoginPropertyRef.Name, LoginPropertyRef.LoginId)
                sql.AppendFormat("@PropertyType: {0}, @PropertyValue: {1}, ", LoginPropertyRef.Type, LoginPropertyRef.Value)
                ' LastModifiedDateUTC is not refreshed here, so whatever value the object already
                ' holds is what gets written.
                sql.AppendFormat("@LastModifiedDate: {0})", LoginPropertyRef.LastModifiedDateUTC.Ticks)

                connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure LoginPropertyUpdate with parameters {0}.", sql.ToString))

                If Helm4DB.LoginPropertyUpdate(connection, LoginPropertyRef.Name, LoginPropertyRef.LoginId, LoginPropertyRef.Type, LoginPropertyRef.Value, LoginPropertyRef.LastModifiedDateUTC.Ticks, rowseffected) = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginPropertyUpdate executed successfully.")

                    functionReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertyUpdate")
                    ' The update path returns the same Key value as the add path, so callers
                    ' handle both outcomes alike.
                    functionReturnValue.SetString(LoginPropertyRef.Key)

                    LoginPropertyRef.IsNew = False
                    LoginPropertyRef.IsDirty = False
                End If
            Catch exc As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginPropertyUpdate failed with the following exceptions...")

                functionReturnValue.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertyUpdate")

                For Each dbError As SqlError In exc.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", dbError.Procedure, dbError.Number, dbError.Message))
                Next

                functionReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to update a Login Property: {0}", exc.StackTrace)
            Finally
                If connection.State = ConnectionState.Open Then
                    connection.Close()
                    connection.Dispose()
                End If
            End Try
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Deletes the single row matched by the object's Name and LoginId. The object itself is
    ''' neither reassigned nor re-flagged, so its IsNew and IsDirty values stay as they were after
    ''' deletion.
    ''' </summary>
    Friend Function Delete(ByRef LoginPropertyRef As LoginProperty) As Result
        Dim functionReturnValue As New Result()
        Dim connection As New SqlConnection()
        Dim rowseffected As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Login Property from the database.")

        connection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure LoginPropertyDelete with parameters (@PropertyName: {0}, @LoginId: {1}).", LoginPropertyRef.Name, LoginPropertyRef.LoginId))

            ' The rows-affected count is ignored, so success is reported even when no row matched.
            If Helm4DB.LoginPropertyDelete(connection, LoginPropertyRef.Name, LoginPropertyRef.LoginId, rowseffected) = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure LoginPropertyDelete executed successfully.")

                functionReturnValue.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertyDelete")
                ' The Key identifies which property the delete targeted.
                functionReturnValue.SetString(LoginPropertyRef.Key)
            End If
        Catch exc As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure LoginPropertyDelete failed with the following exceptions...")

            functionReturnValue.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginPropertyDelete")

            For Each dbError As SqlError In exc.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", dbError.Procedure, dbError.Number, dbError.Message))
            Next

            functionReturnValue.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Login Property: {0}", exc.StackTrace)
        Finally
            If connection.State = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return functionReturnValue
    End Function
End Class
