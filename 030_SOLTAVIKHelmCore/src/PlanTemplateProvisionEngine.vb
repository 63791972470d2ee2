' Persists plan template provisions to SQL Server through one shared engine instance. Each data
' method opens its own SqlConnection from the HelmData connection string and calls one Helm4DB
' stored-procedure wrapper. It reports the outcome in a Result, turning each SqlException into a
' Failure response after logging every SqlError. Create builds a new in-memory provision and
' delegates to that object's Save. Save picks between the add and update procedures from the
' object's IsNew and IsDirty flags. Dates cross the database boundary as Long tick counts and are
' rebuilt as UTC DateTimes on read.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Friend NotInheritable Class PlanTemplateProvisionEngine
	' Private class constants.
	Private Const ClassName As String = "PlanTemplateProvisionEngine"

	' Instance variable.
	Private Shared _engine As PlanTemplateProvisionEngine

	''' <summary>
	''' Constructor.
	''' </summary>
	Private Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub

	''' <summary>
	''' Gets the instance.
	''' </summary>
	Friend Shared Function GetInstance() As PlanTemplateProvisionEngine
		' The engine is created lazily on the first call and reused afterwards. The constructor is
		' private, so this is the only way to obtain an engine.
		If (_engine Is Nothing) Then
			_engine = New PlanTemplateProvisionEngine()
		End If
		Return _engine
	End Function

	''' <summary>
	''' Creates a Plan Template Provision in the data store.
	''' </summary>
	Friend Function Create _
	(
		ByVal PlanTemplateId As Integer,
		ByVal ProviderMethodId As Integer,
		ByVal RunOrder As Integer,
		ByVal FriendlyName As String,
		ByRef PlanTemplateProvisionRef As PlanTemplateProvision
	) As Result
		Dim result As Result = Nothing
		' The time is captured once so the new provision's creation and last-modified dates are
		' identical.
		Dim currentDateTime As DateTime = DateTime.UtcNow()

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Plan Template Provision.")

		Try
			' The id -1 is passed because no row exists yet. The reference is assigned before
			' saving, so the caller receives the object even when the save then fails.
			PlanTemplateProvisionRef = New PlanTemplateProvision(-1, PlanTemplateId, ProviderMethodId, RunOrder, FriendlyName, currentDateTime, currentDateTime)
			' The Result from the provision's own Save is returned unchanged, whether it succeeded
			' or failed.
			result = PlanTemplateProvisionRef.Save()

			If result.Status = ResponseStatus.Success Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Plan Template Provision Id {0} for Provider Method Id {1}.", PlanTemplateProvisionRef.ProvisionId, ProviderMethodId))
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Plan Template Provision for Provider Method Id {0}.", ProviderMethodId))
			End If
		Catch ex As Exception
			' Any exception is caught here, not only SqlException, and turned into a Failure
			' Result with code 1. Only the message is logged; the stack trace goes to
			' AdvancedErrors.
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Plan Template Provision.", ex.Message))
			result = New Result()
			result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Template Provision: {0}.", ex.StackTrace)
		End Try

		Return result
	End Function

	''' <summary>
	''' Retrieves a Plan Template Provision from the data store.
	''' </summary>
	Friend Function GetMethod(ByVal ProvisionId As Integer, ByRef PlanTemplateProvisionRef As PlanTemplateProvision) As Result
		' This Result receives a response only when the procedure returns 0 or throws a
		' SqlException. Any other return value leaves it without one.
		Dim result As New Result()
		Dim SqlConn As New SqlConnection()
		Dim reader As IDataReader = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", "Attempting to retrieve a Provision Method from the database.")

		' The connection string is set before the Try, so an exception here reaches the caller
		' instead of becoming a Failure Result.
		SqlConn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

		Try
			SqlConn.Open()
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", String.Format("Executing stored procedure PlanTemplateProvisionGet with parameters (@ProvisionId: {0}).", ProvisionId))

			' The reader is filled through the ByRef argument. A return of 0 is treated as
			' success, the same rule every procedure call in this engine uses.
			Dim RowsAffected As Integer = Helm4DB.PlanTemplateProvisionGet(SqlConn, ProvisionId, reader)
			If RowsAffected = 0 Then
				' Only the first row is read. If there is no row, PlanTemplateProvisionRef is left
				' as the caller passed it and the result is still Success, so callers must check
				' the reference as well as the status.
				Dim found As Boolean = reader.Read()
				If found Then
					' Dates are stored as tick counts; for example, 630822816000000000 ticks
					' becomes 2000-01-01 00:00 UTC. A DBNull in any column makes these conversions
					' throw a non-Sql exception, which leaves the method after the Finally block.
					PlanTemplateProvisionRef = New PlanTemplateProvision _
					(
						CInt(reader("ProvisionId")),
						CInt(reader("PlanTemplateId")),
						CInt(reader("ProviderMethodId")),
						CInt(reader("RunOrder")),
						CStr(reader("FriendlyName")),
						New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc),
						New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc)
					)

					reader.Close()
				End If

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", "The stored procedure PlanTemplateProvisionGet executed successfully.")
				' Code 2 is the success code shared by all procedures in this engine. The stored
				' procedure name is passed along in the response.
				result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionGet")
			End If
		Catch ex As SqlException
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", "The stored procedure PlanTemplateProvisionGet failed with the following exceptions...")
			' Code 3 is the shared failure code for a SqlException from any of the procedures.
			result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionGet")
			Dim currentErrorMsg As SqlError

			' Each SqlError carried by the exception is logged separately with its procedure,
			' number and message.
			For Each currentErrorMsg In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentErrorMsg.Procedure, currentErrorMsg.Number, currentErrorMsg.Message))
			Next

			result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Plan Template Provision (Provision Id: {0}): {1}", ProvisionId, ex.StackTrace)
		Finally
			' The reader is disposed whenever it was assigned, including the not-found path where
			' it was never closed.
			If Not (reader Is Nothing) Then
				reader.Dispose()
			End If
			If (SqlConn.State = ConnectionState.Open) Then
				SqlConn.Close()
				SqlConn.Dispose()
			End If
		End Try

		Return result
	End Function

	''' <summary>
	''' Saves a Plan Template Provision to the data store.
	''' </summary>
	Friend Function Save(ByRef PlanTemplateProvisionRef As PlanTemplateProvision) As Result
		' If the provision is neither new nor dirty, no database call is made and this empty
		' Result is returned.
		Dim result As New Result()
		Dim SqlConn As New SqlConnection()
		Dim sb As New StringBuilder()

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Plan Template data to the database.")

		' Add a new Plan Template.
		If PlanTemplateProvisionRef.IsNew Then
			SqlConn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

			Try
				' This parameter text is built only for the debug log. The procedure call below
				' receives the values directly.
				sb.AppendFormat("(@PlanTemplateId: {0}, @ProviderMethodId: {1}, ", PlanTemplateProvisionRef.PlanTemplateId, PlanTemplateProvisionRef.ProviderMethodId)
				sb.AppendFormat("@RunOrder: {0}, @FriendlyName: {1}, ", PlanTemplateProvisionRef.RunOrder, PlanTemplateProvisionRef.FriendlyName)
				sb.AppendFormat("@CreationDate: {0})", PlanTemplateProvisionRef.CreationDateUTC.Ticks)

				SqlConn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure PlanTemplateProvisionAdd with parameters {0}.", sb.ToString()))

				Dim ProvisionId As Integer
				Dim ApplicationId As Integer
				' ProvisionId and ApplicationId are output arguments filled by the add call. The
				' new ProvisionId is handed back through result.SetInteger.
				Dim RowsAffected As Integer = Helm4DB.PlanTemplateProvisionAdd(SqlConn, PlanTemplateProvisionRef.PlanTemplateId, PlanTemplateProvisionRef.ProviderMethodId, PlanTemplateProvisionRef.RunOrder, PlanTemplateProvisionRef.FriendlyName, PlanTemplateProvisionRef.CreationDateUTC.Ticks, ProvisionId, ApplicationId)

				' A non-zero return leaves IsNew and IsDirty set and the Result without a
				' response, so a later Save tries the add again.
				If RowsAffected = 0 Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure PlanTemplateProvisionAdd executed successfully.")
					result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionAdd")
					result.SetInteger(ProvisionId)
					' Clearing both flags makes a second Save a no-op until IsDirty is set again.
					PlanTemplateProvisionRef.IsNew = False
					PlanTemplateProvisionRef.IsDirty = False
				End If
			Catch ex As SqlException
				' Only SqlException becomes a Failure Result here. Other exceptions leave Save
				' once the Finally block has closed the connection.
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure PlanTemplateProvisionAdd failed with the following exceptions...")
				result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionAdd")
				Dim currentErrorMsg As SqlError

				For Each currentErrorMsg In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentErrorMsg.Procedure, currentErrorMsg.Number, currentErrorMsg.Message))
				Next

				result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan Template Provision: {0}", ex.StackTrace)
			Finally
				If (SqlConn.State = ConnectionState.Open) Then
					SqlConn.Close()
					SqlConn.Dispose()
				End If
			End Try
		ElseIf PlanTemplateProvisionRef.IsDirty Then
			' On the update path ProviderMethodId is not sent. Only the plan template, run order,
			' friendly name and last-modified ticks are written for the existing ProvisionId.
			SqlConn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

			Try
				sb.AppendFormat("(@ProvisionId: {0}, @PlanTemplateId: {1}, ", PlanTemplateProvisionRef.ProvisionId, PlanTemplateProvisionRef.PlanTemplateId)
				sb.AppendFormat("@RunOrder: {0}, @FriendlyName: {1}, ", PlanTemplateProvisionRef.RunOrder, PlanTemplateProvisionRef.FriendlyName)
				sb.AppendFormat("@LastModifiedDate: {0})", PlanTemplateProvisionRef.LastModifiedDateUTC.Ticks)

				SqlConn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure PlanTemplateProvisionUpdate with parameters {0}.", sb.ToString()))

				Dim ApplicationId As Integer
				Dim RowsAffected As Integer = Helm4DB.PlanTemplateProvisionUpdate(SqlConn, PlanTemplateProvisionRef.ProvisionId, PlanTemplateProvisionRef.PlanTemplateId, PlanTemplateProvisionRef.RunOrder, PlanTemplateProvisionRef.FriendlyName, PlanTemplateProvisionRef.LastModifiedDateUTC.Ticks, ApplicationId)

				If RowsAffected = 0 Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure PlanTemplateProvisionUpdate executed successfully.")
					result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionUpdate")
					' The existing id is reported back, so callers read the id from the Result the
					' same way after an add or an update.
					result.SetInteger(PlanTemplateProvisionRef.ProvisionId)
					PlanTemplateProvisionRef.IsNew = False
					PlanTemplateProvisionRef.IsDirty = False
				End If
			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure PlanTemplateProvisionUpdate failed with the following exceptions...")
				result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionUpdate")
				Dim currentErrorMsg As SqlError

				For Each currentErrorMsg In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentErrorMsg.Procedure, currentErrorMsg.Number, currentErrorMsg.Message))
				Next

				result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Plan Template Provision: {0}", ex.StackTrace)
			Finally
				If (SqlConn.State = ConnectionState.Open) Then
					SqlConn.Close()
					SqlConn.Dispose()
				End If
			End Try
		End If

		Return result
	End Function

	''' <summary>
	''' Deletes a Plan Template Provision from the data store.
	''' </summary>
	Friend Function Delete(ByRef PlanTemplateProvisionRef As PlanTemplateProvision) As Result
		Dim result As New Result
		Dim SqlConn As New SqlConnection()

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Plan Template Provision from the database.")

		SqlConn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

		Try
			SqlConn.Open()
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure PlanTemplateProvisionDelete with parameters (@ProvisionId: {0}).", PlanTemplateProvisionRef.ProvisionId))

			Dim ApplicationId As Integer
			' Only ProvisionId identifies the row. The object itself is not flagged or changed by
			' this method.
			Dim rowsAffected As Integer = Helm4DB.PlanTemplateProvisionDelete(SqlConn, PlanTemplateProvisionRef.ProvisionId, ApplicationId)

			If rowsAffected = 0 Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure PlanTemplateProvisionDelete executed successfully.")
				result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionDelete")
				' As in Save, the affected id is returned in the Result on success.
				result.SetInteger(PlanTemplateProvisionRef.ProvisionId)
			End If
		Catch ex As SqlException
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure PlanTemplateProvisionDelete failed with the following exceptions...")
			result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateProvisionDelete")
			Dim currentErrorMsg As SqlError

			For Each currentErrorMsg In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", currentErrorMsg.Procedure, currentErrorMsg.Number, currentErrorMsg.Message))
			Next

			result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan Template Provision: {0}", ex.StackTrace)
		Finally
			If (SqlConn.State = ConnectionState.Open) Then
				SqlConn.Close()
				SqlConn.Dispose()
			End If
		End Try

		Return result
	End Function
End Class
