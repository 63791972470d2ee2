' Stores, reads and removes the link rows that tie a backup service to a service of an online
' service, and reports each stored procedure call to callers as a Result. Create builds a record
' from an online service's service and a backup service definition, marks it new and passes it to
' the record's own Save. The engine's Save then chooses between the add and update procedures from
' the record's IsNew and IsDirty flags, and clears both flags when the call succeeds.
' GetOnlineServiceServiceBackups reads rows back into a collection that the caller supplies, and
' Delete removes a row by its three ids. Each database call runs on a connection opened for that
' call from the shared HelmData connection string, and that connection is closed before the method
' returns.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' All members are Shared, so callers use the class without creating an instance. The only state is
''' the constant that names the class in every log entry.
''' </summary>
Friend NotInheritable Class OnlineServiceServiceBackupEngine


#Region "Member Variables"

	' declare the class name
	Private Const CLASS_NAME As String = "OnlineServiceServiceBackupEngine"

#End Region


#Region "Constructors"

	''' <summary>
	''' A shared constructor runs once, before the first shared member is used, so this entry is
	''' logged once per application domain rather than once per call.
	''' </summary>
	Shared Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
	End Sub

#End Region


#Region "Public Methods"

	' declare ADD function
	Friend Shared Function Create(ByRef OnlineServiceServiceRef As OnlineServiceService, _
									ByRef ServiceBackupRef As ServiceBackup, _
										ByRef OnlineServiceServiceBackupRef As OnlineServiceServiceBackup) As Result
		' Builds a new record from the online service's service and the backup service, saves it,
		' and returns the Result of that save. The object is assigned to the ByRef argument before
		' saving, so the caller holds it even when the save fails. If an exception is raised
		' before the assignment, the argument keeps its earlier value.
		Dim objResult As Result = Nothing

		' This log call is outside the Try, so a Nothing OnlineServiceServiceRef raises a
		' NullReferenceException to the caller instead of producing a failure Result.
		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
					String.Format("Attempting to create an Online Service Service Backup for Online Service Service {0}.", _
									OnlineServiceServiceRef.Key))

		Try

               ' Arguments follow the same positional order as GetOnlineServiceServiceBackups. The
               ' online service's ServiceId therefore lands in the parent-service slot and the
               ' backup's ServiceId in the service slot. Both dates come from separate UtcNow
               ' reads, so they can differ by a few ticks.
               OnlineServiceServiceBackupRef = New OnlineServiceServiceBackup( _
                                                   OnlineServiceServiceRef.OnlineServiceId, _
                                                   ServiceBackupRef.ServiceId, _
                                                   OnlineServiceServiceRef.ServiceId, _
                                                   ServiceBackupRef.ServerId, _
                                                   ServiceBackupRef.Name, _
                                                   ServiceBackupRef.FriendlyName, _
                                                   ServiceBackupRef.ProviderGuid, _
                                                   ServiceBackupRef.ProviderTypeCode, _
                                                   ServiceBackupRef.OnlineServiceType.Code, _
                                                   ServiceBackupRef.Version, _
                                                   ServiceBackupRef.IsInstalled, _
                                                   ServiceBackupRef.ProviderFriendlyName, _
                                                   ServiceBackupRef.IsIpRequired, _
                                                   DateTime.UtcNow, DateTime.UtcNow)

			' IsNew is the flag that the engine's Save below tests to choose the add procedure
			' over the update.
			OnlineServiceServiceBackupRef.IsNew = True

			' The Result of the record's Save is returned unchanged. A non-success status only
			' produces a debug entry here, not an error entry.
			objResult = OnlineServiceServiceBackupRef.Save()

			If objResult.Status = ResponseStatus.Success Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
							String.Format("Successfully created the Online Service Service Backup {0} for Online Service Service {1}.", _
											OnlineServiceServiceBackupRef.Key, OnlineServiceServiceRef.Key))
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
							String.Format("Failed to create the Online Service Service Backup for Online Service Service {0}.", _
											OnlineServiceServiceRef.Key))
			End If

		Catch ex As Exception
			' Any exception ends here, not only a SqlException. The message goes to the log, while
			' the Result carries the stack trace in AdvancedErrors.
			Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
						"Create", String.Format("The exception {0} occurred while attempting to create an Online Service Service Backup.", _
												ex.Message))
			' A fresh Result replaces whatever the save may have returned, so the caller sees only
			' this failure.
			objResult = New Result
			objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Online Service Service Backup: {0}.", ex.StackTrace)
		End Try


		Return objResult

	End Function

	' declare GET function
	Friend Shared Function GetOnlineServiceServiceBackups(ByVal OnlineServiceId As Integer, _
															ByVal ServiceId As Integer, _
																ByRef OnlineServiceServiceBackupsRef As OnlineServiceServiceBackupCollection) As Result

		' Appends each row returned for the given online service id and service id to the caller's
		' collection. That collection must already exist, because only Add is called on it, and
		' items already in it are kept. Only SqlException is caught, so any other error leaves the
		' method after the Finally block has cleaned up.
		Dim objResult As New Result
		Dim objSQLConnection As New SqlClient.SqlConnection
		Dim objSQLException As SqlClient.SqlException
		Dim objSQLError As SqlClient.SqlError
		Dim objReader As IDataReader = Nothing
		Dim objOnlineServiceServiceBackup As OnlineServiceServiceBackup = Nothing
		Dim intReturnCode As Integer

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServiceServiceBackups", _
					"Attempting to retrieve Online Service Service Backups from the database.")

		' set the connection string
		objSQLConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

		Try

			' Open is inside the Try, so a SqlException raised while connecting becomes a failure
			' Result in the same way as a procedure error.
			objSQLConnection.Open()

			' execute the stored procedure
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServiceServiceBackups", _
						String.Format("Executing stored procedure OnlineServiceServiceBackupsGet with parameters (@OnlineServiceId: {0}, @ServiceId: {1}).", _
										OnlineServiceId, ServiceId))

			' The reader comes back through the ByRef argument and is read only when the return
			' code is 0. On any other code no SetResponse call is made, so objResult is returned
			' as newly constructed.
			intReturnCode = Helm4DB.OnlineServiceServiceBackupsGet(objSQLConnection, OnlineServiceId, ServiceId, objReader)

			If intReturnCode = 0 Then

				' Each row becomes one new record object, and rows are appended in the order the
				' reader returns them.
				While objReader.Read

					' add the item to the collection
					Dim OnlineServiceServiceBackupOnlineServiceId As Integer = CInt(objReader("OnlineServiceId"))
					' Apart from ProviderGuid, every column is converted directly. A NULL in any
					' of them makes CInt, CStr or CBool throw InvalidCastException, which the
					' SqlException handler below does not catch.
					Dim OnlineServiceServiceBackupServiceId As Integer = CInt(objReader("ServiceId"))
                       Dim OnlineServiceServiceBackupParentServiceId As Integer = CInt(objReader("ParentServiceId"))
                       Dim OnlineServiceServiceBackupServerId As Integer = CInt(objReader("ServerId"))
                       Dim OnlineServiceServiceBackupName As String = CStr(objReader("Name"))
                       Dim OnlineServiceServiceBackupFriendlyName As String = CStr(objReader("FriendlyName"))
                       ' A NULL ProviderGuid arrives as DBNull and is mapped to Guid.Empty instead
                       ' of failing the cast.
                       Dim tmpProviderGuid As Object = objReader("ProviderGuid")
                       Dim OnlineServiceServiceBackupProviderGuid As Guid
                       If tmpProviderGuid Is Nothing OrElse TypeOf tmpProviderGuid Is DBNull Then
                           OnlineServiceServiceBackupProviderGuid = Guid.Empty
                       Else
                           OnlineServiceServiceBackupProviderGuid = CType(tmpProviderGuid, Guid)
                       End If
                       Dim OnlineServiceServiceBackupProviderTypeCode As Integer = CInt(objReader("ProviderTypeCode"))
                       Dim OnlineServiceServiceBackupOnlineServiceTypeCode As Integer = CInt(objReader("OnlineServiceTypeCode"))
                       ' The ProviderVersion column fills the Version value, the same property
                       ' that Create copies from the backup service.
                       Dim OnlineServiceServiceBackupVersion As String = CStr(objReader("ProviderVersion"))
                       Dim OnlineServiceServiceBackupIsInstalled As Boolean = CBool(objReader("IsInstalled"))
                       Dim OnlineServiceServiceBackupProviderFriendlyName As String = CStr(objReader("ProviderFriendlyName"))
                       Dim OnlineServiceServiceBackupIsIpRequired As Boolean = CBool(objReader("IsIpRequired"))

                       ' Dates are stored as Int64 tick counts and rebuilt as UTC. Save writes
                       ' CreationDateUTC.Ticks, so the value round-trips exactly. For example,
                       ' 864000000000 ticks is one day of 100-nanosecond ticks, giving 0001-01-02
                       ' 00:00 UTC.
                       Dim OnlineServiceServiceBackupCreationDate As New DateTime(CLng(objReader("CreationDate")), DateTimeKind.Utc)
                       Dim OnlineServiceServiceBackupLastModifiedDate As New DateTime(CLng(objReader("LastModifiedDate")), DateTimeKind.Utc)

                       objOnlineServiceServiceBackup = New OnlineServiceServiceBackup( _
                           OnlineServiceServiceBackupOnlineServiceId, _
                           OnlineServiceServiceBackupServiceId, _
                           OnlineServiceServiceBackupParentServiceId, _
                           OnlineServiceServiceBackupServerId, _
                           OnlineServiceServiceBackupName, _
                           OnlineServiceServiceBackupFriendlyName, _
                           OnlineServiceServiceBackupProviderGuid, _
                           OnlineServiceServiceBackupProviderTypeCode, _
                           OnlineServiceServiceBackupOnlineServiceTypeCode, _
                           OnlineServiceServiceBackupVersion, _
                           OnlineServiceServiceBackupIsInstalled, _
                           OnlineServiceServiceBackupProviderFriendlyName, _
                           OnlineServiceServiceBackupIsIpRequired, _
                           OnlineServiceServiceBackupCreationDate, OnlineServiceServiceBackupLastModifiedDate)

                       ' Each record is added as soon as it is built, so if a later row fails to
                       ' convert, the rows already added stay in the caller's collection.
                       OnlineServiceServiceBackupsRef.Add(objOnlineServiceServiceBackup)

                   End While

                   ' The Finally block disposes the reader whether or not this Close was reached.
                   objReader.Close()

                   Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServiceServiceBackups", _
                               "The stored procedure OnlineServiceServiceBackupsGet executed successfully.")

                   objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceBackupsGet")

               End If


           Catch objSQLException

               ' One SqlException can carry several SqlError entries, each with its own procedure,
               ' number and message, so each is logged separately below.
               Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServiceServiceBackups", _
                           "The stored procedure OnlineServiceServiceBackupsGet failed with the following exceptions...")

               objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceBackupsGet")

               For Each objSQLError In objSQLException.Errors

                   Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServiceServiceBackups", _
                               String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                               objSQLError.Procedure, objSQLError.Number, objSQLError.Message))

               Next

               ' The stack trace goes into AdvancedErrors, while the individual error messages go
               ' only to the log.
               objResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Online Service Service Backups: {0}", objSQLException.StackTrace)


           Finally

               ' was a data reader opened?
               If Not objReader Is Nothing Then
                   ' objReader stays Nothing when the procedure fails before assigning it, which
                   ' this check guards against.
                   objReader.Dispose()
               End If

               ' The connection is closed and disposed only if it reached the Open state. If Open
               ' itself failed, neither call runs.
               If objSQLConnection.State = ConnectionState.Open Then
                   objSQLConnection.Close()
                   objSQLConnection.Dispose()
               End If

           End Try


           Return objResult

       End Function

       ' declare SAVE (Insert or Update) function
       Friend Shared Function Save(ByRef OnlineServiceServiceBackupRef As OnlineServiceServiceBackup) As Result

           ' Writes the record with the add procedure when IsNew is set, and with the update
           ' procedure when it is not new but IsDirty. Otherwise it makes no database call and
           ' returns objResult untouched. On success it stores the record key in the Result and
           ' clears both flags, so calling Save again without changes does nothing.
           Dim objResult As New Result
           Dim objSQLConnection As New SqlClient.SqlConnection
           Dim objSQLException As SqlClient.SqlException
           Dim objSQLError As SqlClient.SqlError
           Dim intReturnCode As Integer
           ' Builds only the parameter text for the debug log; the procedure receives the values
           ' directly.
           Dim strParams As New StringBuilder
           Dim intBackupId As Integer

           Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                       "Attempting to save Online Service Service Backup data to the database.")

           ' Is this an insert or update?
           If OnlineServiceServiceBackupRef.IsNew Then

               ' INSERT

               ' set the connection string
               objSQLConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

               Try

                   ' build the parameter string
                   strParams.AppendFormat("(@OnlineServiceId: {0}, @ServiceId: {1}, ", OnlineServiceServiceBackupRef.OnlineServiceId, OnlineServiceServiceBackupRef.ParentServiceId)
                   ' CreationDateUTC is sent as ticks, the same form
                   ' GetOnlineServiceServiceBackups turns back into a UTC DateTime.
                   strParams.AppendFormat("@BackupServiceId: {0}, @CreationDate: {1})", OnlineServiceServiceBackupRef.ServiceId, OnlineServiceServiceBackupRef.CreationDateUTC.Ticks)

                   objSQLConnection.Open()

                   ' execute the stored procedure
                   Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                               String.Format("Executing stored procedure OnlineServiceServiceBackupAdd with parameters {0}.", _
                                               strParams.ToString))

                   ' The record's ParentServiceId is sent as @ServiceId and its ServiceId as
                   ' @BackupServiceId. The row is therefore keyed by the online service, the
                   ' parent service and the backup service.
                   intReturnCode = Helm4DB.OnlineServiceServiceBackupAdd(objSQLConnection, _
                                                                   OnlineServiceServiceBackupRef.OnlineServiceId, _
                                                                   OnlineServiceServiceBackupRef.ParentServiceId, _
                                                                   OnlineServiceServiceBackupRef.ServiceId, _
                                                                   OnlineServiceServiceBackupRef.CreationDateUTC.Ticks, _
                                                                   intBackupId)

                   ' Only a return code of 0 counts as success. Any other code is logged as an
                   ' error, but no SetResponse call is made and IsNew stays True, so a retry takes
                   ' the same add branch.
                   If intReturnCode = 0 Then
                       Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                   "The stored procedure OnlineServiceServiceBackupAdd executed successfully.")

                       objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceBackupAdd")

                       ' The caller receives the record key through SetString as well as through
                       ' the updated flags on the object passed in.
                       objResult.SetString(OnlineServiceServiceBackupRef.Key)

                       ' set the object to not new anymore as it has been added into the database
                       OnlineServiceServiceBackupRef.IsNew = False
                       ' reset the dirty status
                       OnlineServiceServiceBackupRef.IsDirty = False
                   Else
                       Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                   "The stored procedure OnlineServiceServiceBackupAdd failed.")
                   End If

               Catch objSQLException

                   ' Only SqlException is handled. Any other exception leaves Save after the
                   ' Finally block, with the flags unchanged.
                   Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                               "The stored procedure OnlineServiceServiceBackupAdd failed with the following exceptions...")

                   objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceBackupAdd")

                   For Each objSQLError In objSQLException.Errors

                       Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                   String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                   objSQLError.Procedure, objSQLError.Number, objSQLError.Message))
                   Next

                   ' As in the read method, the stack trace goes into AdvancedErrors and the
                   ' individual SQL errors go only to the log.
                   objResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an Online Service Service Backup: {0}", objSQLException.StackTrace)

               Finally

                   ' cleanup
                   If objSQLConnection.State = ConnectionState.Open Then
                       ' The connection is closed and disposed only if Open succeeded.
                       objSQLConnection.Close()
                       objSQLConnection.Dispose()
                   End If

               End Try

           Else

               ' UPDATE
               If OnlineServiceServiceBackupRef.IsDirty Then

                   ' set the connection string
                   objSQLConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

                   Try

                       ' build the parameter string
                       strParams.AppendFormat("(@OnlineServiceId: {0}, @ServiceId: {1}, ", OnlineServiceServiceBackupRef.OnlineServiceId, OnlineServiceServiceBackupRef.ParentServiceId)
                       ' The update sends LastModifiedDateUTC as it is stored in the object. Save
                       ' does not refresh it, so a caller who wants a new timestamp must set it
                       ' before calling.
                       strParams.AppendFormat("@BackupServiceId: {0}, @LastModifiedDate: {1})", OnlineServiceServiceBackupRef.ServiceId, OnlineServiceServiceBackupRef.LastModifiedDateUTC.Ticks)

                       objSQLConnection.Open()

                       ' execute the stored procedure
                       Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                   String.Format("Executing stored procedure OnlineServiceServiceBackupUpdate with parameters {0}.", _
                                                   strParams.ToString))

                       ' The same three ids as the add identify the row to update, so changing
                       ' ParentServiceId or ServiceId on the object points the update at a
                       ' different row.
                       intReturnCode = Helm4DB.OnlineServiceServiceBackupUpdate(objSQLConnection, _
                                                                       OnlineServiceServiceBackupRef.OnlineServiceId, _
                                                                       OnlineServiceServiceBackupRef.ParentServiceId, _
                                                                       OnlineServiceServiceBackupRef.ServiceId, _
                                                                       OnlineServiceServiceBackupRef.LastModifiedDateUTC.Ticks, _
                                                                       intBackupId)

                       ' A non-zero return code is only logged. IsDirty stays True, so the next
                       ' Save tries the update again.
                       If intReturnCode = 0 Then
                           Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                       "The stored procedure OnlineServiceServiceBackupUpdate executed successfully.")

                           objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceBackupUpdate")

                           ' The key is returned and the flags are cleared exactly as in the add
                           ' branch, so both branches leave a saved record in the same state.
                           objResult.SetString(OnlineServiceServiceBackupRef.Key)

                           ' the object is stored in the database
                           OnlineServiceServiceBackupRef.IsNew = False
                           ' reset the dirty status
                           OnlineServiceServiceBackupRef.IsDirty = False
                       Else
                           Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                       "The stored procedure OnlineServiceServiceBackupUpdate failed.")
                       End If

                   Catch objSQLException

                       Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                   "The stored procedure OnlineServiceServiceBackupUpdate failed with the following exceptions...")

                       objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceBackupUpdate")

                       For Each objSQLError In objSQLException.Errors

                           Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                       String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                       objSQLError.Procedure, objSQLError.Number, objSQLError.Message))
                       Next

                       objResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an Online Service Service Backup: {0}", objSQLException.StackTrace)

                   Finally

                       ' cleanup
                       If objSQLConnection.State = ConnectionState.Open Then
                           objSQLConnection.Close()
                           objSQLConnection.Dispose()
                       End If

                   End Try

               End If

           End If

           ' Every branch returns through this one point, including the case where a clean record
           ' is skipped.
           Return objResult

       End Function

       ' declare DELETE function
       Friend Shared Function Delete(ByRef OnlineServiceServiceBackupRef As OnlineServiceServiceBackup) As Result

           ' Removes the row identified by OnlineServiceId, ParentServiceId and ServiceId, the
           ' same three values the add and update procedures use. The object's IsNew and IsDirty
           ' flags are not changed by a delete.
           Dim objResult As New Result
           Dim objSQLConnection As New SqlClient.SqlConnection
           Dim objSQLException As SqlClient.SqlException
           Dim objSQLError As SqlClient.SqlError
           Dim intReturnCode As Integer
           Dim intBackupId As Integer

           Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete an Online Service Service Backup from the database.")

           ' set the connection string
           objSQLConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

           Try

               objSQLConnection.Open()


               ' execute the stored procedure
               Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                           String.Format("Executing stored procedure OnlineServiceServiceBackupDelete with parameters (@OnlineServiceId: {0}, @ServiceId: {1}, @BackupServiceId: {2}).", _
                                           OnlineServiceServiceBackupRef.OnlineServiceId, OnlineServiceServiceBackupRef.ParentServiceId, OnlineServiceServiceBackupRef.ServiceId))

               ' ParentServiceId goes in the @ServiceId position and ServiceId in the
               ' @BackupServiceId position, matching the log line above.
               intReturnCode = Helm4DB.OnlineServiceServiceBackupDelete(objSQLConnection, OnlineServiceServiceBackupRef.OnlineServiceId, OnlineServiceServiceBackupRef.ParentServiceId, OnlineServiceServiceBackupRef.ServiceId, intBackupId)

               ' A non-zero return code neither logs an error nor sets a response, so the caller
               ' receives objResult as constructed.
               If intReturnCode = 0 Then
                   Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                               "The stored procedure OnlineServiceServiceBackupDelete executed successfully.")

                   objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceBackupDelete")
               End If

           Catch objSQLException

               Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                           "The stored procedure OnlineServiceServiceBackupDelete failed with the following exceptions...")

               ' A SqlException from Open or from the procedure both end here, so a failure Result
               ' alone does not show whether the row still exists.
               objResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceBackupDelete")

               For Each objSQLError In objSQLException.Errors

                   Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                               String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                               objSQLError.Procedure, objSQLError.Number, objSQLError.Message))
               Next

               objResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Online Service Service Backup: {0}", objSQLException.StackTrace)

           Finally

               ' cleanup
               If objSQLConnection.State = ConnectionState.Open Then
                   ' The connection is closed and disposed only if it was opened, as in the other
                   ' methods.
                   objSQLConnection.Close()
                   objSQLConnection.Dispose()
               End If

           End Try

           ' The Result is returned whether the delete succeeded, failed with a SqlException, or
           ' returned a non-zero code.
           Return objResult

       End Function

#End Region

   End Class
