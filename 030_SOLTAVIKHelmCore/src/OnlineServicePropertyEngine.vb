' Reads, inserts, updates and deletes online service property records through stored procedures,
' and keeps a keyed in-memory list of the loaded records. Each data method builds its own
' SqlConnection from the HelmData connection string and calls one Helm4DB procedure wrapper. A
' return code of 0 counts as success and fills in a Result; SqlExceptions are logged error by
' error and turned into a stored-procedure failure Result. Dates travel as Int64 tick counts and
' are rebuilt as UTC dates on read. Create stamps a new object and hands it to the object's own
' Save, and the engine's Save picks insert or update from the IsNew and IsDirty flags. The list
' looks in its own entries first and only calls GetProperty on a miss.
Imports System.Text
Imports SOLTAVIK.Base
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Licensing

Friend NotInheritable Class OnlineServicePropertyEngine
   ''' <summary>
   ''' Passed as the class argument of every Log call in this class, so log lines can be filtered by
   ''' class.
   ''' </summary>
   Private Const CLASS_NAME As String = "OnlineServicePropertyEngine"

   ''' <summary>
   ''' A Shared constructor runs once per application domain, before the first shared member is
   ''' used, so this message is logged once and not once per call.
   ''' </summary>
   Shared Sub New()
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
   End Sub

#Region "Create, Get, Save, Delete"

   ''' <summary>
   ''' Builds a property in memory, marks it new and saves it, returning the save Result; the new
   ''' object is handed back through OnlineServicePropertyRef.
   ''' </summary>
   Friend Shared Function Create(ByVal PropertyName As String, _
                                 ByVal PropertyType As Base.Enumerators.DataTypeEnum, _
                                 ByVal PropertyValue As String, _
                                 ByVal OnlineServiceId As Integer, _
                                 ByRef OnlineServicePropertyRef As OnlineServiceProperty) As Result

      Dim Result As Result = Nothing
      ' One UTC timestamp feeds both the creation and the last-modified arguments, so a freshly
      ' created property has equal dates. The local shadows VB's Now function inside this method.
      Dim Now As Date = Date.UtcNow

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create an Online Service Property.")

      Try
         ' The ByRef argument is assigned before saving, so the caller still gets the object even
         ' when the save below fails or throws.
         OnlineServicePropertyRef = New OnlineServiceProperty(PropertyName, _
                                                              PropertyType, _
                                                              PropertyValue, _
                                                              OnlineServiceId, _
                                                              Now, _
                                                              Now)

         ' Set before Save; in the engine's Save below, IsNew is the flag that selects the
         ' OnlineServicePropertyAdd branch.
         OnlineServicePropertyRef.IsNew = True

         ' The Result comes from the object's own Save; Create adds no status of its own on this
         ' path.
         Result = OnlineServicePropertyRef.Save()

         If Result.Status = ResponseStatus.Success Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Online Service Property (Name: {0}, Online Service Id: {1}).", _
                                                                     OnlineServicePropertyRef.Name, OnlineServicePropertyRef.OnlineServiceId))
         Else
            ' The failure message logs the arguments, not the object, so it still shows what was
            ' requested.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Online Service Property (Name: {0}, Online Service Id: {1}).", _
                                                                     PropertyName, OnlineServiceId))
         End If
      Catch caughtEx As Exception
         ' Any exception is caught here, not only SqlException. Only its message goes to the log.
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create an Online Service Property.", _
                                                                   caughtEx.Message))

         ' A new Result is needed because Result is still Nothing if the constructor or Save threw
         ' before assigning it.
         Result = New Result
         Result.SetResponse(ResponseStatus.Generic_Exception, _
                            GenericMessages.Generic_Exception, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic")
         ' AdvancedErrors receives the stack trace, not the message, so both the log and the
         ' Result are needed to diagnose a failure.
         Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Online Service Property: {0}.", _
                                               caughtEx.StackTrace)
      End Try

      Return Result
   End Function

   ''' <summary>
   ''' Looks up one property by name and service id. When a row exists, the rebuilt object is
   ''' returned through OnlineServicePropertyRef.
   ''' </summary>
   Friend Shared Function GetProperty(ByVal PropertyName As String, _
                                      ByVal OnlineServiceId As Integer, _
                                      ByRef OnlineServicePropertyRef As OnlineServiceProperty) As Result

      ' Created up front so the Finally path and every early exit return a real object. When the
      ' procedure returns a non-zero code, no branch calls SetResponse and this default Result is
      ' returned.
      Dim Result As New Result
      Dim Connection As New SqlClient.SqlConnection
      Dim DataReader As IDataReader = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperty", "Attempting to retrieve an Online Service Property from the database.")
      ' The connection string is read outside the Try, so an exception from HelmData is not
      ' handled by the SqlException catch below.
      Connection.ConnectionString = HelmData.GetInstance.GetConnStr()

      Try
         Connection.Open()

         Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperty", String.Format("Executing stored procedure OnlineServicePropertyGet with parameters (@PropertyName: {0}, @OnlineServiceId: {1}).", _
                                                                       PropertyName, OnlineServiceId))
         ' The wrapper fills DataReader through its ByRef argument; a return value of 0 is the
         ' only code treated as success.
         If (Helm4DB.OnlineServicePropertyGet(Connection, _
                                              PropertyName, _
                                              OnlineServiceId, _
                                              DataReader) = 0) Then

            ' At most one row is read. When no row comes back, OnlineServicePropertyRef keeps
            ' whatever the caller passed in, yet the Result is still set to Success; Entry checks
            ' for Nothing for this reason.
            If DataReader.Read Then

               ' PropertyType is converted to a Byte and then to the enum. The stored dates are
               ' Int64 ticks, so 621355968000000000 becomes 1970-01-01 00:00 UTC. Cast failures
               ' here are not SqlExceptions and pass through to the caller after Finally runs.
               OnlineServicePropertyRef = New OnlineServiceProperty(CType(DataReader.Item("PropertyName"), String), _
                                                                    CType(CByte(DataReader.Item("PropertyType")), Base.Enumerators.DataTypeEnum), _
                                                                    CType(DataReader.Item("PropertyValue"), String), _
                                                                    CType(DataReader.Item("OnlineServiceId"), Integer), _
                                                                    New Date(CLng(DataReader.Item("CreationDate")), DateTimeKind.Utc), _
                                                                    New Date(CLng(DataReader.Item("LastModifiedDate")), DateTimeKind.Utc))

               ' Closed only when a row was read; the Finally block disposes the reader in every
               ' case.
               DataReader.Close()
            End If

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperty", "The stored procedure OnlineServicePropertyGet executed successfully.")

            Result.SetResponse(ResponseStatus.Success, _
                               GenericMessages.Generic_Success, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=OnlineServicePropertyGet")
         End If
      Catch caughtEx As SqlClient.SqlException
         ' Only SqlException is handled. Any other exception leaves the method after the Finally
         ' cleanup.
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperty", "The stored procedure OnlineServicePropertyGet failed with the following exceptions...")

         Result.SetResponse(ResponseStatus.Generic_Exception, _
                            GenericMessages.Stored_Procedure_Exception, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic", _
                            "storedprocedurename=OnlineServicePropertyGet")

         ' A single SqlException can carry several SqlError entries, and each is logged with its
         ' procedure, number and message.
         For Each Err As SqlClient.SqlError In caughtEx.Errors
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                          Err.Procedure, Err.Number, Err.Message))
         Next

         Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Online Service Property: {0}", _
                                               caughtEx.StackTrace)
      Finally
         ' DataReader stays Nothing if Open or the wrapper failed before assigning it, so it is
         ' checked before disposal.
         If Not DataReader Is Nothing Then
            DataReader.Dispose()
         End If

         ' Close and Dispose run only for an open connection. If Open threw, the state is not Open
         ' and neither call runs.
         If Connection.State = ConnectionState.Open Then
            Connection.Close()
            Connection.Dispose()
         End If
      End Try

      Return Result
   End Function

   ''' <summary>
   ''' Loads every property of one online service into the list the caller supplies. Rows are
   ''' appended, existing entries are kept, and the list must already exist.
   ''' </summary>
   Friend Shared Function GetProperties(ByVal OnlineServiceId As Integer, _
                                       ByRef OnlineServicePropertiesRef As OnlineServicePropertyList) As Result

      Dim Result As New Result
      Dim Connection As New SqlClient.SqlConnection
      Dim DataReader As IDataReader = Nothing
      ' Reused for each row. Every iteration assigns a new instance, so entries already added are
      ' not overwritten.
      Dim [Property] As OnlineServiceProperty = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", "Attempting to retrieve Online Service Properties from the database.")
      Connection.ConnectionString = HelmData.GetInstance.GetConnStr()

      Try
         Connection.Open()

         Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", String.Format("Executing stored procedure OnlineServicePropertiesGet with parameters (@OnlineServiceId: {0}).", _
                                                                         OnlineServiceId))
         ' Same success convention as GetProperty: the DataReader comes back through the ByRef
         ' argument, and a result of 0 means success.
         If (Helm4DB.OnlineServicePropertiesGet(Connection, _
                                                OnlineServiceId, _
                                                DataReader) = 0) Then

            ' Each row becomes one list entry. Zero rows still end in Success with the list
            ' unchanged.
            While DataReader.Read

               ' Same column mapping as GetProperty, including the tick-to-UTC conversion of both
               ' dates.
               [Property] = New OnlineServiceProperty(CType(DataReader.Item("PropertyName"), String), _
                                                      CType(CByte(DataReader.Item("PropertyType")), Base.Enumerators.DataTypeEnum), _
                                                      CType(DataReader.Item("PropertyValue"), String), _
                                                      CType(DataReader.Item("OnlineServiceId"), Integer), _
                                                      New Date(CLng(DataReader.Item("CreationDate")), DateTimeKind.Utc), _
                                                      New Date(CLng(DataReader.Item("LastModifiedDate")), DateTimeKind.Utc))

               ' Adding goes through the inherited HelmObjectList, so duplicate handling is
               ' whatever that base class does.
               OnlineServicePropertiesRef.Add([Property])
            End While

            DataReader.Close()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", "The stored procedure OnlineServicePropertiesGet executed successfully.")

            Result.SetResponse(ResponseStatus.Success, _
                               GenericMessages.Generic_Success, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=OnlineServicePropertiesGet")
         End If
      Catch caughtEx As SqlClient.SqlException
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", "The stored procedure OnlineServicePropertiesGet failed with the following exceptions...")

         Result.SetResponse(ResponseStatus.Generic_Exception, _
                            GenericMessages.Stored_Procedure_Exception, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic", _
                            "storedprocedurename=OnlineServicePropertiesGet")

         For Each Err As SqlClient.SqlError In caughtEx.Errors
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                            Err.Procedure, Err.Number, Err.Message))
         Next

         ' Unlike the single-item error, this message also records the service id that was being
         ' loaded.
         Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Online Service Properties for Online Service Id {0}: {1}", _
                                               OnlineServiceId, caughtEx.StackTrace)
      Finally
         If Not DataReader Is Nothing Then
            DataReader.Dispose()
         End If

         If Connection.State = ConnectionState.Open Then
            Connection.Close()
            Connection.Dispose()
         End If
      End Try

      Return Result
   End Function

   ''' <summary>
   ''' Persists one property. IsNew leads to an insert, otherwise IsDirty leads to an update. When
   ''' neither flag is set, no connection is opened and a fresh Result is returned with no
   ''' SetResponse call.
   ''' </summary>
   Friend Shared Function Save(ByRef OnlineServicePropertyRef As OnlineServiceProperty) As Result

      Dim Result As New Result
      Dim Connection As New SqlClient.SqlConnection
      ' Used only to build the parameter text for the debug log; the wrapper receives the values
      ' directly.
      Dim ParameterList As New StringBuilder()
      ' Receives an output value from the wrappers but is not read afterwards in this method.
      Dim HelmObjectId As Integer

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Online Service Property data to the database.")

      ' IsNew is tested first, so an object that is both new and dirty is inserted, not updated.
      If OnlineServicePropertyRef.IsNew Then
         Connection.ConnectionString = HelmData.GetInstance.GetConnStr()

         Try
            ' The logged text shows the creation date as raw ticks, the same form that is sent to
            ' the database.
            ParameterList.AppendFormat("(@PropertyName: {0}, @OnlineServiceId: {1}, ", OnlineServicePropertyRef.Name, OnlineServicePropertyRef.OnlineServiceId)
            ParameterList.AppendFormat("@PropertyType: {0}, @PropertyValue: {1}, ", OnlineServicePropertyRef.Type, OnlineServicePropertyRef.Value)
            ParameterList.AppendFormat("@CreationDate: {0})", OnlineServicePropertyRef.CreationDateUTC.Ticks)

            Connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure OnlineServicePropertyAdd with parameters {0}.", _
                                                                   ParameterList.ToString))
            ' The insert sends CreationDateUTC ticks only; LastModifiedDateUTC is not passed to
            ' this procedure.
            If (Helm4DB.OnlineServicePropertyAdd(Connection, _
                                                 OnlineServicePropertyRef.Name, _
                                                 OnlineServicePropertyRef.OnlineServiceId, _
                                                 OnlineServicePropertyRef.Type, _
                                                 OnlineServicePropertyRef.Value, _
                                                 OnlineServicePropertyRef.CreationDateUTC.Ticks, _
                                                 HelmObjectId) = 0) Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServicePropertyAdd executed successfully.")

               Result.SetResponse(ResponseStatus.Success, _
                                  GenericMessages.Generic_Success, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic", _
                                  "storedprocedurename=OnlineServicePropertyAdd")

               ' On success the Result carries the object's Key as its string value.
               Result.SetString(OnlineServicePropertyRef.Key)

               ' Both flags are cleared only after a successful call, so a failed or non-zero save
               ' leaves the object marked for another attempt.
               OnlineServicePropertyRef.IsNew = False
               OnlineServicePropertyRef.IsDirty = False
            End If
         Catch caughtEx As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServicePropertyAdd failed with the following exceptions...")

            Result.SetResponse(ResponseStatus.Generic_Exception, _
                               GenericMessages.Stored_Procedure_Exception, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=OnlineServicePropertyAdd")

            For Each Err As SqlClient.SqlError In caughtEx.Errors
               Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                      Err.Procedure, Err.Number, Err.Message))
            Next

            Result.AdvancedErrors = String.Format("An exception occurred while attempting to add an Online Service Property: {0}", _
                                                  caughtEx.StackTrace)
         Finally
            If Connection.State = ConnectionState.Open Then
               Connection.Close()
               Connection.Dispose()
            End If
         End Try

      ElseIf OnlineServicePropertyRef.IsDirty Then
         ' The update branch opens its own connection in the same way as the insert branch.
         Connection.ConnectionString = HelmData.GetInstance.GetConnStr()

         Try
            ParameterList.AppendFormat("(@PropertyName: {0}, @OnlineServiceId: {1}, ", OnlineServicePropertyRef.Name, OnlineServicePropertyRef.OnlineServiceId)
            ParameterList.AppendFormat("@PropertyType: {0}, @PropertyValue: {1}, ", OnlineServicePropertyRef.Type, OnlineServicePropertyRef.Value)
            ' The update sends LastModifiedDateUTC as it currently stands on the object; this
            ' method does not refresh that value before saving.
            ParameterList.AppendFormat("@LastModifiedDate: {0})", OnlineServicePropertyRef.LastModifiedDateUTC.Ticks)

            Connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure OnlineServicePropertyUpdate with parameters {0}.", _
                                                                   ParameterList.ToString))
            ' The same name and service id pair that identifies the row on reads is passed along
            ' with the new type, value and date.
            If (Helm4DB.OnlineServicePropertyUpdate(Connection, _
                                                    OnlineServicePropertyRef.Name, _
                                                    OnlineServicePropertyRef.OnlineServiceId, _
                                                    OnlineServicePropertyRef.Type, _
                                                    OnlineServicePropertyRef.Value, _
                                                    OnlineServicePropertyRef.LastModifiedDateUTC.Ticks, _
                                                    HelmObjectId) = 0) Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServicePropertyUpdate executed successfully.")

               Result.SetResponse(ResponseStatus.Success, _
                                  GenericMessages.Generic_Success, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic", _
                                  "storedprocedurename=OnlineServicePropertyUpdate")

               ' As with the insert, a successful update puts the object's Key into the Result
               ' string.
               Result.SetString(OnlineServicePropertyRef.Key)

               ' Clearing IsNew here as well leaves the object in the saved state whichever branch
               ' ran.
               OnlineServicePropertyRef.IsNew = False
               OnlineServicePropertyRef.IsDirty = False
            End If
         Catch caughtEx As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServicePropertyUpdate failed with the following exceptions...")

            Result.SetResponse(ResponseStatus.Generic_Exception, _
                               GenericMessages.Stored_Procedure_Exception, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=OnlineServicePropertyUpdate")

            For Each Err As SqlClient.SqlError In caughtEx.Errors
               Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                      Err.Procedure, Err.Number, Err.Message))
            Next

            Result.AdvancedErrors = String.Format("An exception occurred while attempting to update an Online Service Property: {0}", _
                                                  caughtEx.StackTrace)
         Finally
            If Connection.State = ConnectionState.Open Then
               Connection.Close()
               Connection.Dispose()
            End If
         End Try

      End If

      Return Result
   End Function

   ''' <summary>
   ''' Removes the row identified by the object's name and service id. The object is not reassigned
   ''' and its flags are left unchanged, so it can still be re-saved.
   ''' </summary>
   Friend Shared Function Delete(ByRef OnlineServicePropertyRef As OnlineServiceProperty) As Result

      Dim Result As New Result
      Dim Connection As New SqlClient.SqlConnection
      Dim HelmObjectId As Integer

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete an Online Service Property from the database.")
      Connection.ConnectionString = HelmData.GetInstance.GetConnStr()

      Try
         'open a connection to the database
         Connection.Open()

         Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure OnlineServicePropertyDelete with parameters (@PropertyName: {0}, @OnlineServiceId: {1}).", _
                                                                  OnlineServicePropertyRef.Name, OnlineServicePropertyRef.OnlineServiceId))
         ' Only the name and service id are sent; no other field takes part in choosing the row to
         ' delete.
         If (Helm4DB.OnlineServicePropertyDelete(Connection, _
                                                 OnlineServicePropertyRef.Name, _
                                                 OnlineServicePropertyRef.OnlineServiceId, _
                                                 HelmObjectId) = 0) Then

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure OnlineServicePropertyDelete executed successfully.")

            Result.SetResponse(ResponseStatus.Success, _
                               GenericMessages.Generic_Success, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=OnlineServicePropertyDelete")

            ' On success the deleted object's Key is returned in the Result string, as Save does.
            Result.SetString(OnlineServicePropertyRef.Key)
         End If
      Catch caughtEx As SqlClient.SqlException
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure OnlineServicePropertyDelete failed with the following exceptions...")

         Result.SetResponse(ResponseStatus.Generic_Exception, _
                            GenericMessages.Stored_Procedure_Exception, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic", _
                            "storedprocedurename=OnlineServicePropertyDelete")

         For Each Err As SqlClient.SqlError In caughtEx.Errors
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                     Err.Procedure, Err.Number, Err.Message))
         Next

         Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Online Service Property: {0}", _
                                               caughtEx.StackTrace)
      Finally
         If Connection.State = ConnectionState.Open Then
            Connection.Close()
            Connection.Dispose()
         End If
      End Try

      Return Result
   End Function

#End Region

End Class

#Region "Collection Class(es)"

''' ----------------------------------------------------------------------------
''' <summary>
'''   An OnlineServiceProperty collection.
''' </summary>
''' ----------------------------------------------------------------------------
Public NotInheritable Class OnlineServicePropertyList
   Inherits HelmObjectList(Of OnlineServiceProperty)

   ''' <summary>
   ''' Passed as the class argument in this list's log calls.
   ''' </summary>
   Private Const CLASS_NAME As String = "OnlineServicePropertyList"

#Region "Public Methods"

   ''' ----------------------------------------------------------------------------
   ''' <summary>
   '''   Returns the OnlineServiceProperty object identified by the provided parameters.
   ''' </summary>
   ''' <param name="PropertyName">The name of the OnlineServiceProperty object.</param>
   ''' <param name="OnlineServiceId">The OnlineServiceId property of the OnlineServiceProperty object.</param>
   ''' <returns>The requested OnlineServiceProperty object.</returns>
   ''' ----------------------------------------------------------------------------
   Public Function Entry(ByVal PropertyName As String, _
                         ByVal OnlineServiceId As Integer) As OnlineServiceProperty

      ' Stays Nothing on the cached path, because the database is consulted only on a miss.
      Dim Result As Result = Nothing
      Dim [Property] As OnlineServiceProperty = Nothing

      Try
         ' Checks the cache first; a hit fills [Property] through the ByRef argument and skips the
         ' database.
         If Not Contains(PropertyName, OnlineServiceId, [Property]) Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("Online Service Property (Name: {0}, OnlineServiceId: {1}) is not in the collection. Attempting to retrieve the Online Service Property from the database.", _
                                                                    PropertyName, OnlineServiceId))
            ' On a miss, GetProperty fills [Property] directly, and it stays Nothing when no row
            ' exists.
            Result = OnlineServicePropertyEngine.GetProperty(PropertyName, OnlineServiceId, [Property])

            ' Only a successful lookup that actually found a row is cached, so a missing property
            ' is queried again on the next call.
            If (Result.Status = ResponseStatus.Success AndAlso Not [Property] Is Nothing) Then
               Add([Property])
            End If
         End If
      Catch caughtEx As Exception
         ' Exceptions are logged and swallowed; the caller sees only the returned value, which may
         ' be Nothing.
         Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Online Service Property from the collection.", _
                                                                 caughtEx.Message))
      End Try

      ' Returns Nothing when the property is neither cached nor found in the database, or when an
      ' exception occurred before it was assigned.
      Return [Property]
   End Function

   ''' <summary>
   ''' Looks up an entry by name and service id, filling OnlineServicePropertyRef on a hit.
   ''' </summary>
   Public Overloads Function Contains(ByVal PropertyName As String, _
                                      ByVal OnlineServiceId As Integer, _
                                      ByRef OnlineServicePropertyRef As OnlineServiceProperty) As Boolean

      ' The lookup key is the name, a pipe and the id, so name "Timeout" with id 42 is looked up
      ' as "Timeout|42".
      Return MyBase.Contains(PropertyName & "|" & OnlineServiceId, OnlineServicePropertyRef)
   End Function

#End Region

End Class

#End Region
