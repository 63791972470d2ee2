' Loads and stores Module Method records through the Helm4DB stored-procedure wrappers, opening a
' fresh SqlConnection from HelmData's connection string for each call and reporting every outcome
' as a Result. Create builds an unsaved ModuleMethod and hands it to the object's own Save. Save
' here chooses between the ProviderMethodAdd and ProviderMethodUpdate procedures from the object's
' IsNew and IsDirty flags. The two GetMethod overloads read one row, either by numeric id or by
' owner Guid plus name. Dates travel to the database as DateTime ticks and come back as UTC
' DateTime values, so the save and read paths must stay paired.
Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Friend NotInheritable Class ModuleMethodEngine

   ''' <summary>
   ''' Single shared instance handed out by GetInstance; the constructor is Private, so other
   ''' classes cannot create further instances.
   ''' </summary>
   Private Shared _engine As ModuleMethodEngine
   Private Const ClassName As String = "ModuleMethodEngine"
   Private Const ComponentName As String = "SOLTAVIK.Helm.Core.dll"

   Private Sub New()
      Log.Debug(ComponentName, ClassName, "Constructor", "Creating a new object instance.")
   End Sub

   ''' <summary>
   ''' Creates the instance on the first call and returns that same object on every later call.
   ''' </summary>
   Friend Shared Function GetInstance() As ModuleMethodEngine
      If _engine Is Nothing Then
         _engine = New ModuleMethodEngine
      End If
      Return _engine
   End Function

   ''' <summary>
   ''' Returns the Result of ModuleMethodRef.Save. ModuleMethodRef is assigned before that call, so
   ''' the caller receives the new object even when the save reports failure.
   ''' </summary>
   Friend Function Create(ByVal ProviderGuid As Guid, ByVal Name As String, ByVal FriendlyName As String, ByVal IsReadOnly As Boolean, ByRef ModuleMethodRef As ModuleMethod) As Result
      Dim retVal As Result = Nothing
      Dim TimeStamp As DateTime = DateTime.UtcNow
      Log.Debug(ComponentName, ClassName, "Create", "Attempting to create a Module Method.")
      Try
         ' The id is passed as -1, and one captured timestamp fills both dates, so creation and
         ' last-modified start out equal.
         ModuleMethodRef = New ModuleMethod(-1, ProviderGuid, Name, FriendlyName, IsReadOnly, TimeStamp, TimeStamp)
         retVal = ModuleMethodRef.Save
         If retVal.Status = ResponseStatus.Success Then
            Log.Debug(ComponentName, ClassName, "Create", String.Format("Successfully created Module Method (Identity: {0}, Name: {1}).", ModuleMethodRef.MethodId, ModuleMethodRef.Name))
         Else
            Log.Debug(ComponentName, ClassName, "Create", String.Format("Failed to create Module Method {0}.", Name))
         End If
      Catch ex As Exception
         ' Any exception, whether from construction or from Save, becomes a failure Result with
         ' the stack trace in AdvancedErrors instead of propagating to the caller.
         Log.Error(ComponentName, ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Module Method.", ex.Message))
         retVal = New Result
         retVal.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
         retVal.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Module Method: {0}.", ex.StackTrace)
      End Try
      Return retVal
   End Function

   ''' <summary>
   ''' Reads one Module Method by its numeric id. Success is set only when ProviderMethodGet returns
   ''' 0; for any other return code SetResponse is not called, so the Result keeps whatever state a
   ''' new Result starts with. When the procedure succeeds but yields no row, ModuleMethodRef is
   ''' left as the caller passed it and success is still reported.
   ''' </summary>
   Friend Function GetMethod(ByVal ProviderMethodId As Integer, ByRef ModuleMethodRef As ModuleMethod) As Result
      Dim retVal As New Result
      Dim Conn As New SqlConnection
      Dim reader As IDataReader = Nothing
      Dim Response As Integer
      Log.Debug(ComponentName, ClassName, "GetMethod", "Attempting to retrieve a Module Method from the database.")
      Conn.ConnectionString = HelmData.GetInstance.GetConnStr
      Try
         Conn.Open()
         Log.Debug(ComponentName, ClassName, "GetMethod", String.Format("Executing stored procedure ProviderMethodGet with parameters (@ProviderMethodId: {0}).", ProviderMethodId))
         Response = Helm4DB.ProviderMethodGet(Conn, ProviderMethodId, reader)
         If Response = 0 Then
            If reader.Read Then
               ' Columns are read by name and passed straight to the constructor. CreationDate and
               ' LastModifiedDate hold tick counts, which New DateTime(ticks, DateTimeKind.Utc)
               ' turns back into the UTC values that Save wrote as .Ticks.
               ModuleMethodRef = New ModuleMethod(reader("ProviderMethodId"), _
                  reader("ProviderGuid"), _
                  reader("MethodName"), _
                  reader("FriendlyName"), _
                  reader("IsReadOnly"), _
New DateTime(reader("CreationDate"), DateTimeKind.Utc), New DateTime(reader("LastModifiedDate"), DateTimeKind.Utc))
               reader.Close()
            End If
            Log.Debug(ComponentName, ClassName, "GetMethod", "The stored procedure ProviderMethodGet executed successfully.")
            retVal.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ProviderMethodGet")
         End If
      Catch Ex As SqlClient.SqlException
         ' Only SqlException is caught; any other exception leaves the method after the Finally
         ' block has run. Each SqlError is logged separately so that the procedure name and error
         ' number reach the log.
         Log.Error(ComponentName, ClassName, "GetMethod", "The stored procedure ProviderMethodGet failed with the following exceptions...")
         retVal.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
            "storedprocedurename=ProviderMethodGet")
         For Each se As SqlError In Ex.Errors
            Log.Error(ComponentName, ClassName, "GetMethod", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
         Next
         retVal.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Module Method: {0}", Ex.StackTrace)
      Finally
         ' The reader is disposed before the connection is closed, which also covers the no-row
         ' path where reader.Close was never called.
         If Not reader Is Nothing Then
            reader.Dispose()
         End If
         ' Close and Dispose run only when the connection reached the Open state.
         If Conn.State = ConnectionState.Open Then
            Conn.Close()
            Conn.Dispose()
         End If
      End Try
      Return retVal
   End Function

   ''' <summary>
   ''' Looks up a Module Method by owner Guid and method name through ProviderMethodGetByName.
   ''' Unlike the id overload, a successful call with no matching row sets ModuleMethodRef to
   ''' Nothing, so callers can test for Nothing to detect absence while the Result still reports
   ''' success.
   ''' </summary>
   Friend Function GetMethod(ByVal ModuleGuid As Guid, ByVal Name As String, ByRef ModuleMethodRef As ModuleMethod) As Result
      Dim retVal As New Result
      Dim Conn As New SqlConnection
      Dim reader As IDataReader = Nothing
      Dim Response As Integer
      Log.Debug(ComponentName, ClassName, "GetMethod", "Attempting to retrieve a Module Method from the database.")
      Conn.ConnectionString = HelmData.GetInstance.GetConnStr
      Try
         Conn.Open()
         Log.Debug(ComponentName, ClassName, "GetMethod", String.Format("Executing stored procedure ProviderMethodGetByName with parameters (@ProviderGuid: {0}, @MethodName: {1}).", ModuleGuid.ToString(), Name))
         Response = Helm4DB.ProviderMethodGetByName(Conn, ModuleGuid, Name, reader)
         If Response = 0 Then
            If reader.Read Then
               ModuleMethodRef = New ModuleMethod(reader("ProviderMethodId"), _
                  reader("ProviderGuid"), _
                  reader("MethodName"), _
                  reader("FriendlyName"), _
                  reader("IsReadOnly"), _
New DateTime(reader("CreationDate"), DateTimeKind.Utc), New DateTime(reader("LastModifiedDate"), DateTimeKind.Utc))
               reader.Close()
            Else
               ModuleMethodRef = Nothing
            End If
            Log.Debug(ComponentName, ClassName, "GetMethod", "The stored procedure ProviderMethodGetByName executed successfully.")
            retVal.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ProviderMethodGetByName")
         End If
      Catch Ex As SqlClient.SqlException
         Log.Error(ComponentName, ClassName, "GetMethod", "The stored procedure ProviderMethodGetByName failed with the following exceptions...")
         retVal.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
            "storedprocedurename=ProviderMethodGetByName")
         For Each se As SqlError In Ex.Errors
            Log.Error(ComponentName, ClassName, "GetMethod", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
         Next
         retVal.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Module Method: {0}", Ex.StackTrace)
      Finally
         If Not reader Is Nothing Then
            reader.Dispose()
         End If
         If Conn.State = ConnectionState.Open Then
            Conn.Close()
            Conn.Dispose()
         End If
      End Try
      Return retVal
   End Function

   ''' <summary>
   ''' Persists ProviderMethodRef according to its flags. IsNew takes the insert path regardless of
   ''' IsDirty; otherwise IsDirty takes the update path. An object that is neither new nor dirty
   ''' gets a fresh Result with no response set, and the database is not touched. On success the
   ''' Result carries the method id through SetInteger and both flags are cleared, so a second Save
   ''' of the same unchanged object does nothing.
   ''' </summary>
   Friend Function Save(ByRef ProviderMethodRef As ModuleMethod) As Result
      Dim retVal As New Result
      Dim Conn As New SqlConnection
      ' Holds a readable copy of the parameters only for the debug log; the values actually sent
      ' are passed separately to the Helm4DB call.
      Dim SendDataSql As New System.Text.StringBuilder
      Dim NewId, NewVersionId, ReturnValue As Integer
      If ProviderMethodRef.IsNew Then
         Conn.ConnectionString = HelmData.GetInstance.GetConnStr
         Try
            SendDataSql.AppendFormat("(@ProviderGuid: {0}, @MethodName: {1}, ", ProviderMethodRef.ModuleGuid.ToString(), ProviderMethodRef.Name)
            SendDataSql.AppendFormat("@FriendlyName: {0}, @IsReadOnly: {1}, ", ProviderMethodRef.GetFriendlyName(False), ProviderMethodRef.IsReadOnly)
            SendDataSql.AppendFormat("@CreationDate: {0})", ProviderMethodRef.CreationDateUTC.Ticks)
            Conn.Open()
            Log.Debug(ComponentName, ClassName, "Save", String.Format("Executing stored procedure ProviderMethodAdd with parameters {0}.", SendDataSql.ToString))
            ' NewId and NewVersionId are filled by the call, and NewId becomes the integer in the
            ' returned Result. The creation date is sent as ticks, matching the tick columns that
            ' GetMethod reads back.
            ReturnValue = Helm4DB.ProviderMethodAdd(Conn, ProviderMethodRef.ModuleGuid, ProviderMethodRef.Name, ProviderMethodRef.GetFriendlyName(False), ProviderMethodRef.IsReadOnly, ProviderMethodRef.CreationDateUTC.Ticks, NewId, NewVersionId)
            ' A nonzero return code leaves both flags unchanged and the Result without a response,
            ' so the object can be saved again.
            If ReturnValue = 0 Then
               Log.Debug(ComponentName, ClassName, "Save", "The stored procedure ProviderMethodAdd executed successfully.")
               retVal.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                  "storedprocedurename=ProviderMethodAdd")
               retVal.SetInteger(NewId)
               ProviderMethodRef.IsNew = False
               ProviderMethodRef.IsDirty = False
            End If
         Catch ex As SqlException
            Log.Error(ComponentName, ClassName, "Save", "The stored procedure ProviderMethodAdd failed with the following exceptions...")
            retVal.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ProviderMethodAdd")
            For Each se As SqlError In ex.Errors
               Log.Error(ComponentName, ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
            Next
            retVal.AdvancedErrors = String.Format("An exception occurred while attempting to add a Module Method: {0}", ex.StackTrace)
         Finally
            If Conn.State = ConnectionState.Open Then
               Conn.Close()
               Conn.Dispose()
            End If
         End Try
      ElseIf ProviderMethodRef.IsDirty Then
         Conn.ConnectionString = HelmData.GetInstance.GetConnStr
         Try
            ' The update sends only the id, friendly name, read-only flag and last-modified ticks;
            ' the Guid, method name and creation date are not part of this call.
            SendDataSql.AppendFormat("(@ProviderMethodId: {0}, @FriendlyName: {1}, ", ProviderMethodRef.MethodId, ProviderMethodRef.GetFriendlyName(False))
            SendDataSql.AppendFormat("@IsReadOnly: {0}, @LastModifiedDate: {1})", ProviderMethodRef.IsReadOnly, ProviderMethodRef.LastModifiedDateUTC.Ticks)
            Conn.Open()
            Log.Debug(ComponentName, ClassName, "Save", String.Format("Executing stored procedure ProviderMethodUpdate with parameters {0}.", SendDataSql.ToString))
            ReturnValue = Helm4DB.ProviderMethodUpdate(Conn, ProviderMethodRef.MethodId, ProviderMethodRef.GetFriendlyName(False), ProviderMethodRef.IsReadOnly, ProviderMethodRef.LastModifiedDateUTC.Ticks, NewVersionId)
            If ReturnValue = 0 Then
               Log.Debug(ComponentName, ClassName, "Save", "The stored procedure ProviderMethodUpdate executed successfully.")
               retVal.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                  "storedprocedurename=ProviderMethodUpdate")
               ' The existing MethodId is returned here, so callers read the id from the Result
               ' the same way on both the insert and update paths.
               retVal.SetInteger(ProviderMethodRef.MethodId)
               ProviderMethodRef.IsNew = False
               ProviderMethodRef.IsDirty = False
            End If
         Catch ex As SqlException
            Log.Error(ComponentName, ClassName, "Save", "The stored procedure ProviderMethodUpdate failed with the following exceptions...")
            retVal.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
               "storedprocedurename=ProviderMethodUpdate")
            For Each se As SqlError In ex.Errors
               Log.Error(ComponentName, ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", se.Procedure, se.Number, se.Message))
            Next
            retVal.AdvancedErrors = String.Format("An exception occurred while attempting to update a Module Method: {0}", ex.StackTrace)
         Finally
            If Conn.State = ConnectionState.Open Then
               Conn.Close()
               Conn.Dispose()
            End If
         End Try
      End If
      Return retVal
   End Function

End Class
