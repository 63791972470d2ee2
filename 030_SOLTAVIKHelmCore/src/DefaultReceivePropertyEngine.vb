' Reads and writes default receive properties, addressed by property name, plugin Guid and account
' id, through Helm4DB stored procedure calls, and reports every outcome as a Result. Callers get
' one shared instance from GetInstance. Create builds a property object and saves it through the
' object's own Save. GetProperties, GetProperty, Save, Delete and DeleteAll each open their own
' SqlConnection from the HelmData connection string when they reach the database, and close it in
' a Finally block. Dates cross the database boundary as Long tick counts and are rebuilt as UTC
' values on read. A call succeeds only when Helm4DB returns 0; SQL errors are logged one by one
' before a failure response is set.
Imports System.Data.SqlClient
Imports System.Text

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Friend NotInheritable Class DefaultReceivePropertyEngine

#Region "Private Members"

    ''' <summary>
    ''' Holds the single instance handed out by GetInstance. It stays Nothing until the first call,
    ''' and no other code in the class assigns it.
    ''' </summary>
    Private Shared _engine As DefaultReceivePropertyEngine
    ''' <summary>
    ''' Passed as the class argument of every log call from this engine.
    ''' </summary>
    Private Const ClassName As String = "DefaultReceivePropertyEngine"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Private, so new instances can only come from GetInstance. This debug line is written only
    ''' when GetInstance finds no instance yet.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Builds the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As DefaultReceivePropertyEngine
        If _engine Is Nothing Then
            _engine = New DefaultReceivePropertyEngine()
        End If

        Return _engine
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Builds a new property whose creation and last-modified dates are the same UTC moment, marks
    ''' it new and saves it. DefaultReceivePropertyRef is assigned before saving, so the caller gets
    ''' the object back even when saving fails or throws. Any exception, not only SqlException, is
    ''' caught here and becomes a Failure result with code 1, with the stack trace in
    ''' AdvancedErrors.
    ''' </summary>
    Friend Function Create(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Int32, ByVal PropertyValue As String, ByRef DefaultReceivePropertyRef As DefaultReceiveProperty) As Result
        Dim result As Result = Nothing
        ' Read once so both dates get exactly the same value, rather than two slightly different
        ' clock readings.
        Dim dt = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Default Receive Property.")

        Try
            DefaultReceivePropertyRef = New DefaultReceiveProperty(PropertyName, PluginGuid, AccountId, PropertyValue, dt, dt)
            ' In this engine's Save, IsNew selects the DefaultReceivePropertyAdd branch ahead of
            ' the update branch.
            DefaultReceivePropertyRef.IsNew = True

            result = DefaultReceivePropertyRef.Save()

            ' The Result returned by Save only decides which log line is written; it is returned
            ' unchanged either way.
            If result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Default Receive Property {0} for Account Id {1}.", DefaultReceivePropertyRef.Name, DefaultReceivePropertyRef.AccountId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Default Receive Property {0} for Account Id {1}.", PropertyName, AccountId))
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Default Receive Property.", ex.Message))

            ' A fresh Result replaces anything Save may have produced before the exception.
            result = New Result()
            result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Default Receive Property: {0}.", ex.StackTrace)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Appends every row returned by DefaultReceivePropertiesGet for the plugin and account to
    ''' DefaultReceivePropertiesRef. That collection must already exist, because Add is called on
    ''' it, and it is not cleared first. Zero rows still give Success with code 2. A nonzero return
    ''' code leaves result as constructed, with no SetResponse call and nothing added.
    ''' </summary>
    Friend Function GetProperties(ByVal PluginGuid As Guid, ByVal AccountId As Int32, ByRef DefaultReceivePropertiesRef As DefaultReceivePropertyCollection) As Result
        Dim result As Result = New Result()
        Dim SqlConn As New SqlConnection
        Dim dr As IDataReader = Nothing
        Dim DefaultReceiveProperty As DefaultReceiveProperty = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "Attempting to retrieve Default Receive Properties from the database.")

        SqlConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            SqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Executing stored procedure DefaultReceivePropertiesGet with parameters (@PluginGuid: {0}, @AccountId: {1}).", PluginGuid.ToString(), AccountId))

            ' dr is filled through the ByRef argument and is read only when the return code is 0.
            Dim iRetCode As Int32 = Helm4DB.DefaultReceivePropertiesGet(SqlConn, PluginGuid, AccountId, dr)

            If iRetCode = 0 Then
                Do While dr.Read
                    ' Each column is read by name and cast with CType. A DBNull value makes the
                    ' cast throw InvalidCastException, which the SqlException handler below does
                    ' not catch, so it reaches the caller after the Finally block runs.
                    Dim PropertyName As String = CType(dr("PropertyName"), String)
                    Dim PluginGuidFromDb As Guid = CType(dr("PluginGuid"), Guid)
                    Dim AccountIdFromDb As Int32 = CType(dr("AccountId"), Int32)
                    Dim PropertyValue As String = CType(dr("Value"), String)
                    ' Stored tick counts become UTC DateTime values. For example, 864000000000
                    ' ticks (ten million ticks per second times 86400 seconds) is exactly one day
                    ' after DateTime.MinValue.
                    Dim CreationDate As DateTime = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                    Dim LastModifiedDate As DateTime = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)

                    DefaultReceiveProperty = New DefaultReceiveProperty(PropertyName, PluginGuidFromDb, AccountIdFromDb, PropertyValue, CreationDate, LastModifiedDate)

                    DefaultReceivePropertiesRef.Add(DefaultReceiveProperty)
                Loop

                dr.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure DefaultReceivePropertiesGet executed successfully.")
                ' The Success response with code 2 is set only after the whole loop has run and
                ' the reader is closed.
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertiesGet")
            End If
        Catch SqlEx As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure DefaultReceivePropertiesGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertiesGet")
            For Each e As SqlError In SqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Default Receive Properties: {0}", SqlEx.StackTrace)
        Finally
            ' Runs on success and failure alike; the reader is disposed before the connection is
            ' closed.
            If Not dr Is Nothing Then dr.Dispose()

            ' Close and Dispose run only when the connection actually reached the Open state.
            If SqlConn.State = ConnectionState.Open Then
                SqlConn.Close()
                SqlConn.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads at most one row. If DefaultReceivePropertyGet returns no row,
    ''' DefaultReceivePropertyRef keeps whatever the caller passed in, while the result is still
    ''' Success with code 2. Callers therefore have to check the reference as well as the status.
    ''' </summary>
    Friend Function GetProperty(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Int32, ByRef DefaultReceivePropertyRef As DefaultReceiveProperty) As Result
        Dim result As Result = New Result()
        Dim SqlConn As New SqlConnection
        Dim dr As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "Attempting to retrieve a Default Receive Property from the database.")

        SqlConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            SqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Executing stored procedure DefaultReceivePropertyGet with parameters (@PropertyName: {0}, @PluginGuid: {1}, @AccountId: {2}).", PropertyName, PluginGuid.ToString(), AccountId))

            Dim iRetCode As Int32 = Helm4DB.DefaultReceivePropertyGet(SqlConn, PropertyName, PluginGuid, AccountId, dr)

            If iRetCode = 0 Then
                ' Only the first row is used; any further rows are ignored.
                If dr.Read Then
                    DefaultReceivePropertyRef = New DefaultReceiveProperty(CType(dr("PropertyName"), String), CType(dr("PluginGuid"), Guid), CType(dr("AccountId"), Int32), CType(dr("Value"), String), New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc))

                    dr.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure DefaultReceivePropertyGet executed successfully.")
                ' Set whether or not a row was found, as long as the return code is 0.
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertyGet")
            End If
        Catch SqlEx As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure DefaultReceivePropertyGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertyGet")
            For Each e As SqlError In SqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Default Receive Property: {0}", SqlEx.StackTrace)
        Finally
            If Not dr Is Nothing Then dr.Dispose()

            If SqlConn.State = ConnectionState.Open Then
                SqlConn.Close()
                SqlConn.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Chooses insert or update from the object's flags: IsNew wins over IsDirty. When neither flag
    ''' is set, no stored procedure runs and result is returned as constructed. On success the
    ''' property's Key goes into the result and both flags are cleared. On failure the flags stay
    ''' set, so a later Save attempts the same operation again.
    ''' </summary>
    Friend Function Save(ByRef DefaultReceivePropertyRef As DefaultReceiveProperty) As Result
        Dim result As Result = New Result()
        Dim SqlConn As New SqlConnection
        ' sb only builds the parameter text for the debug log; the stored procedure receives the
        ' values directly.
        Dim sb As New StringBuilder
        ' Receives the output value from the Add or Update call; this method does not read it
        ' afterwards.
        Dim iOut As Int32

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Default Receive Property data to the database.")

        If DefaultReceivePropertyRef.IsNew Then
            SqlConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                sb.AppendFormat("(@PropertyName: {0}, @PluginGuid: {1}, ", DefaultReceivePropertyRef.Name, DefaultReceivePropertyRef.PluginGuid.ToString)
                sb.AppendFormat("@AccountId: {0}, @Value: {1}, ", DefaultReceivePropertyRef.AccountId, DefaultReceivePropertyRef.Value)
                ' The insert sends CreationDateUTC as ticks; LastModifiedDateUTC is not passed on
                ' this path.
                sb.AppendFormat("@CreationDate: {0})", DefaultReceivePropertyRef.CreationDateUTC.Ticks)

                SqlConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure DefaultReceivePropertyAdd with parameters {0}.", sb.ToString))

                Dim iRetCode As Int32 = Helm4DB.DefaultReceivePropertyAdd(SqlConn, DefaultReceivePropertyRef.Name, DefaultReceivePropertyRef.PluginGuid, DefaultReceivePropertyRef.AccountId, DefaultReceivePropertyRef.Value, DefaultReceivePropertyRef.CreationDateUTC.Ticks, iOut)

                If iRetCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure DefaultReceivePropertyAdd executed successfully.")
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertyAdd")
                    result.SetString(DefaultReceivePropertyRef.Key)
                    ' Clearing both flags makes a second Save do nothing until IsNew or IsDirty is
                    ' set again.
                    DefaultReceivePropertyRef.IsNew = False
                    DefaultReceivePropertyRef.IsDirty = False
                End If
            Catch SqlEx As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure DefaultReceivePropertyAdd failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertyAdd")
                For Each e As SqlError In SqlEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
                Next
                result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Default Receive Property: {0}", SqlEx.StackTrace)
            Finally
                If SqlConn.State = ConnectionState.Open Then
                    SqlConn.Close()
                    SqlConn.Dispose()
                End If
            End Try
        ElseIf DefaultReceivePropertyRef.IsDirty Then
            ' Update path, reached only for objects that are not new and are marked dirty.
            SqlConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                sb.AppendFormat("(@PropertyName: {0}, @PluginGuid: {1}, ", DefaultReceivePropertyRef.Name, DefaultReceivePropertyRef.PluginGuid.ToString)
                sb.AppendFormat("@AccountId: {0}, @Value: {1}, ", DefaultReceivePropertyRef.AccountId, DefaultReceivePropertyRef.Value)
                ' The update sends LastModifiedDateUTC as ticks and not the creation date. This
                ' method does not change that date itself, so whatever value the object holds is
                ' what gets stored.
                sb.AppendFormat("@LastModifiedDate: {0})", DefaultReceivePropertyRef.LastModifiedDateUTC.Ticks)

                SqlConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure DefaultReceivePropertyUpdate with parameters {0}.", sb.ToString))

                Dim iRetCode As Int32 = Helm4DB.DefaultReceivePropertyUpdate(SqlConn, DefaultReceivePropertyRef.Name, DefaultReceivePropertyRef.PluginGuid, DefaultReceivePropertyRef.AccountId, DefaultReceivePropertyRef.Value, DefaultReceivePropertyRef.LastModifiedDateUTC.Ticks, iOut)

                If iRetCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure DefaultReceivePropertyUpdate executed successfully.")
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertyUpdate")
                    result.SetString(DefaultReceivePropertyRef.Key)
                    DefaultReceivePropertyRef.IsNew = False
                    DefaultReceivePropertyRef.IsDirty = False
                End If
            Catch SqlEx As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure DefaultReceivePropertyUpdate failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertyUpdate")
                For Each e As SqlError In SqlEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
                Next
                result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Default Receive Property: {0}", SqlEx.StackTrace)
            Finally
                If SqlConn.State = ConnectionState.Open Then
                    SqlConn.Close()
                    SqlConn.Dispose()
                End If
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes the row addressed by the object's name, plugin Guid and account id. The object is
    ''' left as it is, including its IsNew and IsDirty flags, and its Key is placed in the result on
    ''' success.
    ''' </summary>
    Friend Function Delete(ByRef DefaultReceivePropertyRef As DefaultReceiveProperty) As Result
        Dim result As Result = New Result()
        Dim SqlConn As New SqlConnection
        Dim iOut As Int32

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Default Receive Property from the database.")

        SqlConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            SqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure DefaultReceivePropertyDelete with parameters (@PropertyName: {0}, @PluginGuid: {1}, AccountId: {2}).", DefaultReceivePropertyRef.Name, DefaultReceivePropertyRef.PluginGuid.ToString, DefaultReceivePropertyRef.AccountId))

            ' iOut receives the procedure's output value but is not read afterwards.
            Dim iRetCode As Int32 = Helm4DB.DefaultReceivePropertyDelete(SqlConn, DefaultReceivePropertyRef.Name, DefaultReceivePropertyRef.PluginGuid, DefaultReceivePropertyRef.AccountId, iOut)

            If iRetCode = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure DefaultReceivePropertyDelete executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertyDelete")
                ' The key lets callers identify which property was removed, even though the object
                ' itself is unchanged.
                result.SetString(DefaultReceivePropertyRef.Key)
            End If
        Catch SqlEx As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure DefaultReceivePropertyDelete failed with the following exceptions...")
            result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertyDelete")
            For Each e As SqlError In SqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Default Receive Property: {0}", SqlEx.StackTrace)
        Finally
            If SqlConn.State = ConnectionState.Open Then
                SqlConn.Close()
                SqlConn.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes every property for one plugin and account in a single DefaultReceivePropertiesDelete
    ''' call. Unlike Delete, it puts no key in the result on success. A nonzero return code leaves
    ''' result as constructed.
    ''' </summary>
    Friend Function DeleteAll(ByVal PluginGuid As Guid, ByVal AccountId As Int32) As Result
        Dim result As Result = New Result()
        Dim SqlConn As New SqlConnection
        Dim iOut As Int32

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "Attempting to delete Default Receive Properties from the database.")

        SqlConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            SqlConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Executing stored procedure DefaultReceivePropertiesDelete with parameters (@PluginGuid: {0}, @AccountId: {1}).", PluginGuid, AccountId))

            Dim iRetCode As Int32 = Helm4DB.DefaultReceivePropertiesDelete(SqlConn, PluginGuid, AccountId, iOut)

            If iRetCode = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure DefaultReceivePropertiesDelete executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertiesDelete")
            End If
        Catch SqlEx As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure DefaultReceivePropertiesDelete failed with the following exceptions...")
            result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DefaultReceivePropertiesDelete")
            ' Each SqlError is logged on its own line so that multiple errors from one call are
            ' all kept.
            For Each e As SqlError In SqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete Default Receive Properties: {0}", SqlEx.StackTrace)
        Finally
            If SqlConn.State = ConnectionState.Open Then
                SqlConn.Close()
                SqlConn.Dispose()
            End If
        End Try

        Return result
    End Function

#End Region

End Class
