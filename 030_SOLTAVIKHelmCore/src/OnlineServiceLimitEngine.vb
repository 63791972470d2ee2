#Region " Imports "

Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports SOLTAVIK.Base.BaseConfigInfo
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Language
Imports SOLTAVIK.Registry
Imports Microsoft.Practices.EnterpriseLibrary.Caching

#End Region 'Imports

''' <summary>
''' All members are Shared, and each database call opens and closes its own connection. Outcomes
''' are reported through a Result object, except GetTotalUsage, which returns a bare Long.
''' </summary>
Friend NotInheritable Class OnlineServiceLimitEngine

#Region " Declarations "

	''' <summary>Class name constant defined for logging purposes</summary>
	Private Const CLASS_NAME As String = "OnlineServiceServiceExtensionEngine"

#End Region 'Declarations

#Region " General Procedures "


	''' <summary>Class constructor</summary>
	Shared Sub New()

		''log a message
		Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Constructor", "Creating a new object instance.")

	End Sub 'New

#End Region 'General Procedures

#Region " CRUD Procedures "

	''' <summary>Create a new, generic Online Service Limit.</summary>
	''' <param name="LimitRef">The Limit object to create.</param>
	''' <param name="OnlineServiceId">The Online Service Id related to the limit object to create.</param>
	''' <param name="UsageValue">The usage value for this limit object.</param>
	''' <param name="OnlineServiceLimitRef">The Online Service Limit object that has been created.</param>
	''' <returns>A Result object indicating success or failure.  If the method fails, the Result object will contain information about the cause of the failure.  If the method succeeds, the Result object will contain the results.</returns>
	Friend Shared Function Create(ByRef LimitRef As Limit, _
		ByVal OnlineServiceId As Integer, _
		ByVal UsageValue As Long, _
		ByRef OnlineServiceLimitRef As OnlineServiceLimit) As Result

		' The value is in UTC because stored ticks are read back as DateTimeKind.Utc. One
		' instant is used for both dates, so they match on a new limit.
		Dim CurrentDateTime As Date   ''used to populate the creation and last modified dates
		' This stays Nothing only until SetUsage or the Catch block assigns it, so it is never
		' returned empty.
		Dim Result As Result = Nothing

		''initialize variables
		CurrentDateTime = Date.UtcNow

		'Log an extensive message
		Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Create", "Attempting to create an Online Service Limit.")

		' No database call is made in this method itself. A Nothing LimitRef or any other
		' exception is caught below and turned into a SystemError Result.
		Try

			''create new Online Service Limit instance.
			OnlineServiceLimitRef = New OnlineServiceLimit(LimitRef.Name, LimitRef.GetFriendlyName(False), LimitRef.Type, OnlineServiceId, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, LimitRef.OnlineServiceType.Code, True, 0, CurrentDateTime, CurrentDateTime)

			''Create the Result object that will be returned by this method.
			Result = OnlineServiceLimitRef.SetUsage(UsageValue, LimitActionType.Set, True)

			' OnlineServiceLimitRef is already assigned when SetUsage runs, so the caller
			' receives the new object even when the usage could not be set.
			If Result.Status = ResponseStatus.Success Then

				'Log an extensive message
				Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Create", String.Format("Successfully created an Online Service Limit {0}.", OnlineServiceLimitRef.Key))

			Else

				'Log an extensive message
				Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Create", String.Format("Failed to create an Online Service Limit {0}.", LimitRef.Name))

			End If

		Catch ex As Exception

			'Log extensive error information.
			Log.Error(HELM_CORE_DLL, CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create an Online Service Limit.", ex.Message))

			' If the constructor threw, OnlineServiceLimitRef was never assigned and still
			' holds the caller's value.
			Result = New Result
			Result.SetResponse(ResponseStatus.SystemError, CORE_GENERIC_ERROR, GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME)
			' AdvancedErrors holds only the stack trace. The exception message goes to the log
			' above.
			Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Online Service Limit: {0}.", ex.StackTrace)

		End Try

		'' -- RETURN
		''return a result object to the caller
		Return Result

	End Function 'Create


	''' <summary>Get specific Online Service Limit from the database.</summary>
	''' <param name="OnlineServiceRef">The Online Service to which this Limit belongs.</param>
	''' <param name="LimitName">The Name of the Limit to retrieve from the database.</param>
	''' <param name="ProviderGuid">The Guid of the Provider with which this Limit is to be associated.</param>
	''' <param name="ProviderTypeCode">The ProviderType associated with the Online Service Limit to be retrieved.</param>
	''' <param name="OnlineServiceTypeCode">The OnlineServiceType associated with the Online Service Limit to be retrieved.</param>
	''' <param name="OnlineServiceLimitRef">If the method call succeeds, this variable will contain the Online Service Limit object that was retrieved from the database.  Otherwise, this variable will be set to Nothing.</param>
	''' <returns>A Result object indicating success or failure.  If the method fails, the Result object will contain information about the cause of the failure.  If the method succeeds, the Result object will contain the results.</returns>
	Friend Shared Function GetLimit(ByRef OnlineServiceRef As OnlineService, _
	 ByVal LimitName As String, _
	 ByVal ProviderGuid As Guid, _
	 ByVal ProviderTypeCode As Integer, _
	 ByVal OnlineServiceTypeCode As Integer, _
	 ByRef OnlineServiceLimitRef As OnlineServiceLimit) As Result

		''declarations
		Dim Result As New Result
		Dim Sqlc As New SqlConnection
		' This starts as Nothing so that Finally can tell whether the stored procedure ever
		' handed back a reader.
		Dim Sqlr As IDataReader = Nothing
		' When RetCode is nonzero, SetResponse is never called and the caller gets the Result
		' as constructed.
		Dim RetCode As Integer

		'log a message
		Log.Debug(HELM_CORE_DLL, "GetLimit", "GetLimit", _
		 "Attempting to retrieve an Online Service Limit from the database.")

		'set the database connection string
		Sqlc.ConnectionString = Data.HelmData.GetInstance.GetConnStr

		' When no row is returned, OnlineServiceLimitRef keeps whatever the caller passed in
		' and the Result still reports success. Only SqlException is caught. A DBNull column
		' makes CType throw InvalidCastException, which reaches the caller after Finally has
		' run.
		Try

			'open database connection
			Sqlc.Open()

			'log an extensive debug message
			Log.Debug(HELM_CORE_DLL, "GetLimit", "GetLimit", _
			 String.Format("Executing stored procedure OnlineServiceLimitGet with parameters (@LimitName: {0}" & _
			 ", @OnlineServiceId: {1}, @ProviderGuid: {2}, @ProviderTypeCode: {3}, @OnlineServiceTypeCode: {4})." _
			  , LimitName, OnlineServiceRef.OnlineServiceId, ProviderGuid.ToString, ProviderTypeCode _
			  , OnlineServiceTypeCode))

			'call stored procedure to retrieve the Online Service Limit
			RetCode = Helm4DB.OnlineServiceLimitGet(Sqlc, LimitName, OnlineServiceRef.OnlineServiceId, _
			 ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, Sqlr)

			'if database call executed successfully...
			If RetCode = 0 Then

				'if the query returned one (1) record and was retrieved successfully...
				If Sqlr.Read Then

					'create a new Online Service Limit
					OnlineServiceLimitRef = New OnlineServiceLimit( _
					  CType(Sqlr.Item("LimitName"), String) _
					  , CType(Sqlr.Item("FriendlyName"), String) _
					  , CType(Sqlr.Item("DataType"), DataTypeEnum) _
					  , CType(Sqlr.Item("OnlineServiceId"), Integer) _
					  , CType(Sqlr.Item("ProviderGuid"), Guid) _
					  , CType(Sqlr.Item("ProviderTypeCode"), Integer) _
					  , CType(Sqlr.Item("OnlineServiceTypeCode"), Integer) _
					  , CType(Sqlr.Item("IsInstalled"), Boolean) _
					  , CType(Sqlr.Item("Usage"), Long) _
					  , New DateTime((CType(Sqlr.Item("CreationDate"), Long)), DateTimeKind.Utc) _
					  , New DateTime((CType(Sqlr.Item("LastModifiedDate"), Long)), DateTimeKind.Utc))

					''set the Online Service associated with this limit
					OnlineServiceLimitRef.SetParent(OnlineServiceRef)

					'' close the datareader object
					Sqlr.Close()

				End If 'sqlr.read

				'log a debug message
				Log.Debug(HELM_CORE_DLL, "GetLimit", "GetLimit", _
				 "The stored procedure OnlineServiceLimitGet executed successfully.")

				'set the response object
				Result.SetResponse(ResponseStatus.Success, CORE_SUCCESSFUL, _
				 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
				 "storedprocedurename=OnlineServiceLimitGet")

			End If 'retcode

		Catch ex As SqlException

			'log the error
			Log.Error(HELM_CORE_DLL, "GetLimit", "GetLimit", _
			 "The stored procedure OnlineServiceLimitGet failed with the following exceptions...")

			'set the response object
			Result.SetResponse(ResponseStatus.SystemError, CORE_RECORDNOTRETRIEVED, _
			 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
			 "storedprocedurename=OnlineServiceLimitGet")

			'cycle through the SQLErrors and log each error
			For Each oError As SqlError In ex.Errors
				' A single SqlException can carry several SqlError entries, so each one is
				' logged on its own line.
				Log.Error(HELM_CORE_DLL, "GetLimit", "GetLimit",
				 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
				  oError.Procedure, oError.Number, oError.Message))
			Next

			'set the advanced error info in the response object
			Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Online Service Limit: {0}", _
			 ex.StackTrace)

		Finally

			'close the sqldatareader objects
			If Not Sqlr Is Nothing Then
				' The reader is released before its connection is closed. This also happens
				' when Read or a cast has thrown.
				Sqlr.Dispose()
			End If 'sqlr

			'close database connection
			If Sqlc.State = (ConnectionState.Open) Then
				' Close and Dispose run only when the connection is open, so a failed Open
				' never reaches them.
				Sqlc.Close()
				Sqlc.Dispose()
			End If 'oSQLC.State

		End Try

		''return result
		Return Result

	End Function 'GetLimit

	''' <summary>Retrieve all accessible OnlineService Limits from the database.</summary>
	''' <param name="OnlineServiceRef">The Online Service to which these Limits belong.</param>
	''' <param name="OnlineServiceLimitsRef">An OnlineServiceLimitList object containing all accessible OnlineServiceLimits.</param>
	''' <returns>A Result object indicating success or failure.  If the method fails, the Result object will contain information about the cause of the failure.  If the method succeeds, the Result object will contain the results.</returns>
	Friend Shared Function GetLimits(ByRef OnlineServiceRef As OnlineService, _
	 ByRef OnlineServiceLimitsRef As OnlineServiceLimitList) As Result

		''declarations
		Dim Result As New Result
		Dim Sqlc As New SqlConnection
		Dim Sqlr As IDataReader = Nothing
		Dim RetCode As Integer
		' A new instance is created for each row, so every list entry is a separate object
		' whose parent is OnlineServiceRef.
		Dim OnlineServiceLimit As OnlineServiceLimit = Nothing

		''log a message
		Log.Debug(HELM_CORE_DLL, "GetLimits", "GetLimits", _
		 "Attempting to retrieve OnlineService Limits from the database.")

		''set the database connection string
		Sqlc.ConnectionString = Data.HelmData.GetInstance.GetConnStr

		' OnlineServiceLimitsRef must already hold a list, since rows are added to it. The
		' list is not cleared first, so earlier entries stay. If a SqlException occurs part
		' way through reading, the rows added so far remain in the list.
		' OnlineServiceRef.ParentPlanTemplate.MasterTemplate must be set. A Nothing there
		' throws NullReferenceException, which is not caught.
		Try

			'open database connection
			Sqlc.Open()

			'log an extensive debug message
			Log.Debug(HELM_CORE_DLL, "GetLimits", "GetLimits", _
			 String.Format("Executing stored procedure OnlineServiceLimitsGet with parameters (@OnlineServiceId: {0}, @MasterPlanTemplateId: {1})." _
			 , OnlineServiceRef.OnlineServiceId, OnlineServiceRef.ParentPlanTemplate.MasterTemplate.PlanTemplateId))

			'retrieve records...
			RetCode = Helm4DB.OnlineServiceLimitsGet(Sqlc, OnlineServiceRef.OnlineServiceId, _
			 OnlineServiceRef.ParentPlanTemplate.MasterTemplate.PlanTemplateId, _
			 Sqlr)

			'if database call executed successfully...
			If RetCode = 0 Then

				'while we retrieve databse records...
				While Sqlr.Read

					''instantiate a new online service limit object
					OnlineServiceLimit = New OnlineServiceLimit _
					  (CType(Sqlr.Item("LimitName"), String) _
					  , CType(Sqlr.Item("FriendlyName"), String) _
					  , CType(Sqlr.Item("DataType"), DataTypeEnum) _
					  , CType(Sqlr.Item("OnlineServiceId"), Integer) _
					  , CType(Sqlr.Item("ProviderGuid"), Guid) _
					  , CType(Sqlr.Item("ProviderTypeCode"), Integer) _
					  , CType(Sqlr.Item("OnlineServiceTypeCode"), Integer) _
					  , CType(Sqlr.Item("IsInstalled"), Boolean) _
					  , CType(Sqlr.Item("Usage"), Long) _
					  , New DateTime((CType(Sqlr.Item("CreationDate"), Long)), DateTimeKind.Utc) _
					  , New DateTime((CType(Sqlr.Item("LastModifiedDate"), Long)), DateTimeKind.Utc))


					''set the Online Service associated with this limit
					OnlineServiceLimit.SetParent(OnlineServiceRef)

					''add the limit to the list of all Online Service Limits
					OnlineServiceLimitsRef.Add(OnlineServiceLimit)

				End While 'Sqlr.read

				'close the datareader object
				Sqlr.Close()

				'log a debug message
				Log.Debug(HELM_CORE_DLL, "GetLimits", "GetLimits", _
				 "The stored procedure OnlineServiceLimitsGet executed successfully.")

				'set the response object
				Result.SetResponse(ResponseStatus.Success, CORE_SUCCESSFUL, _
				 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
				 "storedprocedurename=OnlineServiceLimitsGet")

			End If 'retcode

		Catch ex As SqlException

			'log the error
			Log.Error(HELM_CORE_DLL, "GetLimits", "GetLimits", _
			 "The stored procedure OnlineServiceLimitsGet failed with the following exceptions...")

			'set the response object
			Result.SetResponse(ResponseStatus.SystemError, CORE_RECORDNOTRETRIEVED, _
			 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
			 "storedprocedurename=OnlineServiceLimitsGet")

			'cycle through the SQLErrors and log each error
			For Each oError As SqlError In ex.Errors
				Log.Error(HELM_CORE_DLL, "GetLimits", "GetLimits",
				 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
				  oError.Procedure, oError.Number, oError.Message))
			Next

			'set the advanced error info in the response object
			Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the OnlineService Limits: {0}", _
			 ex.StackTrace)

		Finally

			'close the sqldatareader objects
			If Not Sqlr Is Nothing Then
				Sqlr.Dispose()
			End If 'sqlr

			'close database connection
			If Sqlc.State = (ConnectionState.Open) Then
				Sqlc.Close()
				Sqlc.Dispose()
			End If 'oSQLC.State

		End Try

		''return the result object
		Return Result

	End Function 'GetLimits

	''' <summary>Retrieves the total usage for this limit from the database.</summary>
	''' <param name="AccountId">The Account Id that owns the Online Service and Limit.</param>
	''' <param name="LimitName">The Name of the Limit to retrieve from the database.</param>
	''' <param name="ProviderGuid">The Guid of the Provider with which this Limit is to be associated.</param>
	''' <param name="ProviderTypeCode">The ProviderType associated with the Online Service Limit to be retrieved.</param>
	''' <param name="OnlineServiceTypeCode">The OnlineServiceType associated with the Online Service Limit to be retrieved.</param>
	''' <returns>Session usage as a long integer.</returns>
	Friend Shared Function GetTotalUsage(ByVal AccountId As Integer, _
	 ByVal LimitName As String, _
	 ByVal ProviderGuid As Guid, _
	 ByVal ProviderTypeCode As Integer, _
	 ByVal OnlineServiceTypeCode As Integer) As Long

		''declarations
		Dim TotalUsage As Long
		Dim Sqlc As New SqlConnection
		Dim SqlCmd As IDbCommand = Nothing
		Dim sbParams As New Text.StringBuilder
		' RetCode is read from the @return parameter only after ExecuteScalar, because a
		' procedure's return value is filled in once the command has run. A nonzero code is
		' not logged as an error, and the total is returned either way.
		Dim RetCode As Integer

		'log a message
		Log.Debug(HELM_CORE_DLL, CLASS_NAME, "GetTotalUsage", _
		 "Attempting to retrieve the Online Service Limit total usage from the database.")

		'set the database connection string
		Sqlc.ConnectionString = Data.HelmData.GetInstance.GetConnStr

		' Only SqlException is caught, so on a database error the errors are logged and 0 is
		' returned. ExecuteScalar gives Nothing when no row comes back, which Convert.ToInt64
		' turns into 0. A DBNull value instead throws InvalidCastException, which is not
		' caught here.
		Try

			'' -- GENERATE PARAMETERS
			'' generate a comma-delimmited parameter list for use in logging
			sbParams.AppendFormat("(@AccountId: {0}, @LimitName: {1}, ", AccountId, LimitName)
			' The Guid is upper-cased only in this log text. The stored procedure receives the
			' Guid value itself.
			sbParams.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", ProviderGuid.ToString.ToUpper, ProviderTypeCode)
			sbParams.AppendFormat("@OnlineServiceTypeCode: {0})", OnlineServiceTypeCode)

			''open database connection
			Sqlc.Open()

			''log an extensive debug message
			Log.Debug(HELM_CORE_DLL, CLASS_NAME, "GetTotalUsage", _
			 String.Format("Executing stored procedure OnlineServiceLimitTotalUsageGet with parameters : {0})." _
			 , sbParams.ToString))

			''call stored procedure to retrieve the Online Service Limit total usage
			SqlCmd = Helm4DB.OnlineServiceLimitTotalUsageGet(Sqlc, AccountId, LimitName, ProviderGuid, _
			 ProviderTypeCode, OnlineServiceTypeCode)

			'save the Total Usage from the called stored procedure.
			TotalUsage = Convert.ToInt64(SqlCmd.ExecuteScalar())

			'save the return code from the called stored procedure...
			RetCode = Convert.ToInt32(DirectCast( _
			 SqlCmd.Parameters("@return"), SqlClient.SqlParameter).Value)

			'if database call executed successfully...
			If RetCode = 0 Then

				''log a debug message
				Log.Debug(HELM_CORE_DLL, CLASS_NAME, "GetTotalUsage", _
				 "The stored procedure OnlineServiceLimitTotalUsageGet executed successfully.")

			End If

		Catch ex As SqlException

			'log the error
			Log.Error(HELM_CORE_DLL, CLASS_NAME, "GetTotalUsage", _
			 "The stored procedure OnlineServiceLimitTotalUsageGet failed with the following exceptions...")

			'cycle through the SQLErrors and log each error
			For Each oError As SqlError In ex.Errors

				Log.Error(HELM_CORE_DLL, CLASS_NAME, "GetTotalUsage", _
				 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
				  oError.Procedure, oError.Number, oError.Message))

			Next

		Finally

			''close database connection
			If Sqlc.State = (ConnectionState.Open) Then
				Sqlc.Close()
				Sqlc.Dispose()
			End If

		End Try

		''return the value
		Return TotalUsage

	End Function 'GetTotalUsage

	''' <summary>Save a new (if IsNew is True) or existing (if IsDirty is True) Online Service Limit to the database.</summary>
	''' <param name="OnlineServiceLimitRef">The object to save.</param>
	''' <returns>A Result object indicating success or failure.  If the method fails, the Result object will contain information about the cause of the failure.  If the method succeeds, the Result object will contain the results.</returns>
	Friend Shared Function Save(ByRef OnlineServiceLimitRef As OnlineServiceLimit) As Result
		''declarations
		Dim Result As New Result
		' When neither IsNew nor IsDirty is set, no connection is opened and the Result is
		' returned without any response set.
		Dim Sqlc As New SqlConnection
		Dim Sbparam As New Text.StringBuilder
		Dim OnlineServiceLimitId As Integer
		Dim RetCode As Integer

		'log a message
		Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Save", "Attempting to save an Online Service Limit to the database.")

		'If this Online Service Limit record is being added...

		If OnlineServiceLimitRef.IsNew Then

			'set the database connection string
			Sqlc.ConnectionString = Data.HelmData.GetInstance.GetConnStr

			' IsNew is tested before IsDirty, so a new object is inserted even when it is also
			' dirty. Both flags are cleared only when RetCode is 0. After a failed or nonzero
			' call the object keeps its flags, so the same Save can be retried.
			Try

				''set the parameters
				'generate a comma-delimmited parameter list for use in logging
				Sbparam.AppendFormat("(@LimitName: {0}, @OnlineServiceId: {1}, ", OnlineServiceLimitRef.Name, OnlineServiceLimitRef.OnlineServiceId)
				Sbparam.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", OnlineServiceLimitRef.ProviderGuid.ToString, OnlineServiceLimitRef.ProviderType.Code)
				Sbparam.AppendFormat("@OnlineServiceTypeCode: {0}, @Usage: {1}, ", OnlineServiceLimitRef.OnlineServiceType.Code, OnlineServiceLimitRef.Usage)
				' Dates are stored as Long ticks, and GetLimit and GetLimits rebuild them as
				' UTC DateTime values. One tick is 100 nanoseconds, so one second adds
				' 10,000,000 to the stored value.
				Sbparam.AppendFormat("@CreationDate: {0})", OnlineServiceLimitRef.CreationDateUTC.Ticks)

				'open database connection
				Sqlc.Open()

				'log an extensive debug message
				Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Save", _
				 String.Format("Executing stored procedure OnlineServiceLimitAdd with parameters {0}.", Sbparam.ToString))

				'insert record...
				RetCode = Helm4DB.OnlineServiceLimitAdd(Sqlc, _
				 OnlineServiceLimitRef.Name, OnlineServiceLimitRef.OnlineServiceId, _
				 OnlineServiceLimitRef.ProviderGuid, OnlineServiceLimitRef.ProviderType.Code, _
				 OnlineServiceLimitRef.OnlineServiceType.Code, OnlineServiceLimitRef.Usage, _
				 OnlineServiceLimitRef.CreationDateUTC.Ticks, _
				 OnlineServiceLimitId)

				'if database call executed successfully...
				If RetCode = 0 Then

					''log a debug message
					Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Save", _
					 "The stored procedure OnlineServiceLimitAdd executed successfully.")

					''set the response object
					Result.SetResponse(ResponseStatus.Success, CORE_SUCCESSFUL, _
					 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
					 "storedprocedurename=OnlineServiceLimitAdd")

					''set the key
					Result.SetString(OnlineServiceLimitRef.Key)

					'set the IsNew flag to False
					OnlineServiceLimitRef.IsNew = False

					'set the IsDirty flag to False
					OnlineServiceLimitRef.IsDirty = False

				End If 'retcode

			Catch sqlex As SqlException

				'log the error
				Log.Error(HELM_CORE_DLL, CLASS_NAME, "Save", _
				 "The stored procedure OnlineServiceLimitAdd failed with the following exceptions...")

				'set the response object
				Result.SetResponse(ResponseStatus.SystemError, CORE_RECORDNOTRETRIEVED, _
				 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
				 "storedprocedurename=OnlineServiceLimitAdd")

				'cycle through the SQLErrors and log each error
				For Each oError As SqlError In sqlex.Errors

					Log.Error(HELM_CORE_DLL, CLASS_NAME, "Save", _
					 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					  oError.Procedure, oError.Number, oError.Message))

				Next

				'set the advanced error info in the response object
				Result.AdvancedErrors = String.Format("An exception occurred while attempting to add an Online Service Limit: {0}", _
				 sqlex.StackTrace)

			Finally

				''close database connection
				If Sqlc.State = (ConnectionState.Open) Then
					Sqlc.Close()
					Sqlc.Dispose()
				End If

			End Try

			'if this Online Service Limit record is being updated...

		ElseIf OnlineServiceLimitRef.IsDirty Then

			'set the database connection string
			Sqlc.ConnectionString = Data.HelmData.GetInstance.GetConnStr

			Try

				''set the parameters
				'generate a comma-delimmited parameter list for use in logging
				Sbparam.AppendFormat("(@LimitName: {0}, @OnlineServiceId: {1}, ", OnlineServiceLimitRef.Name, OnlineServiceLimitRef.OnlineServiceId)
				Sbparam.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", OnlineServiceLimitRef.ProviderGuid.ToString, OnlineServiceLimitRef.ProviderType.Code)
				Sbparam.AppendFormat("@OnlineServiceTypeCode: {0}, @Usage: {1}, ", OnlineServiceLimitRef.OnlineServiceType.Code, OnlineServiceLimitRef.Usage)
				' The update sends LastModifiedDateUTC as the object holds it, because Save
				' does not refresh it. CreationDate is not sent here.
				Sbparam.AppendFormat("@LastModifiedDate: {0})", OnlineServiceLimitRef.LastModifiedDateUTC.Ticks)

				'open database connection
				Sqlc.Open()

				'log an extensive debug message
				Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Save", _
				 String.Format("Executing stored procedure OnlineServiceLimitUpdate with parameters {0}.", Sbparam.ToString))

				''update record...
				RetCode = Helm4DB.OnlineServiceLimitUpdate(Sqlc, _
				 OnlineServiceLimitRef.Name, OnlineServiceLimitRef.OnlineServiceId, _
				 OnlineServiceLimitRef.ProviderGuid, OnlineServiceLimitRef.ProviderType.Code, _
				 OnlineServiceLimitRef.OnlineServiceType.Code, OnlineServiceLimitRef.Usage, _
				 OnlineServiceLimitRef.LastModifiedDateUTC.Ticks, _
				 OnlineServiceLimitId)

				'if database call executed successfully...
				If RetCode = 0 Then

					''log a debug message
					Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Save", _
					 "The stored procedure OnlineServiceLimitUpdate executed successfully.")

					''set the response object
					Result.SetResponse(ResponseStatus.Success, CORE_SUCCESSFUL, _
					 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
					 "storedprocedurename=OnlineServiceLimitUpdate")

					''set the key
					Result.SetString(OnlineServiceLimitRef.Key)

					'set the IsNew flag to False
					OnlineServiceLimitRef.IsNew = False

					'set the IsDirty flag to False
					OnlineServiceLimitRef.IsDirty = False

				End If 'retcode

			Catch ex As SqlException

				'log the error
				Log.Error(HELM_CORE_DLL, CLASS_NAME, "Save", _
				 "The stored procedure OnlineServiceLimitUpdate failed with the following exceptions...")

				''set the response object
				Result.SetResponse(ResponseStatus.SystemError, CORE_RECORDNOTRETRIEVED, _
				 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
				 "storedprocedurename=OnlineServiceLimitUpdate")

				'cycle through the SQLErrors and log each error
				For Each oError As SqlError In ex.Errors

					Log.Error(HELM_CORE_DLL, CLASS_NAME, "Save", _
					 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					  oError.Procedure, oError.Number, oError.Message))

				Next

				''set the advanced error info in the response object
				Result.AdvancedErrors = String.Format("An exception occurred while attempting to update an Online Service Limit: {0}", _
				 ex.StackTrace)

			Finally

				''close database connection
				If Sqlc.State = (ConnectionState.Open) Then
					Sqlc.Close()
					Sqlc.Dispose()
				End If

			End Try

		End If 'OnlineServiceLimitRef.IsNew

		'return result
		Return Result

	End Function 'Save

	''' <summary>Delete an existing   Online Service Limit from the database.</summary>
	''' <param name="OnlineServiceLimitRef">The Online Service Limit object to delete.</param>
	''' <returns>A Result object indicating success or failure.  If the method fails, the Result object will contain information about the cause of the failure.  If the method succeeds, the Result object will contain the results.</returns>
	Friend Shared Function Delete(ByRef OnlineServiceLimitRef As OnlineServiceLimit) As Result

		''declarations
		Dim Result As New Result
		Dim Sqlc As New SqlConnection
		Dim Sbparam As New Text.StringBuilder
		Dim OnlineServiceLimitId As Integer
		Dim RetCode As Integer

		'log a message
		Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Delete", _
		 "Attempting to delete an Online Service Limit from the database.")

		''set the database connection string
		Sqlc.ConnectionString = Data.HelmData.GetInstance.GetConnStr

		' Delete leaves the IsNew and IsDirty flags of OnlineServiceLimitRef unchanged. On
		' success it returns the limit's Key in the Result, as Save does. A nonzero RetCode
		' leaves the Result without a response set.
		Try

			'' -- SETUP STORED PROCEDURE EXECUTION
			''generate a comma-delimmited parameter list for use in logging
			Sbparam.AppendFormat("(@LimitName: {0}, @OnlineServiceId: {1}, ", OnlineServiceLimitRef.Name, OnlineServiceLimitRef.OnlineServiceId)
			Sbparam.AppendFormat("@ProviderGuid: {0}, @ProviderTypeCode: {1}, ", OnlineServiceLimitRef.ProviderGuid.ToString, OnlineServiceLimitRef.ProviderType.Code)
			Sbparam.AppendFormat("@OnlineServiceTypeCode: {0})", OnlineServiceLimitRef.OnlineServiceType.Code)

			'open database connection
			Sqlc.Open()

			'log an extensive debug message
			Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Delete", _
			 String.Format("Executing stored procedure OnlineServiceLimitDelete with parameters {0}.", Sbparam.ToString))


			''execute stored procedure
			RetCode = Helm4DB.OnlineServiceLimitDelete(Sqlc, OnlineServiceLimitRef.Name, OnlineServiceLimitRef.OnlineServiceId, _
			 OnlineServiceLimitRef.ProviderGuid, OnlineServiceLimitRef.ProviderType.Code, OnlineServiceLimitRef.OnlineServiceType.Code, _
			 OnlineServiceLimitId)

			'' analyze results
			'if database call executed successfully...
			If RetCode = 0 Then

				''log a debug message
				Log.Debug(HELM_CORE_DLL, CLASS_NAME, "Delete", _
				 "The stored procedure OnlineServiceLimitDelete executed successfully.")

				''set the response object
				Result.SetResponse(ResponseStatus.Success, CORE_SUCCESSFUL, _
				 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
				 "storedprocedurename=OnlineServiceLimitDelete")

				''set the key
				Result.SetString(OnlineServiceLimitRef.Key)

			End If 'retcode

		Catch ex As SqlException

			'log the error
			Log.Error(HELM_CORE_DLL, CLASS_NAME, "Delete", _
			 "The stored procedure OnlineServiceLimitDelete failed with the following exceptions...")

			''set the response object
			Result.SetResponse(ResponseStatus.SystemError, CORE_RECORDNOTRETRIEVED, _
			 GENERIC_TOPIC_ID, GENERIC_SUBJECT_NAME, _
			 "storedprocedurename=OnlineServiceLimitDelete")

			'cycle through the SQLErrors and log each error
			For Each oError As SqlError In ex.Errors

				Log.Error(HELM_CORE_DLL, CLASS_NAME, "Delete", _
				 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
				  oError.Procedure, oError.Number, oError.Message))
			Next

			'set the advanced error info in the response object
			Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Online Service Limit: {0}", _
			 ex.StackTrace)

		Finally

			'close database connection
			If Sqlc.State = (ConnectionState.Open) Then
				Sqlc.Close()
				Sqlc.Dispose()
			End If

		End Try

		''return result

		Return Result

	End Function 'Delete

#End Region 'CRUD Procedures


End Class
