' Provides the shared database operations for Plan records and for their links to account roles.
' Each operation is a self-contained round trip: it builds a SqlConnection from the string
' HelmData returns, opens it, calls one Helm4DB stored-procedure wrapper, turns the return code
' and any rows into a Result, and closes the connection in a Finally block. No state is shared
' between calls apart from that connection-string source, so the methods can be called in any
' order. Rows reach the caller through ByRef Plan, PlanCollection or AccountRoleCollection
' arguments. The Result carries the status and code, and after a SQL error its AdvancedErrors
' holds the stack trace.
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports System.Data.SqlClient

Friend NotInheritable Class PlanEngine
	''' <summary>
	''' Passed as the class argument of every Log call below, so entries from these methods can be
	''' filtered by this one name.
	''' </summary>
	Const CLASS_NAME As String = "PlanEngine"

#Region "Constructor"
	''' <summary>
	''' The constructor is private and the class is NotInheritable, so no instance can be created
	''' from outside. Callers use the Friend Shared methods directly.
	''' </summary>
	Private Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
	End Sub
#End Region

#Region "Shared Methods"

#Region "Business Methods"
	''' <summary>
	''' Builds an unsaved Plan from the arguments and persists it through the Plan's own Save. It
	''' returns the Result from Save, or a Failed Result with code 1 if any exception is thrown.
	''' StartDate and EndDate are passed through unchanged as Long values.
	''' </summary>
	Friend Shared Function Create( _
		ByVal AccountId As Integer, _
		ByVal PlanTemplateId As Integer, _
		ByVal Name As String, _
		ByVal IsAvailable As Boolean, _
		ByVal LimitPerAccount As Integer, _
		ByVal StartDate As Long, _
		ByVal EndDate As Long, _
		ByVal IsShared As Boolean, _
		ByVal IsAvailableToAllRoles As Boolean, _
		ByRef PlanRef As Plan) As Result

		Dim res As Result = Nothing
		' Read once so that CreationDate and LastModifiedDate of the new Plan get the same UTC
		' instant.
		Dim date_now As DateTime = DateTime.UtcNow

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a Plan.")

		Try
			' PlanId -1 marks the Plan as not yet stored. PlanRef is assigned before Save runs, so
			' the caller still holds this object when Save fails or throws.
			PlanRef = New Plan(-1, AccountId, PlanTemplateId, Name, IsAvailable, LimitPerAccount, StartDate, EndDate, IsShared, IsAvailableToAllRoles, date_now, date_now)
			res = PlanRef.Save()

			' Only the log text depends on the status here; the Result from Save is returned
			' either way.
			If (res.Status = ResponseStatus.Success) Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Plan (Identity: {0}, Name: {1}).", PlanRef.PlanId, PlanRef.Name))
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Plan {0}.", Name))
			End If
		Catch ex As Exception
			' Catches every exception type, whereas the other methods in this class catch only
			' SqlException. The message goes to the log, while AdvancedErrors receives the stack
			' trace.
			Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a Plan.", ex.Message))
			' res is still Nothing when the Plan constructor or Save threw, so a new Result is
			' built before the failure is set on it.
			res = New Result()
			res.SetResponse(ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			res.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan: {0}.", ex.StackTrace)
		End Try

		Return res
	End Function

	''' <summary>
	''' Reads a single Plan by id into PlanRef. PlanRef is replaced only when the procedure returns
	''' 0 and yields at least one row. With zero rows the method still reports Success, and PlanRef
	''' keeps whatever value the caller passed in.
	''' </summary>
	Friend Shared Function GetPlan(ByVal PlanId As Integer, ByRef PlanRef As Plan) As Result
		Dim res As New Result()

		Dim conn As New SqlClient.SqlConnection()
		' Declared outside the Try so the Finally block can reach it whether or not the wrapper
		' ever assigns it.
		Dim reader As IDataReader = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlan", "Attempting to retrieve a Plan from the database.")

		' The connection string is fetched on every call, so each method works against whatever
		' HelmData returns at that moment.
		conn.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			conn.Open()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlan", String.Format("Executing stored procedure PlanGet with parameters (@PlanId: {0}).", PlanId))

			' The wrapper receives the open connection and hands back the reader. The reader can
			' still be Nothing if the wrapper does not set it, which the Finally block allows for.
			Dim ret_code As Integer = Helm4DB.PlanGet(conn, PlanId, reader)

			' A non-zero return code skips both the reading and SetResponse, so the caller gets
			' the Result exactly as New Result() left it.
			If (ret_code = 0) Then
				' Only the first row is used; any further rows are ignored.
				If (reader.Read()) Then
					' Values are cast with CType, so a DBNull or mistyped column raises an
					' InvalidCastException. That exception is not caught here and leaves the
					' method after the Finally block. CreationDate and LastModifiedDate are stored
					' as tick counts, so 864000000000, one day of 100-nanosecond ticks, becomes
					' 0001-01-02 00:00 UTC. StartDate and EndDate go to Plan as raw Long values.
					PlanRef = New Plan(CType(reader("PlanId"), Integer), CType(reader("AccountId"), Integer), CType(reader("PlanTemplateId"), Integer), CType(reader("Name"), String), CType(reader("Available"), Boolean), CType(reader("LimitPerAccount"), Integer), CType(reader("StartDate"), Long), CType(reader("EndDate"), Long), CType(reader("IsShared"), Boolean), CType(reader("IsAvailableToAllRoles"), Boolean), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
					' Closed only when a row was read; the Finally block disposes the reader in
					' every case.
					reader.Close()
				End If

				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlan", "The stored procedure PlanGet executed successfully.")
				' Code 2 with the procedure name marks success. The same GUID and Generic key
				' appear in every response built in this class.
				res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanGet"))
			End If
		Catch sql_ex As SqlException
			Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlan", String.Format("The stored procedure PlanGet failed with the following exceptions..."))
			' Code 3 marks a SQL failure. Each SqlError is logged separately below, while
			' AdvancedErrors gets only the stack trace.
			res.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanGet"))

			For Each exc As SqlError In sql_ex.Errors
				Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlan", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
			Next

			res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Plan (Plan Id: {0}): {1}", PlanId, sql_ex.StackTrace)
		Finally
			' The reader is disposed before the connection it reads from is closed.
			If reader IsNot Nothing Then
				reader.Dispose()
			End If

			' Close and Dispose run only when the connection reached the Open state.
			If conn.State = ConnectionState.Open Then
				conn.Close()
				conn.Dispose()
			End If
		End Try

		Return res
	End Function

	''' <summary>
	''' Appends every Plan with the given template id to PlansRef. The collection is not cleared
	''' first, so the new Plans follow whatever it already holds. PlansRef must already be an
	''' instance because Add is called on it directly.
	''' </summary>
	Friend Shared Function GetPlansByTemplateId(ByVal TemplateId As Integer, ByRef PlansRef As PlanCollection) As Result
		Dim res As New Result()
		Dim conn As New SqlClient.SqlConnection()
		Dim reader As IDataReader = Nothing
		Dim current_plan As Plan = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByTemplateId", "Attempting to retrieve Plans from the database.")

		conn.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			conn.Open()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByTemplateId", String.Format("Executing stored procedure PlansGetByTemplateId with parameters (@TemplateId: {0}).", TemplateId))

			Dim ret_code As Integer = Helm4DB.PlansGetByTemplateId(conn, TemplateId, reader)

			If (ret_code = 0) Then
				' Each row becomes one Plan, using the same column mapping and tick conversion as
				' GetPlan. If a cast fails partway through, the Plans added so far stay in the
				' collection.
				While reader.Read()
					current_plan = New Plan(CType(reader("PlanId"), Integer), CType(reader("AccountId"), Integer), CType(reader("PlanTemplateId"), Integer), CType(reader("Name"), String), CType(reader("Available"), Boolean), CType(reader("LimitPerAccount"), Integer), CType(reader("StartDate"), Long), CType(reader("EndDate"), Long), CType(reader("IsShared"), Boolean), CType(reader("IsAvailableToAllRoles"), Boolean), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
					PlansRef.Add(current_plan)
				End While

				' Closed after the loop has drained all rows; the Finally block still disposes it.
				reader.Close()

				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByTemplateId", "The stored procedure PlansGetByTemplateId executed successfully.")
				res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlansGetByTemplateId"))
			End If
		Catch sql_ex As SqlException
			Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByTemplateId", String.Format("The stored procedure PlansGetByTemplateId failed with the following exceptions..."))
			res.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlansGetByTemplateId"))

			For Each exc As SqlError In sql_ex.Errors
				Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByTemplateId", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
			Next

			res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plans for Plan Template Id {0}: {1}", TemplateId, sql_ex.StackTrace)
		Finally
			If reader IsNot Nothing Then
				reader.Dispose()
			End If

			If conn.State = ConnectionState.Open Then
				conn.Close()
				conn.Dispose()
			End If
		End Try

		Return res
	End Function

	''' <summary>
	''' Follows the same flow as GetPlansByTemplateId, keyed by account id through
	''' PlansGetByAccountId. Results are appended to the existing PlansRef, and an account with no
	''' plans yields Success with the collection unchanged.
	''' </summary>
	Friend Shared Function GetPlans(ByVal AccountId As Integer, ByRef PlansRef As PlanCollection) As Result
		Dim res As New Result()
		Dim conn As New SqlClient.SqlConnection()
		Dim current_plan As Plan = Nothing
		Dim reader As IDataReader = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlans", "Attempting to retrieve Plans from the database.")

		conn.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			conn.Open()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlans", String.Format("Executing stored procedure PlansGetByAccountId with parameters (@AccountId: {0}).", AccountId))

			Dim ret_code As Integer = Helm4DB.PlansGetByAccountId(conn, AccountId, reader)

			If (ret_code = 0) Then
				' Plans are added in the order the procedure returns the rows.
				While reader.Read()
					current_plan = New Plan(CType(reader("PlanId"), Integer), CType(reader("AccountId"), Integer), CType(reader("PlanTemplateId"), Integer), CType(reader("Name"), String), CType(reader("Available"), Boolean), CType(reader("LimitPerAccount"), Integer), CType(reader("StartDate"), Long), CType(reader("EndDate"), Long), CType(reader("IsShared"), Boolean), CType(reader("IsAvailableToAllRoles"), Boolean), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
					PlansRef.Add(current_plan)
				End While

				reader.Close()

				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlans", "The stored procedure PlansGetByAccountId executed successfully.")
				res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlansGetByAccountId"))
			End If
		Catch sql_ex As SqlException
			Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlans", String.Format("The stored procedure PlansGetByAccountId failed with the following exceptions..."))
			res.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlansGetByAccountId"))

			For Each exc As SqlError In sql_ex.Errors
				Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlans", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
			Next

			res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plans for Account Id {0}: {1}", AccountId, sql_ex.StackTrace)
		Finally
			If reader IsNot Nothing Then
				reader.Dispose()
			End If

			If conn.State = ConnectionState.Open Then
				conn.Close()
				conn.Dispose()
			End If
		End Try

		Return res
	End Function


   ''' <summary>
   ''' Get all plans attached to AccountRoleId
   ''' </summary>
   ''' <returns>whether it is successfully add to PlanCollection</returns>
   Friend Shared Function GetPlansByAccountRoleId(ByVal AccountRoleId As Integer, ByRef PlansRef As PlanCollection) As Result

     Dim res As New Result()
     Dim conn As New SqlClient.SqlConnection()
     Dim current_plan As Plan = Nothing
     Dim reader As IDataReader = Nothing

     Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByAccountRoleId", "Attempting to retrieve Plans from the database.")

     conn.ConnectionString = HelmData.GetInstance.GetConnStr()

     Try
       conn.Open()
       Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByAccountRoleId", String.Format("Executing stored procedure PlansGetByAccountRoleId with parameters (@AccountRoleId: {0}).", AccountRoleId))

       ' Behaves like GetPlans, appending to PlansRef. The returned Result, not a Boolean, tells
       ' whether the procedure succeeded, and a role with no plans still yields Success.
       Dim ret_code As Integer = Helm4DB.PlansGetByAccountRoleId(conn, AccountRoleId, reader)

       If (ret_code = 0) Then
         While reader.Read()
           ' This is the multi-line form of the Plan mapping used in the other list methods. Keep
           ' the column list in step with them whenever the Plan constructor changes.
           current_plan = New Plan( _
              CType(reader("PlanId"), Integer), _
              CType(reader("AccountId"), Integer), _
              CType(reader("PlanTemplateId"), Integer), _
              CType(reader("Name"), String), _
              CType(reader("Available"), Boolean), _
              CType(reader("LimitPerAccount"), Integer), _
              CType(reader("StartDate"), Long), _
              CType(reader("EndDate"), Long), _
              CType(reader("IsShared"), Boolean), _
              CType(reader("IsAvailableToAllRoles"), Boolean), _
              New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), _
              New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))

           PlansRef.Add(current_plan)
         End While

         reader.Close()

         Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByAccountRoleId", "The stored procedure PlansGetByAccountRoleId executed successfully.")
         res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlansGetByAccountRoleId"))
       End If
     Catch sql_ex As SqlException
       Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByAccountRoleId", String.Format("The stored procedure PlansGetByAccountRoleId failed with the following exceptions..."))
       res.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlansGetByAccountRoleId"))

       For Each exc As SqlError In sql_ex.Errors
         Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPlansByAccountRoleId", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
       Next

       res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plans for Account Role Id {0}: {1}", AccountRoleId, sql_ex.StackTrace)
     Finally
       If reader IsNot Nothing Then
         reader.Dispose()
       End If

       If conn.State = ConnectionState.Open Then
         conn.Close()
         conn.Dispose()
       End If
     End Try

     Return res
   End Function

   ''' <summary>
   ''' Links an account role to a plan through PlanAccountRoleAdd and stamps the link with the
   ''' current UTC time in ticks. No reader is involved, so the Finally block only closes the
   ''' connection.
   ''' </summary>
   Friend Shared Function AddAccountRole(ByVal PlanId As Integer, ByVal AccountRoleId As Integer) As Result
		Dim res As New Result()
		Dim conn As New SqlClient.SqlConnection()
		' Receives the wrapper's output id. Nothing puts it in the Result, so callers see only the
		' status.
		Dim ret_id As Integer

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddAccountRole", "Attempting to add a Plan Account Role to the database.")

		conn.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			conn.Open()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddAccountRole", String.Format("Executing stored procedure PlanAccountRoleAdd with parameters (@PlanId: {0}, @AccountRoleId: {1}).", PlanId, AccountRoleId))

			' DateTime.UtcNow.Ticks is evaluated at this call, so the stored timestamp is the
			' moment the procedure runs rather than when the caller decided to link the role.
			Dim ret_code As Integer = Helm4DB.PlanAccountRoleAdd(conn, PlanId, AccountRoleId, DateTime.UtcNow.Ticks, ret_id)

			' As in the read methods, a non-zero return code from the wrapper sets no response at
			' all.
			If (ret_code = 0) Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddAccountRole", "The stored procedure PlanAccountRoleAdd executed successfully.")
				res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanAccountRoleAdd"))
			End If
		Catch sql_ex As SqlException
			Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddAccountRole", String.Format("The stored procedure PlanAccountRoleAdd failed with the following exceptions..."))
			res.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanAccountRoleAdd"))

			For Each exc As SqlError In sql_ex.Errors
				Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddAccountRole", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
			Next

			res.AdvancedErrors = String.Format("An exception occurred while attempting to add Plan Account Role (Plan Id {0}, Account Role Id {1}): {2}", PlanId, AccountRoleId, sql_ex.StackTrace)
		Finally
			If conn.State = ConnectionState.Open Then
				conn.Close()
				conn.Dispose()
			End If
		End Try

		Return res

	End Function

	''' <summary>
	''' Mirrors AddAccountRole but calls PlanAccountRoleDelete for the plan and role pair. A
	''' non-zero return code leaves the Result unset, and the output id in ret_id is not used.
	''' </summary>
	Friend Shared Function RemoveAccountRole(ByVal PlanId As Integer, ByVal AccountRoleId As Integer) As Result
		Dim res As New Result()
		Dim conn As New SqlClient.SqlConnection()
		Dim ret_id As Integer

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveAccountRole", "Attempting to remove a Plan Account Role from the database.")
		conn.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			conn.Open()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveAccountRole", String.Format("Executing stored procedure PlanAccountRoleDelete with parameters (@PlanId: {0}, @AccountRoleId: {1}).", PlanId, AccountRoleId))

			Dim ret_code As Integer = Helm4DB.PlanAccountRoleDelete(conn, PlanId, AccountRoleId, ret_id)

			If (ret_code = 0) Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveAccountRole", "The stored procedure PlanAccountRoleDelete executed successfully.")
				res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanAccountRoleDelete"))
			End If
		Catch sql_ex As SqlException
			Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveAccountRole", String.Format("The stored procedure PlanAccountRoleDelete failed with the following exceptions..."))
			res.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanAccountRoleDelete"))

			For Each exc As SqlError In sql_ex.Errors
				Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveAccountRole", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
			Next

			res.AdvancedErrors = String.Format("An exception occurred while attempting to delete Plan Account Role (Plan Id {0}, Account Role Id {1}): {2}", PlanId, AccountRoleId, sql_ex.StackTrace)
		Finally
			If (conn.State = ConnectionState.Open) Then
				conn.Close()
				conn.Dispose()
			End If
		End Try

		Return res
	End Function

	''' <summary>
	''' Appends the account roles linked to a plan to AccountRolesRef without clearing it first.
	''' Each role's CreationDate and LastModifiedDate ticks are converted to UTC DateTime values,
	''' just as for Plan rows.
	''' </summary>
	Friend Shared Function GetAccountRoles(ByVal PlanId As Integer, ByRef AccountRolesRef As AccountRoleCollection) As Result
		Dim res As New Result()
		Dim conn As New SqlClient.SqlConnection()
		Dim account_role As AccountRole = Nothing
		Dim reader As IDataReader = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountRoles", "Attempting to retrieve Account Roles from the database.")

		conn.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			conn.Open()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountRoles", String.Format("Executing stored procedure PlanAccountRolesGet with parameters (@PlanId: {0}).", PlanId))

			Dim ret_code As Integer = Helm4DB.PlanAccountRolesGet(conn, PlanId, reader)

			If (ret_code = 0) Then
				While reader.Read()
					' Description and TemplateName are cast to String, so a DBNull in either
					' raises an InvalidCastException. The SqlException handler does not catch that
					' exception.
					account_role = New AccountRole(CType(reader("AccountRoleId"), Integer), CType(reader("AccountId"), Integer), CType(reader("Name"), String), CType(reader("Description"), String), CType(reader("IsPublic"), Boolean), CType(reader("TemplateName"), String), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
					AccountRolesRef.Add(account_role)
				End While

				reader.Close()

				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountRoles", "The stored procedure PlanAccountRolesGet executed successfully.")
				res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanAccountRolesGet"))
			End If
		Catch sql_ex As SqlException
			Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountRoles", String.Format("The stored procedure PlanAccountRolesGet failed with the following exceptions..."))
			res.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanAccountRolesGet"))

			For Each exc As SqlError In sql_ex.Errors
				Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountRoles", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
			Next

			res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Account Roles for Plan Id {0}: {1}", PlanId, sql_ex.StackTrace)
		Finally
			If reader IsNot Nothing Then
				reader.Dispose()
			End If

			If conn.State = ConnectionState.Open Then
				conn.Close()
				conn.Dispose()
			End If
		End Try

		Return res
	End Function

	''' <summary>
	''' Persists a Plan according to its IsNew and IsDirty flags. A new Plan goes through PlanAdd
	''' and an existing dirty Plan through PlanUpdate; a Plan that is neither causes no database
	''' call and returns an unset Result. Both flags are cleared only on a zero return code, so a
	''' failed save can be retried with the same object.
	''' </summary>
	Friend Shared Function Save(ByRef PlanRef As Plan) As Result
		Dim res As Result = New Result()
		Dim conn As New SqlClient.SqlConnection()
		' Collects the parameter values only for the debug log line; the wrapper call receives the
		' values separately.
		Dim sb As New StringBuilder()

		Dim newPlanId As Integer
		' Passed to both PlanAdd and PlanUpdate, but nothing below reads it after either call.
		Dim newPlanLimitId As Integer

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Plan data to the database.")

		If PlanRef.IsNew Then
			conn.ConnectionString = HelmData.GetInstance.GetConnStr()

			Try
				sb.AppendFormat("(@AccountId: {0}, @PlanTemplateId: {1}, ", PlanRef.AccountId, PlanRef.TemplateId)
				sb.AppendFormat("@Name: {0}, @IsAvailable: {1}, ", PlanRef.Name, PlanRef.IsAvailable)
				' The start date is sent as StartDateUTC.Ticks and the end date comes from
				' EndDateTicks, so both reach the procedure as Long tick counts.
				sb.AppendFormat("@LimitPerAccount: {0}, @StartDate: {1}, ", PlanRef.LimitPerAccount, PlanRef.StartDateUTC.Ticks)
				sb.AppendFormat("@EndDate: {0}, @IsShared: {1}, ", PlanRef.EndDateTicks, PlanRef.IsShared)
				sb.AppendFormat("@IsAvailableToAllRoles: {0}, @CreationDate: {1})", PlanRef.IsAvailableToAllRoles, PlanRef.CreationDateUTC.Ticks)

				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure PlanAdd with parameters {0}.", sb.ToString()))

				' newPlanId is read after this call and supplies the identity of the inserted row
				' to the Result.
				Dim ret_code As Integer = Helm4DB.PlanAdd(conn, _
					PlanRef.AccountId, _
					PlanRef.TemplateId, _
					PlanRef.Name, _
					PlanRef.IsAvailable, _
					PlanRef.LimitPerAccount, _
					PlanRef.StartDateUTC.Ticks, _
					PlanRef.EndDateTicks, _
					PlanRef.IsShared, _
					PlanRef.IsAvailableToAllRoles, _
					PlanRef.CreationDateUTC.Ticks, _
					newPlanId, _
					newPlanLimitId _
				)

				If (ret_code = 0) Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PlanAdd executed successfully.")
					res.SetResponse(ResponseStatus.Success, _
					2, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					String.Format("storedprocedurename={0}", "PlanAdd"))

					' The new identity travels back only through the Result. PlanRef.PlanId is not
					' assigned in this method, so callers that need the id read it from the
					' Result.
					res.SetInteger(newPlanId)

					' Insert was successful therefore mark state of Plan as false.
					PlanRef.IsNew = False
					PlanRef.IsDirty = False
				End If
			Catch sql_ex As SqlException
				Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The stored procedure PlanAdd failed with the following exceptions..."))
				res.SetResponse(ResponseStatus.Failed, _
					3, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					String.Format("storedprocedurename={0}", "PlanAdd"))

				For Each exc As SqlError In sql_ex.Errors
					Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
				Next

				res.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan: {0}", sql_ex.StackTrace)
			Finally
				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try
		Else
			' A clean existing Plan falls through without opening a connection, and res keeps its
			' initial state.
			If PlanRef.IsDirty Then
				conn.ConnectionString = HelmData.GetInstance.GetConnStr()

				Try
					sb.AppendFormat("(@PlanId: {0}, @AccountId: {1}, ", PlanRef.PlanId, PlanRef.AccountId)
					sb.AppendFormat("@PlanTemplateId: {0} @Name: {1}, ", PlanRef.TemplateId, PlanRef.Name)
					sb.AppendFormat("@IsAvailable: {0}, @LimitPerAccount: {1}, ", PlanRef.IsAvailable, PlanRef.LimitPerAccount)
					sb.AppendFormat("@StartDate: {0}, @EndDate: {1}, ", PlanRef.StartDateUTC.Ticks, PlanRef.EndDateTicks)
					sb.AppendFormat("@IsShared: {0}, @IsAvailableToAllRoles: {1} ", PlanRef.IsShared, PlanRef.IsAvailableToAllRoles)
					sb.AppendFormat("@LastModifiedDate: {0})", PlanRef.LastModifiedDateUTC.Ticks)

					conn.Open()
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure PlanUpdate with parameters {0}.", sb.ToString()))

					' Sends the Plan's LastModifiedDateUTC as it stands. This method does not
					' refresh it, so the caller must set it before saving if it should change.
					Dim ret_code As Integer = Helm4DB.PlanUpdate(conn, _
						PlanRef.PlanId, _
						PlanRef.AccountId, _
						PlanRef.TemplateId, _
						PlanRef.Name, _
						PlanRef.IsAvailable, _
						PlanRef.LimitPerAccount, _
						PlanRef.StartDateUTC.Ticks, _
						PlanRef.EndDateTicks, _
						PlanRef.IsShared, _
						PlanRef.IsAvailableToAllRoles, _
						PlanRef.LastModifiedDateUTC.Ticks, _
						newPlanLimitId _
						) '@NewPlanLimitId 

					If (ret_code = 0) Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure PlanUpdate executed successfully.")
						res.SetResponse(ResponseStatus.Success, _
						2, _
						"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
						"Generic", _
						String.Format("storedprocedurename={0}", "PlanUpdate"))

						' Returns the existing identity, so Save callers can read the id from the
						' Result after both an insert and an update.
						res.SetInteger(PlanRef.PlanId)

						' Update was successful therefore mark state of Plan as false.
						PlanRef.IsNew = False
						PlanRef.IsDirty = False
					End If
				Catch sql_ex As SqlException
					Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The stored procedure PlanUpdate failed with the following exceptions..."))
					res.SetResponse(ResponseStatus.Failed, _
						3, _
						"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
						"Generic", _
						String.Format("storedprocedurename={0}", "PlanUpdate"))

					For Each exc As SqlError In sql_ex.Errors
						Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
					Next

					res.AdvancedErrors = String.Format("An exception occurred while attempting to update a Plan: {0}", sql_ex.StackTrace)
				Finally
					If conn.State = ConnectionState.Open Then
						conn.Close()
						conn.Dispose()
					End If
				End Try
			End If
		End If

		Return res
	End Function

	''' <summary>
	''' Removes the row matching PlanRef.PlanId through PlanDelete and, on a zero return code,
	''' returns that id in the Result. The Plan object and its IsNew and IsDirty flags are left
	''' untouched, even though it is passed ByRef.
	''' </summary>
	Friend Shared Function Delete(ByRef PlanRef As Plan) As Result
		Dim res As New Result()
		Dim conn As New SqlClient.SqlConnection()
		' Output from the wrapper that nothing here reads.
		Dim ret_id As Integer

		Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Plan from the database.")
		conn.ConnectionString = HelmData.GetInstance.GetConnStr()

		Try
			conn.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure PlanDelete with parameters (@PlanId: {0}).", PlanRef.PlanId))

			Dim ret_code As Integer = Helm4DB.PlanDelete(conn, PlanRef.PlanId, ret_id)

			If (ret_code = 0) Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure PlanDelete executed successfully.")
				res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanDelete"))
				res.SetInteger(PlanRef.PlanId)
			End If
		Catch sql_ex As SqlException
			Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The stored procedure PlanDelete failed with the following exceptions..."))
			res.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "PlanDelete"))

			For Each exc As SqlError In sql_ex.Errors
				Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", exc.Procedure, exc.Number, exc.Message))
			Next

			res.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan: {0}", sql_ex.StackTrace)
		Finally
			' As elsewhere, Close and Dispose run only when Open succeeded.
			If (conn.State = ConnectionState.Open) Then
				conn.Close()
				conn.Dispose()
			End If
		End Try

		Return res
	End Function
#End Region

#End Region

End Class
