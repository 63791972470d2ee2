' Persists and loads receive-property records, each keyed by property name, plugin GUID and
' account id, through stored procedures wrapped by Helm4DB, and reports each outcome as a
' Response.Result instead of throwing on SQL failures. One shared engine instance comes from
' GetInstance. Each database method opens its own SqlConnection from the connection string
' HelmData supplies and closes it in a Finally block. Create builds a ReceiveProperty with both
' timestamps equal, marks it new and calls its Save, while the engine's own Save uses the IsNew
' and IsDirty flags to choose between the add procedure, the update procedure or doing nothing.
' Dates cross the database boundary as Long tick counts and are rebuilt as UTC DateTime values
' when read.
Imports System
Imports System.Data
Imports System.Text
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Data

''' <summary>
''' Friend and NotInheritable with a private constructor, so code outside the assembly can't reach
''' it and instances come only from GetInstance.
''' </summary>
Friend NotInheritable Class ReceivePropertyEngine

#Region " Variables "

	''' <summary>
	''' Holds the lazily created shared instance; it stays Nothing until the first GetInstance call
	''' and nothing in this class resets it afterwards.
	''' </summary>
	Private Shared _engine As ReceivePropertyEngine

	Private Const ClassName As String = "ReceivePropertyEngine"

#End Region

#Region " Constructors "

	''' <summary>
	''' Private so GetInstance is the only caller, and it calls this only while _engine is still
	''' Nothing.
	''' </summary>
	Private Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub

#End Region

#Region " Object Instance Capability "

	''' <summary>
	''' Creates the engine on first use and returns that same object on every later call.
	''' </summary>
	Friend Shared Function GetInstance() As ReceivePropertyEngine
		If _engine Is Nothing Then
			_engine = New ReceivePropertyEngine()
		End If
		Return _engine
	End Function

#End Region

#Region " CRUD Methods "

	''' <summary>
	''' Builds a ReceiveProperty from the arguments and persists it through the object's own Save.
	''' The new object is handed back through ReceivePropertyRef even when saving reports failure,
	''' so callers must check the returned status before trusting it. Unlike the other methods here,
	''' any exception, not only SqlException, is turned into a failure result.
	''' </summary>
	Friend Function Create(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByVal PropertyValue As String, ByRef ReceivePropertyRef As ReceiveProperty) As Response.Result

		Dim results As Response.Result = Nothing
		' One UTC timestamp is taken once and used for both the creation and last-modified dates,
		' so a freshly created property has two dates with the same Ticks value.
		Dim creationDate As DateTime = DateTime.UtcNow

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Receive Property.")

		' IsNew is the flag the engine's Save checks to choose ReceivePropertyAdd over
		' ReceivePropertyUpdate, which is why it is set before saving.
		Try

			' Create the Receive Property object
			ReceivePropertyRef = New ReceiveProperty(
						PropertyName,
						PluginGuid,
						AccountId,
						PropertyValue,
						creationDate,
						creationDate
					)

			' Flag the Receive Property as New (since it hasn't been persisted yet)
			ReceivePropertyRef.IsNew = True

			' Now attempt to persist the Receive Property object
			results = ReceivePropertyRef.Save()

			' Only the log message depends on the outcome; the result from Save is returned
			' unchanged either way.
			If results.Status = Response.ResponseStatus.Success Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Receive Property {0} for Account Id {1}.", PropertyName, AccountId))
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Receive Property {0} for Account Id {1}.", PropertyName, AccountId))
			End If

		Catch ex As Exception

			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Receive Property.", ex.Message))

			' Set the generic failure occurred response
			results = New Response.Result()
			' Replaces whatever Save may have produced with a fresh failure result; code 1 appears
			' only on this general-exception path, while the SQL failure paths in this class pass
			' 3.
			results.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			' The stack trace goes into AdvancedErrors, while the exception message went to the
			' log above.
			results.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Receive Property: {0}.", ex.StackTrace)

		End Try

		Return results

	End Function

	''' <summary>
	''' Appends every row ReceivePropertiesGet returns for the plugin and account to
	''' ReceivePropertiesRef. The collection must already exist because it is only added to, never
	''' assigned, and existing items are kept, so calling twice with the same collection holds each
	''' row twice.
	''' </summary>
	Friend Function GetProperties(ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByRef ReceivePropertiesRef As ReceivePropertyCollection) As Response.Result

		' Starts as a blank Result; if the procedure returns anything other than 0 and nothing is
		' thrown, it is returned without SetResponse having been called.
		Dim results As New Response.Result
		Dim connection As New SqlConnection()
		' Passed to Helm4DB.ReceivePropertiesGet and read afterwards; declared outside the Try so
		' the Finally block can dispose it.
		Dim reader As IDataReader = Nothing
		Dim receivePropertyTmp As ReceiveProperty = Nothing
		Dim rpGuid As Guid

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "Attempting to retrieve Receive Properties from the database.")

		' Reterive the connection string
		connection.ConnectionString = HelmData.GetInstance().GetConnStr()

		Try

			' Opening inside the Try means a SqlException raised while connecting is reported as a
			' failure result instead of leaving the method.
			connection.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Executing stored procedure ReceivePropertiesGet with parameters (@PluginGuid: {0}, @AccountId: {1}).", PluginGuid, AccountId))

			' Attempt to query the database for a list of Receive Properties
			Dim returnValue As Integer = Helm4DB.ReceivePropertiesGet(connection, PluginGuid, AccountId, reader)

			' A return value of 0 is the only case treated as success, and the reader is read only
			' then.
			If returnValue = 0 Then

				Do While reader.Read
					Dim propertyName As String = CType(reader("PropertyName"), String)
					Dim pluginGuidTmp As Object = reader("PluginGuid")

					' A NULL plugin column maps to Guid.Empty. The other columns are cast directly
					' without a DBNull check, so a NULL in them raises a cast exception that is
					' not a SqlException and therefore leaves the method.
					If pluginGuidTmp Is Nothing OrElse IsDBNull(pluginGuidTmp) Then
						rpGuid = Guid.Empty
					Else
						rpGuid = CType(pluginGuidTmp, Guid)
					End If

					Dim accountIdTmp As Integer = CType(reader("AccountId"), Integer)
					Dim _value As String = CType(reader("Value"), String)
					' Dates are stored as Long tick counts of 100 nanoseconds; e.g. a stored 0
					' rebuilds as DateTime.MinValue with Kind Utc, and a value larger by
					' 864000000000 (TimeSpan.TicksPerDay) is exactly one day later.
					Dim creationDate As New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc)
					Dim lastModifiedDate As New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc)

					receivePropertyTmp = New ReceiveProperty(
								propertyName,
								rpGuid,
								accountIdTmp,
								_value,
								creationDate,
								lastModifiedDate
							)

					' Add this Receive Property to the running collection
					ReceivePropertiesRef.Add(receivePropertyTmp)

				Loop

				' Closed after the last row; the Finally block still disposes the reader, which
				' also covers an exception that stops the loop early.
				reader.Close()

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure ReceivePropertiesGet executed successfully.")

				results.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertiesGet")

			End If

		Catch e As SqlException

			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure ReceivePropertiesGet failed with the following exceptions...")

			results.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertiesGet")

			' One SqlException can carry several SqlError entries, so each is logged with its
			' procedure, number and message.
			For Each err As SqlError In e.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
			Next

			results.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Receive Properties: {0}", e.StackTrace)

		Finally

			' reader is still Nothing when the exception comes before the Helm4DB call, hence the
			' check.
			If Not reader Is Nothing Then
				reader.Dispose()
			End If

			' Close and Dispose run only when the connection reached the Open state.
			If connection.State = ConnectionState.Open Then
				connection.Close()
				connection.Dispose()
			End If

		End Try

		Return results

	End Function

	''' <summary>
	''' Looks up one property by name, plugin GUID and account id. If the procedure returns 0 but
	''' yields no row, ReceivePropertyRef is left as the caller passed it and the result is still a
	''' success, so callers need to check the reference as well as the status.
	''' </summary>
	Friend Function GetProperty(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByRef ReceivePropertyRef As ReceiveProperty) As Response.Result

		Dim results As New Response.Result
		Dim connection As New SqlConnection()
		Dim reader As IDataReader = Nothing
		Dim rpGuid As Guid

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "Attempting to retrieve a Receive Property from the database.")

		' Reterive the connection string
		connection.ConnectionString = HelmData.GetInstance().GetConnStr()

		Try

			connection.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Executing stored procedure ReceivePropertyGet with parameters (@PropertyName: {0}, @PluginGuid: {1}, @AccountId: {2}).", PropertyName, PluginGuid, AccountId))

			' Attempt to query the database for the specific Receive Property
			Dim returnValue As Integer = Helm4DB.ReceivePropertyGet(connection, PropertyName, PluginGuid, AccountId, reader)

			If returnValue = 0 Then

				' Only the first row is used; any further rows are ignored.
				If reader.Read Then
					Dim propertyNameTmp As String = CType(reader("PropertyName"), String)
					Dim pluginGuidTmp As Object = reader("PluginGuid")

					If pluginGuidTmp Is Nothing OrElse IsDBNull(pluginGuidTmp) Then
						rpGuid = Guid.Empty
					Else
						rpGuid = CType(pluginGuidTmp, Guid)
					End If

					Dim accountIdTmp As Integer = CType(reader("AccountId"), Integer)
					Dim value As String = CType(reader("Value"), String)
					Dim creationDate As New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc)
					Dim lastModifiedDate As New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc)

					ReceivePropertyRef = New ReceiveProperty(
								propertyNameTmp,
								rpGuid,
								accountIdTmp,
								value,
								creationDate,
								lastModifiedDate
							)

					' Closed only inside the row branch; when no row was read, the Finally block's
					' Dispose releases the reader.
					reader.Close()
				End If

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure ReceivePropertyGet executed successfully.")

				results.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertyGet")

			End If

		Catch e As SqlException

			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure ReceivePropertyGet failed with the following exceptions...")

			results.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertyGet")

			For Each err As SqlError In e.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
			Next

			results.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Receive Property: {0}", e.StackTrace)

		Finally

			If Not reader Is Nothing Then
				reader.Dispose()
			End If

			If connection.State = ConnectionState.Open Then
				connection.Close()
				connection.Dispose()
			End If

		End Try

		Return results

	End Function

	''' <summary>
	''' Writes a ReceiveProperty according to its flags: IsNew runs ReceivePropertyAdd, otherwise
	''' IsDirty runs ReceivePropertyUpdate, and a property that is neither new nor dirty causes no
	''' database call and returns a Result with no status set. The parameter is ByRef, but only the
	''' object's flags are changed, never the reference.
	''' </summary>
	Friend Function [Save](ByRef ReceivePropertyRef As ReceiveProperty) As Response.Result

		Dim results As New Response.Result
		Dim returnValue As Integer
		Dim rowsUpdated As Integer
		Dim connection As New SqlConnection()
		' Builds parameter text used only for the debug log; the GUID is upper-cased there, while
		' the procedure receives the Guid value itself.
		Dim sb As New StringBuilder()

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Receive Property data to the database.")

		' Check if the Receive Property as new 
		If ReceivePropertyRef.IsNew Then

			' Reterive the connection string
			connection.ConnectionString = HelmData.GetInstance().GetConnStr()

			Try

				' The add path sends the CreationDateUTC ticks, and the update path below sends
				' LastModifiedDateUTC instead; neither date is changed by this method.
				sb.AppendFormat("(@PropertyName: {0}, ", ReceivePropertyRef.Name)
				sb.AppendFormat("@PluginGuid: {0}, @AccountId: {1}, ", ReceivePropertyRef.PluginGuid.ToString.ToUpper, ReceivePropertyRef.AccountId)
				sb.AppendFormat("@PropertyValue : {0}, @CreationDate: {1})", ReceivePropertyRef.Value, ReceivePropertyRef.CreationDateUTC.Ticks)

				connection.Open()

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ReceivePropertyAdd with parameters {0}.", sb.ToString()))

				' Attempt to add the Receive Property to the database
				returnValue = Helm4DB.ReceivePropertyAdd(connection, ReceivePropertyRef.Name, ReceivePropertyRef.PluginGuid, ReceivePropertyRef.AccountId, ReceivePropertyRef.Value, ReceivePropertyRef.CreationDateUTC.Ticks, rowsUpdated)

				' Success depends only on the procedure's return value; rowsUpdated is passed to
				' the call but never inspected.
				If returnValue = 0 Then

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ReceivePropertyAdd executed successfully.")

					results.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertyAdd")

					' Reset the new Receive Property flag
					ReceivePropertyRef.IsNew = False
					' Both flags are cleared only after a 0 return, so a failed add leaves IsNew
					' True and the next Save tries the add again instead of an update.
					ReceivePropertyRef.IsDirty = False

				End If

			Catch er As SqlException

				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ReceivePropertyAdd failed with the following exceptions...")

				results.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertyAdd")

				For Each err As SqlError In er.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
				Next

				results.AdvancedErrors = String.Format("An exception occurred while attempting to add a Receive Property: {0}", er.StackTrace)

			Finally

				If connection.State = ConnectionState.Open Then
					connection.Close()
					connection.Dispose()
				End If

			End Try

		Else

			' An existing property that has not changed skips the database entirely.
			If ReceivePropertyRef.IsDirty Then

				' Reterive the connection string
				connection.ConnectionString = HelmData.GetInstance().GetConnStr()

				Try

					sb.AppendFormat("(@PropertyName: {0}, ", ReceivePropertyRef.Name)
					sb.AppendFormat("@PluginGuid: {0} @AccountId: {1}, ", ReceivePropertyRef.PluginGuid.ToString.ToUpper, ReceivePropertyRef.AccountId)
					' LastModifiedDateUTC is sent as it stands; nothing here refreshes it, so the
					' caller sets it before saving if the stored date should change.
					sb.AppendFormat("@PropertyValue : {0}, @LastModifiedDate: {1})", ReceivePropertyRef.Value, ReceivePropertyRef.LastModifiedDateUTC.Ticks)

					connection.Open()

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ReceivePropertyUpdate with parameters {0}.", sb.ToString()))

					' Attempt to update the Receive Property
					returnValue = Helm4DB.ReceivePropertyUpdate(connection, ReceivePropertyRef.Name, ReceivePropertyRef.PluginGuid, ReceivePropertyRef.AccountId, ReceivePropertyRef.Value, ReceivePropertyRef.LastModifiedDateUTC.Ticks, rowsUpdated)

					If returnValue = 0 Then

						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ReceivePropertyUpdate executed successfully.")

						results.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertyUpdate")

						' Reset the new Receive Property flag
						ReceivePropertyRef.IsNew = False
						' As on the add path, the flags are cleared only on a 0 return, so a
						' failed update stays dirty and is retried on the next Save.
						ReceivePropertyRef.IsDirty = False

					End If

				Catch er As SqlException

					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ReceivePropertyUpdate failed with the following exceptions...")

					results.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertyUpdate")

					For Each err As SqlError In er.Errors
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
					Next

					results.AdvancedErrors = String.Format("An exception occurred while attempting to update a Receive Property: {0}", er.StackTrace)

				Finally

					If connection.State = ConnectionState.Open Then
						connection.Close()
						connection.Dispose()
					End If

				End Try

			End If

		End If

		' This is the blank Result when neither flag was set or the procedure returned non-zero.
		Return results

	End Function

	''' <summary>
	''' Removes the row matching the property's name, plugin GUID and account id. rowsAffected is
	''' not inspected, so deleting a row that does not exist still reports success when the
	''' procedure returns 0, and the object's flags are left untouched.
	''' </summary>
	Friend Function Delete(ByRef ReceivePropertyRef As ReceiveProperty) As Response.Result

		Dim results As New Response.Result
		Dim returnValue As Integer
		Dim rowsAffected As Integer
		Dim connection As New SqlConnection()
		Dim sb As New StringBuilder()

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Receive Property from the database.")

		' Reterive the connection string
		connection.ConnectionString = HelmData.GetInstance().GetConnStr()

		Try

			sb.AppendFormat("(@PropertyName: {0}, ", ReceivePropertyRef.Name)
			sb.AppendFormat("@PluginGuid : {0}, @AccountId: {1})", ReceivePropertyRef.PluginGuid.ToString.ToUpper, ReceivePropertyRef.AccountId)

			connection.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ReceivePropertyDelete with parameters {0}.", sb.ToString()))

			' Attempt to delete the Receive Property in the database
			returnValue = Helm4DB.ReceivePropertyDelete(connection, ReceivePropertyRef.Name, ReceivePropertyRef.PluginGuid, ReceivePropertyRef.AccountId, rowsAffected)

			If returnValue = 0 Then

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ReceivePropertyDelete executed successfully.")

				results.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertyDelete")

			End If

		Catch e As SqlException

			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ReceivePropertyDelete failed with the following exceptions...")

			results.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertyDelete")

			For Each err As SqlError In e.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
			Next

			results.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Receive Property: {0}", e.StackTrace)

		Finally

			If connection.State = ConnectionState.Open Then
				connection.Close()
				connection.Dispose()
			End If

		End Try

		Return results

	End Function

	''' <summary>
	''' Removes every property for one plugin and account in a single procedure call, taking the key
	''' values directly instead of a ReceiveProperty. As in Delete, rowsAffected is ignored, so an
	''' account with no properties still succeeds.
	''' </summary>
	Friend Function DeleteAll(ByVal PluginGuid As Guid, ByVal AccountId As Integer) As Response.Result

		Dim results As New Response.Result

		Dim rowsAffected As Integer
		Dim connection As New SqlConnection()

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "Attempting to delete Receive Properties from the database.")

		' Reterive the connection string
		connection.ConnectionString = HelmData.GetInstance().GetConnStr()

		Try

			connection.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Executing stored procedure ReceivePropertiesDelete with parameters (@PluginGuid: {0}, @AccountId: {1}).", PluginGuid, AccountId))

			' Attempt to delete the Receive Properties in the database
			Dim returnValue As Integer = Helm4DB.ReceivePropertiesDelete(connection, PluginGuid, AccountId, rowsAffected)

			' As elsewhere in this class, a non-zero return value with no exception leaves results
			' as the blank Result.
			If returnValue = 0 Then

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure ReceivePropertiesDelete executed successfully.")

				results.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertiesDelete")

			End If

		Catch e As SqlException

			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure ReceivePropertiesDelete failed with the following exceptions...")

			results.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ReceivePropertiesDelete")

			For Each err As SqlError In e.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
			Next

			results.AdvancedErrors = String.Format("An exception occurred while attempting to delete Receive Properties: {0}", e.StackTrace)

		Finally

			If connection.State = ConnectionState.Open Then
				connection.Close()
				connection.Dispose()
			End If

		End Try

		Return results

	End Function

#End Region

End Class
