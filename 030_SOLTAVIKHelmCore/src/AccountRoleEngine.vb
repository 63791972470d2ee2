' Creates, reads, updates and deletes account roles, and lists the accounts linked to a role. Each
' call goes through a Helm4DB stored-procedure wrapper on a new SqlConnection opened for that
' call. GetInstance hands out one shared instance. Every method reports its outcome in a Result
' filled by SetResponse, and passes the records it reads back through ByRef arguments. Save
' chooses between adding and updating from the role's IsNew and IsDirty flags, and dates travel to
' and from the database as UTC tick counts.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data

Friend NotInheritable Class AccountRoleEngine

	''' <summary>
	''' Shared singleton slot, filled by GetInstance on its first call and reused for every later
	''' call.
	''' </summary>
	Private Shared _engine As AccountRoleEngine
	''' <summary>
	''' Instance field that supplies the class-name argument to each Log call.
	''' </summary>
	Private ClassName As String = "AccountRoleEngine"

	''' <summary>
	''' Private, so instances can only come from GetInstance.
	''' </summary>
	Private Sub New()

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

	End Sub

	''' <summary>
	''' Returns the shared engine, constructing it on the first call; later calls return that same
	''' object.
	''' </summary>
	Friend Shared Function GetInstance() As AccountRoleEngine
		If _engine Is Nothing Then
			_engine = New AccountRoleEngine()
		End If

		Return _engine
	End Function

	''' <summary>
	''' Builds a new AccountRole from the arguments and persists it through the object's own Save,
	''' returning that call's Result. The built object is handed back through AccountRoleRef even
	''' when saving fails.
	''' </summary>
	Friend Function Create(
	 ByVal AccountId As Integer, _
	 ByVal Name As String, _
	 ByVal Description As String, _
	 ByVal IsPublic As Boolean, _
	 ByVal TemplateName As String, _
	 ByRef AccountRoleRef As AccountRole
	 ) As Result

		Dim ret As Result = Nothing
		' Captured once so the new role's creation and last-modified stamps are identical.
		Dim dtNow As DateTime = DateTime.UtcNow

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
			"Attempting to create an Account Role.")

		Try

			' -1 is passed as the role identity because no row exists yet. In this class's Save,
			' the identity produced by AccountRoleAdd is returned through Result.SetInteger.
			AccountRoleRef = New AccountRole( _
				-1, _
				AccountId, _
				Name, _
				Description, _
				IsPublic, _
				TemplateName, _
				dtNow, _
				dtNow)

			'Call the Save method of the object to perform the Adds
			ret = AccountRoleRef.Save()

			' ret comes straight from Save, so this branch only chooses the log message; ret is
			' returned unchanged either way.
			If ret.Status = ResponseStatus.Success Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
					String.Format("Successfully created Account Role (Identity: {0}, Name: {1}) for Account Id {2}.", _
						AccountRoleRef.AccountRoleId, _
						AccountRoleRef.Name, _
						AccountRoleRef.AccountId))
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
					String.Format("Failed to create Account Role {0} for Account Id {1}.", _
						Name, _
						AccountId))
			End If

		Catch ex As Exception
			' Unlike the other methods, this handler catches every exception type. A failure while
			' building the object or during its Save therefore becomes an error Result instead of
			' propagating.
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
				String.Format("The exception {0} occurred while attempting to create an Account Role.", _
					ex.Message))

			'Create an instance of the Result class
			'and populate it with the basic error information
			ret = New Result()

			' Passes 1, whereas success paths in this class pass 2 and SqlException paths pass 3;
			' the remaining arguments match every other SetResponse call here.
			ret.SetResponse(ResponseStatus.Error, _
				1, _
				"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
				"Generic")

			' The Result carries the stack trace, while the exception message goes only to the
			' log.
			ret.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Account Role: {0}.", _
				ex.StackTrace)

		End Try

		Return ret

	End Function

	''' <summary>
	''' Loads one role by identity into AccountRoleRef. If the procedure returns zero but yields no
	''' row, AccountRoleRef keeps whatever was passed in while the Result still reports success, so
	''' callers must check the reference as well as the status.
	''' </summary>
	Friend Function GetAccountRole( _
	 ByVal AccountRoleId As Integer, _
	 ByRef AccountRoleRef As AccountRole) As Result

		' Returned as constructed when AccountRoleGet gives a non-zero value, since only the zero
		' branch and the SqlException handler call SetResponse.
		Dim ret As New Result
		Dim con As New SqlConnection
		' Starts as Nothing so the Finally block can tell whether the wrapper ever supplied a
		' reader.
		Dim rdr As IDataReader = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRole", _
			"Attempting to retrieve an Account Role from the database.")

		' Set outside the Try, so an exception here propagates straight to the caller.
		con.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			con.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRole", _
				String.Format("Executing stored procedure AccountRoleGet with parameters (@AccountRoleId: {0}).", _
				AccountRoleId))

			'Call the stored procedure
			Dim procResult As Integer = Helm4DB.AccountRoleGet( _
				con, _
				AccountRoleId, _
				rdr)

			' The wrapper fills rdr through its last ByRef argument. Zero is treated as success,
			' and any other value skips reading entirely.
			If procResult = 0 Then

				' Only the first row is read; any further rows are ignored.
				If rdr.Read Then
					' Column values are passed untyped to the constructor. The two date columns
					' are rebuilt from tick counts as UTC DateTimes, the same Ticks form that Save
					' writes.
					AccountRoleRef = New AccountRole( _
					  rdr("AccountRoleId"), _
					  rdr("AccountId"), _
					  rdr("Name"), _
					  rdr("Description"), _
					  rdr("IsPublic"), _
					  rdr("TemplateName"), _
					  New DateTime(rdr("CreationDate"), DateTimeKind.Utc), _
					  New DateTime(rdr("LastModifiedDate"), DateTimeKind.Utc))
					' Closes the reader once the row is read; the Finally block also disposes it,
					' which covers the path where Read returned False.
					rdr.Close()
				End If

				'Set the result object with the relevant data
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRole", _
					"The stored procedure AccountRoleGet executed successfully.")
				' Set only after the row is read, so a conversion error in the constructor (not a
				' SqlException) leaves the method as an exception once Finally has run.
				ret.SetResponse(ResponseStatus.Success, _
					2, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					"storedprocedurename=" & "AccountRoleGet")

			End If

		Catch ex As SqlException
			' Only SqlException is handled here; other exception types propagate after the Finally
			' block runs.
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRole", _
				"The stored procedure AccountRoleGet failed with the following exceptions...")

			ret.SetResponse(ResponseStatus.Error, _
				3, _
				"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
				"Generic", _
				"storedprocedurename=" & "AccountRoleGet")

			' Logs each SqlError in the exception separately, since one failing call can report
			' several.
			For Each Err As SqlClient.SqlError In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRole", _
					String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					Err.Procedure, Err.Number, Err.Message))
			Next

			' The Result gets the stack trace; the per-error details stay in the log.
			ret.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Account Role: {0}", _
				ex.StackTrace)
		Finally

			' The reader is disposed before the connection is closed because it reads over that
			' open connection.
			If Not rdr Is Nothing Then
				rdr.Dispose()
			End If

			If con.State = ConnectionState.Open Then
				con.Close()
				con.Dispose()
			End If

		End Try

		Return ret

	End Function

	''' <summary>
	''' Appends every role of the account to AccountRolesRef. The collection must already exist
	''' because the method never creates one, and existing items are kept, so calling twice with the
	''' same collection duplicates entries. An account with no roles yields success with nothing
	''' added.
	''' </summary>
	Friend Function GetAccountRoles( _
	 ByVal AccountId As Integer, _
	 ByRef AccountRolesRef As AccountRoleCollection) As Result

		Dim ret As New Result()
		Dim con As New SqlConnection()
		Dim rdr As IDataReader = Nothing
		' Reassigned for each row, so every Add receives a distinct object and earlier items are
		' not overwritten.
		Dim obj As AccountRole = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
			"Attempting to retrieve Account Roles from the database.")

		con.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			con.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
				String.Format("Executing stored procedure AccountRolesGet with parameters (@AccountId: {0}).", _
				AccountId))

			'Call the stored procedure
			Dim procResult As Integer = Helm4DB.AccountRolesGet( _
				con, _
				AccountId, _
				rdr)

			' A non-zero return leaves the collection untouched and ret without a response.
			If procResult = 0 Then

				' Read returns False once rows run out, so zero rows simply skip the loop.
				While rdr.Read()
					obj = New AccountRole( _
					  rdr("AccountRoleId"), _
					  rdr("AccountId"), _
					  rdr("Name"), _
					  rdr("Description"), _
					  rdr("IsPublic"), _
					  rdr("TemplateName"), _
					  New DateTime(rdr("CreationDate"), DateTimeKind.Utc), _
					  New DateTime(rdr("LastModifiedDate"), DateTimeKind.Utc))
					AccountRolesRef.Add(obj)
				End While

				rdr.Close()

				'Set the result object with the relevant data
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
					"The stored procedure AccountRolesGet executed successfully.")
				ret.SetResponse(ResponseStatus.Success, _
					2, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					"storedprocedurename=" & "AccountRolesGet")
			End If

		Catch ex As SqlException
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
				"The stored procedure AccountRolesGet failed with the following exceptions...")

			ret.SetResponse(ResponseStatus.Error, _
				3, _
				"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
				"Generic", _
				"storedprocedurename=" & "AccountRolesGet")

			For Each Err As SqlClient.SqlError In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
					String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					Err.Procedure, Err.Number, Err.Message))
			Next

			ret.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Account Roles: {0}", _
			 ex.StackTrace)
		Finally

			If Not rdr Is Nothing Then
				rdr.Dispose()
			End If

			If con.State = ConnectionState.Open Then
				con.Close()
				con.Dispose()
			End If

		End Try

		Return ret

	End Function

	''' <summary>
	''' Appends to AccountsRef every account linked to the given role via RoleAccountsGet. It has
	''' the same preconditions as GetAccountRoles: the caller supplies the collection and items are
	''' added, never cleared.
	''' </summary>
	Friend Function GetAccounts( _
	 ByVal AccountRoleId As Integer, _
	 ByRef AccountsRef As AccountCollection) As Result

		Dim ret As New Result
		Dim con As New SqlConnection
		Dim rdr As IDataReader = Nothing
		Dim obj As Account = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", _
			"Attempting to retrieve Accounts by Account Role from the database.")

		con.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			con.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", _
				String.Format("Executing stored procedure RoleAccountsGet with parameters (@AccountRoleId: {0}).", _
				AccountRoleId))

			'Call the stored procedure
			Dim procResult As Integer = Helm4DB.RoleAccountsGet( _
				con, _
				AccountRoleId, _
				rdr)

			If procResult = 0 Then

				While rdr.Read()
					' Arguments follow the Account constructor's order, with ParentAccountId first
					' and AccountId second; only the two date columns are converted, from ticks to
					' UTC.
					obj = New Account( _
					  rdr("ParentAccountId"), _
					  rdr("AccountId"), _
					  rdr("AccountName"), _
					  rdr("AccountStatus"), _
					  rdr("AccountRoleId"), _
					  rdr("EmailAddress"), _
					  rdr("CompanyName"), _
					  rdr("AddressLine1"), _
					  rdr("AddressLine2"), _
					  rdr("AddressLine3"), _
					  rdr("Town"), _
					  rdr("CountyCode"), _
					  rdr("CountryCode"), _
					  rdr("Postcode"), _
					  rdr("IsSignUp"), _
					  New DateTime(rdr("CreationDate"), DateTimeKind.Utc), _
					  New DateTime(rdr("LastModifiedDate"), DateTimeKind.Utc))
					AccountsRef.Add(obj)
				End While

				rdr.Close()

				'Set the result object with the relevant data
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", _
					"The stored procedure RoleAccountsGet executed successfully.")
				ret.SetResponse(ResponseStatus.Success, _
					2, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					"storedprocedurename=" & "RoleAccountsGet")

			End If

		Catch ex As SqlException
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", _
				"The stored procedure RoleAccountsGet failed with the following exceptions...")

			ret.SetResponse(ResponseStatus.Error, _
				3, _
				"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
				"Generic", _
				"storedprocedurename=" & "RoleAccountsGet")

			For Each Err As SqlClient.SqlError In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", _
					String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					Err.Procedure, Err.Number, Err.Message))
			Next

			ret.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Accounts by Account Role: {0}", _
				ex.StackTrace)
		Finally

			If Not rdr Is Nothing Then
				rdr.Dispose()
			End If

			If con.State = ConnectionState.Open Then
				con.Close()
				con.Dispose()
			End If

		End Try

		Return ret

	End Function

	''' <summary>
	''' For a new role it calls AccountRoleAdd and SetInteger receives the identity that call
	''' returns. For an existing role it calls AccountRoleUpdate only when IsDirty, and SetInteger
	''' receives the existing identity. A role that is neither new nor dirty reaches no database and
	''' returns a Result with no response set.
	''' </summary>
	Friend Function Save(ByRef AccountRoleRef As AccountRole) As Result

		Dim ret As New Result
		Dim con As New SqlConnection
		Dim procResult As Integer
		' Text only for the debug log; the values themselves go to the wrappers as typed
		' arguments.
		Dim strExecStmt As New StringBuilder

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Account Role data to the database.")

		' The connection string is set inside each branch, so the unchanged case never calls
		' HelmData.
		If AccountRoleRef.IsNew Then

			'Set the connection string
			con.ConnectionString = HelmData.GetInstance.GetConnStr()

			Try

				'Build a string with all of the parameters that will be used to call the stored procedure
				strExecStmt.AppendFormat("(@AccountId: {0}, @Name: {1}, ", _
					AccountRoleRef.AccountId, _
					AccountRoleRef.Name)
				strExecStmt.AppendFormat("@Description: {0}, @IsPublic: {1})", _
					AccountRoleRef.Description, _
					AccountRoleRef.IsPublic)
				' The Template property is sent as the template name, and the creation date goes
				' as its Ticks count, the form the Get methods read back.
				strExecStmt.AppendFormat("@TemplateName: {0}, @CreationDate: {1})", _
					AccountRoleRef.Template, _
					AccountRoleRef.CreationDateUTC.Ticks)

				'Open the database connection
				con.Open()


				'Call the stored procedure
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
					String.Format("Executing stored procedure AccountRoleAdd with parameters {0}.", _
					strExecStmt.ToString()))

				' Filled by AccountRoleAdd through ByRef arguments: the new identity and a row
				' count.
				Dim AccountRoleIdResult As Integer
				Dim RowCount As Integer

				' No last-modified value is passed on insert, only CreationDateUTC.
				procResult = Helm4DB.AccountRoleAdd(con, _
					AccountRoleRef.AccountId, _
					AccountRoleRef.Name, _
					AccountRoleRef.Description, _
					AccountRoleRef.IsPublic, _
					AccountRoleRef.Template, _
					AccountRoleRef.CreationDateUTC.Ticks, _
					AccountRoleIdResult, _
					RowCount)


				'AccountRoleAdd returns a result value of 0 for success
				'all other values are errors
				If procResult = 0 Then

					'Set the result object with the relevant data
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
						"The stored procedure AccountRoleAdd executed successfully.")
					ret.SetResponse(ResponseStatus.Success, _
						2, _
						"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
						"Generic", _
						"storedprocedurename=" & "AccountRoleAdd")
					' The new identity is handed back only through the Result; this method does
					' not write it onto AccountRoleRef.
					ret.SetInteger(AccountRoleIdResult)
					' Clearing both flags makes a second Save with no changes do nothing. On a
					' non-zero return or an exception they stay set, so a retry repeats the add.
					AccountRoleRef.IsNew = False
					AccountRoleRef.IsDirty = False
				End If

			Catch ex As SqlException

				'A SqlException occurred call the stored procedure
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
					"The stored procedure AccountRoleAdd failed with the following exceptions...")

				ret.SetResponse(ResponseStatus.Error, _
					3, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					"storedprocedurename=" & "AccountRoleAdd")

				For Each Err As SqlClient.SqlError In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
						String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
						Err.Procedure, Err.Number, Err.Message))
				Next

				ret.AdvancedErrors = String.Format("An exception occurred while attempting to add an Account Role: {0}", _
					ex.StackTrace)
			Finally
				If con.State = ConnectionState.Open Then
					con.Close()
					con.Dispose()
				End If
			End Try


		Else
			'Update the existing object in the database
			If AccountRoleRef.IsDirty Then

				'Set the connection string
				con.ConnectionString = HelmData.GetInstance.GetConnStr()

				' Reached only for an existing role flagged IsDirty.
				Try

					'Build a string with all of the parameters that will be used to call the stored procedure
					strExecStmt.AppendFormat("(@AccountRoleId: {0}, @AccountId: {1}, ", _
						AccountRoleRef.AccountRoleId, _
						AccountRoleRef.AccountId)
					strExecStmt.AppendFormat("@Name: {0}, @Description: {1}, ", _
						AccountRoleRef.Name, _
						AccountRoleRef.Description)
					strExecStmt.AppendFormat("@IsPublic: {0}, @TemplateName: {1}, ", _
						AccountRoleRef.IsPublic, _
						AccountRoleRef.Template)
					strExecStmt.AppendFormat("@LastModifiedDate: {0})", _
						AccountRoleRef.LastModifiedDateUTC.Ticks)

					'Open the database connection
					con.Open()

					'Call the stored procedure
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
						String.Format("Executing stored procedure AccountRoleUpdate with parameters {0}.", _
						strExecStmt.ToString()))
					Dim RowCount As Integer

					' LastModifiedDateUTC is sent as it stands on the object; Save does not stamp
					' it, so callers wanting a new time must set it before saving.
					procResult = Helm4DB.AccountRoleUpdate(con, _
						AccountRoleRef.AccountRoleId, _
						AccountRoleRef.AccountId, _
						AccountRoleRef.Name, _
						AccountRoleRef.Description, _
						AccountRoleRef.IsPublic, _
						AccountRoleRef.Template, _
						AccountRoleRef.LastModifiedDateUTC.Ticks, _
						RowCount)

					'AccountRoleUpdate will return a result value of 0 for success
					'all other values are errors

					If procResult = 0 Then

						'Set the result object with the relevant data
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
							"The stored procedure AccountRoleUpdate executed successfully.")
						ret.SetResponse(ResponseStatus.Success, _
							2, _
							"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
							"Generic", _
							"storedprocedurename=" & "AccountRoleUpdate")
						' Returns the existing identity, so callers read the Result the same way
						' after an add or an update.
						ret.SetInteger(AccountRoleRef.AccountRoleId)
						AccountRoleRef.IsNew = False
						AccountRoleRef.IsDirty = False
					End If

				Catch ex As SqlException

					'A SqlException occurred call the stored procedure
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
						"The stored procedure AccountRoleUpdate failed with the following exceptions...")

					ret.SetResponse(ResponseStatus.Error, _
						3, _
						"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
						"Generic", _
						"storedprocedurename=" & "AccountRoleUpdate")

					For Each Err As SqlClient.SqlError In ex.Errors
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
							String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
							Err.Procedure, Err.Number, Err.Message))
					Next

					ret.AdvancedErrors = String.Format("An exception occurred while attempting to update an Account Role: {0}", _
						ex.StackTrace)
				Finally
					If con.State = ConnectionState.Open Then
						con.Close()
						con.Dispose()
					End If
				End Try

			End If

		End If

		Return ret

	End Function

	''' <summary>
	''' Deletes the row identified by the role's AccountRoleId, leaving the object and its flags
	''' untouched. On success, the deleted identity is returned through SetInteger.
	''' </summary>
	Friend Function Delete(ByRef AccountRoleRef As AccountRole) As Result


		Dim ret As New Result
		Dim con As New SqlConnection

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
			"Attempting to delete an Account Role from the database.")

		con.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try

			con.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
				String.Format("Executing stored procedure AccountRoleDelete with parameters (@AccountRoleId: {0}).", _
				AccountRoleRef.AccountRoleId))

			'Call the stored procedure
			Dim RowCount As Integer
			' Success is decided by the procedure's return value.
			Dim procResult As Integer = Helm4DB.AccountRoleDelete(con, AccountRoleRef.AccountRoleId, RowCount)

			If procResult = 0 Then

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
					"The stored procedure AccountRoleDelete executed successfully.")
				ret.SetResponse(ResponseStatus.Success, _
					2, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					"storedprocedurename=" & "AccountRoleDelete")
				ret.SetInteger(AccountRoleRef.AccountRoleId)

			End If

		Catch ex As SqlClient.SqlException

			' As in the read methods, only SqlException is handled; anything else propagates after
			' the Finally block.
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
				"The stored procedure AccountRoleDelete failed with the following exceptions...")

			ret.SetResponse(ResponseStatus.Error, _
				3, _
				"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
				"Generic", _
				"storedprocedurename=" & "AccountRoleDelete")

			For Each Err As SqlClient.SqlError In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
					String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					Err.Procedure, Err.Number, Err.Message))
			Next

			ret.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Account Role: {0}", _
				ex.StackTrace)
		Finally

			' No reader is used here, so only the connection needs closing.
			If con.State = ConnectionState.Open Then
				con.Close()
				con.Dispose()
			End If
		End Try

		' Returned without a response when AccountRoleDelete gives a non-zero value.
		Return ret

	End Function

End Class
