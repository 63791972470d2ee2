Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response

''' <summary>
'''   Provides methods to directly interact with database for PlanTemplateLimit entities.
''' </summary>
''' <remarks>
'''   This class cannot be inherited.
''' </remarks>
Friend NotInheritable Class PlanTemplateLimitEngine

#Region "Members"

	''' <summary>
	'''   Identifies the name of the class.
	''' </summary>
	Private Const CLASS_NAME As String = "PlanTemplateLimitEngine"

#End Region

#Region "Constructors"

	''' <summary>
	'''   Initializes the <see cref="PlanTemplateLimitEngine" /> class.
	''' </summary>
	Shared Sub New()
		Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
	End Sub

#End Region

#Region "Methods"

	''' <summary>
	'''   Gets a PlanTemplateLimit object.
	''' </summary>
	''' <param name="LimitName">
	'''   A <see cref="string" /> containing the codename for a Client Limit.
	''' </param>
	''' <param name="PlanTemplateId">
	'''   An <see cref="integer"/> containing the Id of the parent Plan Template.
	''' </param>
	''' <param name="MasterPlanTemplateId">
	'''   An <see cref="integer"/> containing the Id of parent Master Plan Template.
	''' </param>
	''' <param name="ProviderGuid">
	'''   A <see cref="guid" /> containing the globally unique identifier for the Provider.
	''' </param>
	''' <param name="ProviderTypeCode">
	'''   An <see cref="integer" /> containing the type code for the Provider.
	''' </param>
	''' <param name="OnlineServiceTypeCode">
	'''   An <see cref="integer" /> containing the type code for the Online Service.
	''' </param>
	''' <param name="PlanTemplateLimitRef">
	'''   A <see cref="PlanTemplateLimit"/> object.
	''' </param>
	''' <returns>
	'''   A <see cref="Result" /> object containing the success or failure of the method wrapped in the <see cref="Response" /> object.
	''' </returns>
	''' <remarks>
	'''   This method is marked internal and can only be called from within the context of the current assembly.
	''' </remarks>
	Friend Shared Function GetLimit(ByVal LimitName As String, ByVal PlanTemplateId As Integer, ByVal MasterPlanTemplateId As Integer, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByRef PlanTemplateLimitRef As PlanTemplateLimit) As Result
		Dim returnResult As New Result

		Dim dbConnection As New SqlClient.SqlConnection
		Dim dbResult As Integer
		' CreationDate and LastModifiedDate are read as Long tick counts and marked as UTC.
		Dim drPlanTemplateLimit As IDataReader = Nothing

		Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", String.Format("Attempting to retrieve the Plan Template Limit from the database."))

		'' Setup our database connection.
		dbConnection.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

		' Only SqlException is caught; any other exception leaves this method once the Finally
		' block has run. A nonzero return code from the procedure leaves returnResult with no
		' response set. The procedure is queried with MasterPlanTemplateId, not
		' PlanTemplateId, which only becomes the owning template of the new limit.
		Try
			'' Open a database connection.
			dbConnection.Open()

			'' Log which stored procedure we are about to execute.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", String.Format("Executing stored procedure PlanTemplateLimitGet with parameters (@LimitName: {0}, @PlanTemplateId: {1}, @ProviderGuid: {2}, @ProviderTypeCode: {3}, @OnlineServiceTypeCode: {4}).", LimitName, MasterPlanTemplateId, ProviderGuid.ToString().ToUpper(), ProviderTypeCode, OnlineServiceTypeCode))

			'' Execute query.
			dbResult = Helm4DB.PlanTemplateLimitGet(dbConnection, LimitName, MasterPlanTemplateId, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, drPlanTemplateLimit)

			'' Check the result.
			If dbResult = 0 Then

				'' Check for existing record.
				If drPlanTemplateLimit.Read Then

					'' Map the values.
					PlanTemplateLimitRef = New PlanTemplateLimit(CType(drPlanTemplateLimit("LimitName"), String), _
															     CType(drPlanTemplateLimit("FriendlyName"), String), _
															     CType(CType(drPlanTemplateLimit("DataType"), Byte), DataTypeEnum), _
															     PlanTemplateId, _
															     CType(drPlanTemplateLimit("PlanTemplateId"), Integer), _
															     CType(drPlanTemplateLimit("ProviderGuid"), Guid), _
															     CType(drPlanTemplateLimit("ProviderTypeCode"), Integer), _
															     CType(drPlanTemplateLimit("OnlineServiceTypeCode"), Integer), _
															     CType(drPlanTemplateLimit("IsInstalled"), Boolean), _
															     New DateTime(CType(drPlanTemplateLimit("CreationDate"), Long), DateTimeKind.Utc), _
															     New DateTime(CType(drPlanTemplateLimit("LastModifiedDate"), Long), DateTimeKind.Utc))
					' Only the first row is used. With no row, PlanTemplateLimitRef keeps
					' whatever it held on entry, yet the result below is still Success, so
					' callers must check the reference itself.
					drPlanTemplateLimit.Close()
				End If

				'' Log success.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", "The stored procedure PlanTemplateLimitGet executed successfully.")

				'' Set the result.
				returnResult.SetResponse(ResponseStatus.Success, ResponseType.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateLimitGet")
			End If
		Catch ex As SqlClient.SqlException

			'' Log and set the failure result.
			Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", "The stored procedure PlanTemplateLimitGet failed with the following exceptions...")
			' This is the same message id as on success; Status and Type tell the two apart.
			returnResult.SetResponse(ResponseStatus.Failure, ResponseType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateLimitGet")
			For Each sqlError As SqlClient.SqlError In ex.Errors
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
			Next
			' Only the stack trace is stored here; the SQL error details go to the log alone.
			returnResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Plan Template Limit: {0}", ex.StackTrace)
		Finally
			'' Cleanup.
			If Not drPlanTemplateLimit Is Nothing Then drPlanTemplateLimit.Dispose()
			' Close and Dispose run only when the connection is open at this point.
			If dbConnection.State = ConnectionState.Open Then
				dbConnection.Close()
				dbConnection.Dispose()
			End If
		End Try

		'' Return the result.
		Return returnResult
	End Function

	''' <summary>
	'''   Gets a list of PlanTemplateLimit objects.
	''' </summary>
	''' <param name="PlanTemplateRef">
	'''   A <see cref="PlanTemplate"/> object.
	''' </param>
	''' <param name="PlanTemplateLimitsRef">
	'''   A <see cref="PlanTemplateLimitCollection" /> collection.
	''' </param>
	''' <returns>
	'''   A <see cref="Result" /> object containing the success or failure of the method wrapped in the <see cref="Response" /> object.
	''' </returns>
	''' <remarks>
	'''   This method is marked internal and can only be called from within the context of the current assembly.
	''' </remarks>
	Friend Shared Function GetLimits(ByRef PlanTemplateRef As PlanTemplate, ByRef PlanTemplateLimitsRef As PlanTemplateLimitCollection) As Result
		Dim returnResult As New Result

		Dim dbConnection As New SqlClient.SqlConnection
		Dim dbResult As Integer
		Dim drPlanTemplateLimit As IDataReader = Nothing
		Dim limitInstance As PlanTemplateLimit = Nothing

		Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Attempting to retrieve Limits for Plan Template Id: {0}.", PlanTemplateRef.PlanTemplateId))

		'' Setup our database connection.
		dbConnection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

		' Rows are read for the master template found through PlanTemplateRef.MasterTemplate,
		' while every limit is owned by PlanTemplateRef itself. Each row's own PlanTemplateId
		' becomes the limit's MasterPlanTemplateId.
		Try
			'' Open a database connection.
			dbConnection.Open()

			'' Log which stored procedure we are about to execute.
			Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Executing stored procedure PlanTemplateLimitsGet with parameters (@PlanTemplateId: {0}).", PlanTemplateRef.MasterTemplate.PlanTemplateId))

			'' Execute query.
			dbResult = Helm4DB.PlanTemplateLimitsGet(dbConnection, PlanTemplateRef.MasterTemplate.PlanTemplateId, drPlanTemplateLimit)

			'' Check the result.
			If dbResult = 0 Then

				'' Check for existing records.
				Do While drPlanTemplateLimit.Read

					'' Create a new limit instance.
					limitInstance = New PlanTemplateLimit(CType(drPlanTemplateLimit("LimitName"), String), _
														  CType(drPlanTemplateLimit("FriendlyName"), String), _
														  CType(CType(drPlanTemplateLimit("DataType"), Byte), DataTypeEnum), _
														  PlanTemplateRef.PlanTemplateId, _
														  CType(drPlanTemplateLimit("PlanTemplateId"), Integer), _
														  CType(drPlanTemplateLimit("ProviderGuid"), Guid), _
														  CType(drPlanTemplateLimit("ProviderTypeCode"), Integer), _
														  CType(drPlanTemplateLimit("OnlineServiceTypeCode"), Integer), _
														  CType(drPlanTemplateLimit("IsInstalled"), Boolean), _
														  New DateTime(CType(drPlanTemplateLimit("CreationDate"), Long), DateTimeKind.Utc), _
														  New DateTime(CType(drPlanTemplateLimit("LastModifiedDate"), Long), DateTimeKind.Utc))
					' Sharing the caller's template keeps Usage and ProviderFriendlyName from
					' loading it again. Rows are appended and the collection is not cleared
					' first, so limits already in it stay.
					limitInstance.SetParent(PlanTemplateRef)

					'' Add it to our collection and continue.
					PlanTemplateLimitsRef.Add(limitInstance)
				Loop
				drPlanTemplateLimit.Close()

				'' Log success.
				Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "The stored procedure PlanTemplateLimitsGet executed successfully.")
				' Success is reported even when no rows were read, which leaves the collection
				' as it was.
				returnResult.SetResponse(ResponseStatus.Success, ResponseType.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateLimitsGet")
			End If
		Catch ex As SqlClient.SqlException

			'' Log and set the failure result.
			Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", "The stored procedure PlanTemplateLimitsGet failed with the following exceptions...")
			returnResult.SetResponse(ResponseStatus.Failure, ResponseType.Error, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateLimitsGet")
			For Each sqlError As SqlClient.SqlError In ex.Errors
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetLimits", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
			Next
			' Only the stack trace is stored; the SQL error details are in the log.
			returnResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Limits for Plan Template Id {0}: {1}", PlanTemplateRef.PlanTemplateId, ex.StackTrace)
		Finally
			'' Cleanup.
			If Not drPlanTemplateLimit Is Nothing Then drPlanTemplateLimit.Dispose()
			' Close and Dispose run only when the connection is open at this point.
			If dbConnection.State = ConnectionState.Open Then
				dbConnection.Close()
				dbConnection.Dispose()
			End If
		End Try

		'' Return the result.
		Return returnResult
	End Function

#End Region

End Class
