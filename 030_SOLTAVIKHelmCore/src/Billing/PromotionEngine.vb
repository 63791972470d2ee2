' Provides the data access for billing promotions through one shared engine that creates, reads,
' lists, saves and deletes promotion records by calling stored-procedure wrappers on BillingDB.
' Each query and write method opens its own SqlConnection with the connection string from
' BillingData, calls its procedures, and treats a return code of 0 as success. It reports the
' outcome through a Result object and logs each step. Reader rows become Promotion, PlanPromotion
' or ExtraFeaturePromotion objects by casting named columns, and stored tick counts are rebuilt
' into UTC DateTime values. Create builds a Promotion flagged IsNew and calls its own Save, while
' this engine's Save uses the IsNew and IsDirty flags to choose between add, update or no database
' work.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators

Namespace Billing
	
	''' <summary>
	''' Sealed, with a private constructor, so the only instance comes from GetInstance. It keeps no
	''' per-call state: each method works only from its arguments and a connection it creates
	''' itself.
	''' </summary>
	Friend NotInheritable Class PromotionEngine
		''' <summary>
		''' Filled lazily by GetInstance on first use and then returned on every later call.
		''' </summary>
		Private Shared _engine As PromotionEngine
		Private Const ClassName As String = "PromotionEngine"

#Region " Constructor "
		
		''' <summary>
		''' Creates a new instance of the PromotionEngine class.
		''' </summary>
		Private Sub New()
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
		End Sub
#End Region
		
		''' <summary>
		''' Gets a PromotionEngine instance.
		''' </summary>
		Friend Shared Function GetInstance() As PromotionEngine
			' The instance is built only while none exists yet, so every caller after the first
			' receives the same object.
			If _engine Is Nothing Then
				_engine = New PromotionEngine()
			End If
			Return _engine
		End Function
		
		''' <summary>
		''' Creates a Promotion.
		''' </summary>
		Friend Function Create(ByVal PromotionCode As String, ByVal AccountId As Integer, ByVal Description As String, ByVal MoneyWorth As Decimal, ByVal PercentageWorth As Decimal, ByVal IsEnabled As Boolean, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal MinimumSpend As Decimal, ByVal MaximumUsagePerAccount As Integer, ByVal MaximumUsage As Integer, ByVal DurationType As Integer, ByVal Duration As Integer, ByVal Interval As CostIntervalTypeEnum, ByRef PromotionRef As Promotion) As Result
			' Stays Nothing until the promotion's Save returns or the catch block builds an error
			' Result.
			Dim returnValue As Result = Nothing
			' The UTC time is read once and passed as both the creation and the last-modified
			' date, so a new promotion starts with the two values equal.
			Dim timeNow As DateTime = DateTime.UtcNow
			
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Promotion.")
			Try
				' The ByRef argument is assigned before saving, so the caller holds the new object
				' even when Save later fails or throws. Only an exception from the constructor
				' itself leaves the caller's reference unchanged.
				PromotionRef = New Promotion(PromotionCode, AccountId, Description, MoneyWorth, PercentageWorth, IsEnabled, AvailableStartDate, AvailableEndDate, MinimumSpend, MaximumUsagePerAccount, MaximumUsage, timeNow, timeNow, DurationType, Duration, Interval)
				' Marks the object as not yet stored. In this engine's Save, IsNew is the flag
				' that selects the Billing_PromotionAdd path over the update path.
				PromotionRef.IsNew = True
				returnValue = PromotionRef.Save()
				' Both branches only log, and the Result from Save is returned unchanged either
				' way.
				If returnValue.Status = Response.ResponseStatus.Success Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Promotion {0} for Account Id {1}.", PromotionRef.PromotionCode, PromotionRef.AccountId))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Promotion {0} for Account Id {1}.", PromotionCode, AccountId))
				End If
			Catch ex As Exception
				' Unlike the database methods, this catches every exception type and turns it into
				' a fresh Error Result. AdvancedErrors carries the stack trace, while the
				' exception message goes only to the log.
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Promotion.", ex.Message))
				returnValue = New Result()
				returnValue.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				returnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Promotion: {0}.", ex.StackTrace)
			End Try
			
			Return returnValue
		End Function
		
		''' <summary>
		''' Gets the Promotion Usage for a PromotionCode.
		''' </summary>
		Friend Function GetPromotionUsage(ByVal PromotionCode As String, ByVal AccountId As Integer) As Result
			' Created up front because a nonzero return code sets no response, so in that case the
			' caller receives this Result in its newly constructed state.
			Dim returnValue As Result = New Result()
			Dim usage As Integer
			Dim returnCode As Integer
			Dim connection As SqlConnection = New SqlConnection()
			
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotionUsage", "Attempting to retrieve Promotion Usage from the database.")
			' Set before the Try block, so an exception while fetching the connection string is
			' not handled by this method.
			connection.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
			Try
				connection.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotionUsage", String.Format("Executing stored procedure Billing_PromotionUsageGet with parameters (@PromotionCode: {0}).", PromotionCode))
				' usage and returnCode are both handed to the wrapper, and returnCode is then
				' replaced by the wrapper's return value, which alone decides success. usage is
				' read only when that value is 0.
				returnCode = BillingDB.Billing_PromotionUsageGet(connection, PromotionCode, AccountId, usage, returnCode)
				If returnCode = 0 Then
					' The usage count travels inside the Result through SetInteger, so callers
					' read it from the returned Result rather than from a parameter.
					returnValue.SetInteger(usage)
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotionUsage", "The stored procedure Billing_PromotionUsageGet executed successfully.")
					returnValue.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionUsageGet")
				End If
			Catch ex As SqlException
				' Only SqlException is handled here. Any other exception leaves the method after
				' the Finally block has run.
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotionUsage", "The stored procedure Billing_PromotionUsageGet failed with the following exceptions...")
				returnValue.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionUsageGet")
				
				Dim errorItem As SqlError
				' Each SqlError in the exception is logged on its own line, so the procedure,
				' number and message of every error are kept, not just the first.
				For Each errorItem In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotionUsage", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorItem.Procedure, errorItem.Number, errorItem.Message))
				Next
				
				returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Promotion Usage: {0}: {1}", PromotionCode, ex.StackTrace)
			Finally
				' Close and Dispose run only when the connection reached the Open state. If Open
				' itself threw, neither call is made here.
				If connection.State = ConnectionState.Open Then
					connection.Close()
					connection.Dispose()
				End If
			End Try
			
			Return returnValue
		End Function
		
		''' <summary>
		''' Gets a Promotion.
		''' </summary>
		Friend Function GetPromotion(ByVal PromotionCode As String, ByVal AccountId As Integer, ByRef PromotionRef As Promotion) As Result
			Dim returnValue As Result = New Result()
			Dim reader As IDataReader
			Dim returnCode As Integer
			Dim conn As SqlConnection = New SqlConnection()
			
			reader = Nothing
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", "Attempting to retrieve a Promotion from the database.")
			conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
			Try
				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", String.Format("Executing stored procedure Billing_PromotionGet with parameters (@PromotionCode: {0}, @AccountId: {1}).", PromotionCode, AccountId))
				' The wrapper supplies the reader. When the return code is nonzero, no response is
				' set and the reader is only disposed in Finally.
				returnCode = BillingDB.Billing_PromotionGet(conn, PromotionCode, AccountId, reader)
				If returnCode = 0 Then
					' Only the first row is read. With no row, PromotionRef keeps whatever the
					' caller passed in, yet the call still reports Success, so callers must check
					' the reference itself.
					If reader.Read() Then
						' Columns are mapped by name. CreationDate and LastModifiedDate are stored
						' as tick counts and rebuilt with DateTimeKind.Utc, and Interval goes
						' through CByte before the enum cast, so a stored value above 255 raises
						' an OverflowException. A DBNull in any column makes CType throw
						' InvalidCastException, which is not a SqlException and so is not handled
						' here.
						PromotionRef = New Promotion(CType(reader.Item("PromotionCode"), String), CType(reader.Item("AccountId"), Integer), CType(reader.Item("Description"), String), CType(reader.Item("MoneyWorth"), Decimal), CType(reader.Item("PercentageWorth"), Decimal), CType(reader.Item("IsEnabled"), Boolean), CType(reader.Item("AvailableStartDate"), Long), CType(reader.Item("AvailableEndDate"), Long), CType(reader.Item("MinimumSpend"), Decimal), CType(reader.Item("MaximumUsagePerAccount"), Integer), CType(reader.Item("MaximumUsage"), Integer), New DateTime(CType(reader.Item("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader.Item("LastModifiedDate"), Long), DateTimeKind.Utc), CType(reader.Item("DurationType"), Integer), CType(reader.Item("Duration"), Integer), CType(CByte(reader.Item("Interval")), CostIntervalTypeEnum))
					End If
					
					' The reader is closed before the success response is set. Finally still
					' disposes whatever reader the variable refers to.
					reader.Close()
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", "The stored procedure Billing_PromotionGet executed successfully.")
					returnValue.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionGet")
				End If
			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", "The stored procedure Billing_PromotionGet failed with the following exceptions...")
				returnValue.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionGet")
				
				Dim errorItem As SqlError
				For Each errorItem In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorItem.Procedure, errorItem.Number, errorItem.Message))
				Next
				
				returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Promotion: {0}: {1}", PromotionCode, ex.StackTrace)
			Finally
				' Checked against Nothing because the variable stays Nothing when Open or the
				' wrapper throws before a reader is assigned.
				If Not (reader Is Nothing) Then
					reader.Dispose()
				End If
				
				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try
			
			Return returnValue
		End Function
		
		''' <summary>
		''' Gets an Account's Promotions.
		''' </summary>
		Friend Function GetPromotions(ByVal AccountId As Integer, ByRef PromotionsRef As PromotionCollection) As Result
			Dim returnValue As Result = New Result()
			Dim reader As IDataReader
			Dim returnCode As Integer
			Dim conn As SqlConnection = New SqlConnection()
			Dim currentPromotion As Promotion
			
			reader = Nothing
			currentPromotion = Nothing
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", "Attempting to retrieve Promotions from the database.")
			conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
			
			Try
				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", String.Format("Executing stored procedure Billing_PromotionsGet with parameters (@AccountId: {0}).", AccountId))
				returnCode = BillingDB.Billing_PromotionsGet(conn, AccountId, reader)
				If returnCode = 0 Then
					' Rows are appended to the caller's collection, which must already exist and
					' is never cleared here. Existing entries are kept, and calling twice with the
					' same collection lists each promotion twice. An account with no rows leaves
					' the collection unchanged but still reports Success.
					While reader.Read()
						' Uses the same column mapping and tick-to-UTC conversion as GetPromotion,
						' so a schema change has to be made in both places.
						currentPromotion = New Promotion(CType(reader.Item("PromotionCode"), String), CType(reader.Item("AccountId"), Integer), CType(reader.Item("Description"), String), CType(reader.Item("MoneyWorth"), Decimal), CType(reader.Item("PercentageWorth"), Decimal), CType(reader.Item("IsEnabled"), Boolean), CType(reader.Item("AvailableStartDate"), Long), CType(reader.Item("AvailableEndDate"), Long), CType(reader.Item("MinimumSpend"), Decimal), CType(reader.Item("MaximumUsagePerAccount"), Integer), CType(reader.Item("MaximumUsage"), Integer), New DateTime(CType(reader.Item("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader.Item("LastModifiedDate"), Long), DateTimeKind.Utc), CType(reader.Item("DurationType"), Integer), CType(reader.Item("Duration"), Integer), CType(CByte(reader.Item("Interval")), CostIntervalTypeEnum))
						PromotionsRef.Add(currentPromotion)
					End While
					
					reader.Close()
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", "The stored procedure Billing_PromotionsGet executed successfully.")
					returnValue.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionsGet")
				End If
			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", "The stored procedure Billing_PromotionsGet failed with the following exceptions...")
				returnValue.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionsGet")
				
				Dim errorItem As SqlError
				For Each errorItem In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorItem.Procedure, errorItem.Number, errorItem.Message))
				Next
				
				returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Promotions for Account Id: {0}: {1}", AccountId, ex.StackTrace)
			Finally
				If Not (reader Is Nothing) Then
					reader.Dispose()
				End If
				
				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try
			
			Return returnValue
		End Function
		
		''' <summary>
		''' Gets all of an Account's Promotions.
		''' </summary>
		Friend Function GetAllPromotions(ByVal AccountId As Integer, ByRef PromotionsRef As PromotionCollection) As Result
			Dim returnValue As Result = New Result()
			Dim returnCode As Integer
			Dim innerResult As Result = Nothing
			Dim conn As SqlConnection = New SqlConnection()
			Dim reader As IDataReader = Nothing
			' Cleared only by a SqlException in the plan or extra-feature query, and it alone
			' decides the final response at the end of the method.
			Dim isSuccess As Boolean = True
			
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", "Attempting to retrieve all Promotions from the database.")
			
			' Account-level promotions are loaded first, through the shared instance and into the
			' same collection. The plan and extra-feature queries run only when this step's Result
			' has Success status.
			innerResult = PromotionEngine.GetInstance().GetPromotions(AccountId, PromotionsRef)
			If innerResult.Status = Response.ResponseStatus.Success Then
				conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
				
				Try
					conn.Open()
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", String.Format("Executing stored procedure Billing_PlanPromotionsGet with parameters (@PlanId: {0}, @AccountId: {1}).", Structures.VoidValue.VoidInteger, AccountId))
					' Passes the VoidInteger value as the plan id argument alongside the account
					' id. Each returned row carries its own PlanId column.
					returnCode = BillingDB.Billing_PlanPromotionsGet(conn, Structures.VoidValue.VoidInteger, AccountId, reader)
					If returnCode = 0 Then
						While reader.Read()
							' Plan rows add PlanId, IsAvailableOnSetup and IsAvailableOnRecurrence
							' to the usual promotion columns, and they are appended after the
							' account-level promotions.
							PromotionsRef.Add(New PlanPromotion(CType(reader.Item("PromotionCode"), String), CType(reader.Item("AccountId"), Integer), CType(reader.Item("PlanId"), Integer), CType(reader.Item("Description"), String), CType(reader.Item("MoneyWorth"), Decimal), CType(reader.Item("PercentageWorth"), Decimal), CType(reader.Item("IsAvailableOnSetup"), Boolean), CType(reader.Item("IsAvailableOnRecurrence"), Boolean), CType(reader.Item("IsEnabled"), Boolean), CType(reader.Item("AvailableStartDate"), Long), CType(reader.Item("AvailableEndDate"), Long), CType(reader.Item("MinimumSpend"), Decimal), CType(reader.Item("MaximumUsagePerAccount"), Integer), CType(reader.Item("MaximumUsage"), Integer), New DateTime(CType(reader.Item("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader.Item("LastModifiedDate"), Long), DateTimeKind.Utc), CType(reader.Item("DurationType"), Integer), CType(reader.Item("Duration"), Integer), CType(CByte(reader.Item("Interval")), CostIntervalTypeEnum)))
						End While
						
						reader.Close()
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", "The stored procedure Billing_PlanPromotionsGet executed successfully.")
						returnValue.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionsGet")
					End If
				Catch ex As SqlException
					isSuccess = False
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", "The stored procedure Billing_PlanPromotionsGet failed with the following exceptions...")
					returnValue.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionsGet")
					
					Dim errorItem As SqlError
					For Each errorItem In ex.Errors
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorItem.Procedure, errorItem.Number, errorItem.Message))
					Next
					
					returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Promotions for Account Id: {0}: {1}", AccountId, ex.StackTrace)
				Finally
					If Not (reader Is Nothing) Then
						reader.Dispose()
					End If
					
					If conn.State = ConnectionState.Open Then
						conn.Close()
						conn.Dispose()
					End If
				End Try
				
				' The extra-feature query runs only if the plan query raised no SqlException. It
				' reuses the same connection object and sets its connection string again before
				' opening.
				If isSuccess Then
					conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
					
					Try
						conn.Open()
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", String.Format("Executing stored procedure Billing_ExtraFeaturePromotionsGet with parameters (@ExtraFeatureId: {0}, @AccountId: {1}).", Structures.VoidValue.VoidInteger, AccountId))
						' Passes VoidInteger as the extra-feature id argument together with the
						' account id, and rows are appended after the plan promotions.
						returnCode = BillingDB.Billing_ExtraFeaturePromotionsGet(conn, Structures.VoidValue.VoidInteger, AccountId, reader)
						If returnCode = 0 Then
							While reader.Read()
								' In the ExtraFeaturePromotion constructor, ExtraFeatureId comes
								' before AccountId, whereas PlanPromotion takes AccountId before
								' PlanId. Keep this argument order when editing either mapping.
								PromotionsRef.Add(New ExtraFeaturePromotion(CType(reader.Item("PromotionCode"), String), CType(reader.Item("ExtraFeatureId"), Integer), CType(reader.Item("AccountId"), Integer), CType(reader.Item("Description"), String), CType(reader.Item("MoneyWorth"), Decimal), CType(reader.Item("PercentageWorth"), Decimal), CType(reader.Item("IsAvailableOnSetup"), Boolean), CType(reader.Item("IsAvailableOnRecurrence"), Boolean), CType(reader.Item("IsEnabled"), Boolean), CType(reader.Item("AvailableStartDate"), Long), CType(reader.Item("AvailableEndDate"), Long), CType(reader.Item("MinimumSpend"), Decimal), CType(reader.Item("MaximumUsagePerAccount"), Integer), CType(reader.Item("MaximumUsage"), Integer), New DateTime(CType(reader.Item("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader.Item("LastModifiedDate"), Long), DateTimeKind.Utc), CType(reader.Item("DurationType"), Integer), CType(reader.Item("Duration"), Integer), CType(CByte(reader.Item("Interval")), CostIntervalTypeEnum)))
							End While
							
							reader.Close()
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", "The stored procedure Billing_ExtraFeaturePromotionsGet executed successfully.")
							returnValue.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeaturePromotionsGet")
						End If
					Catch ex As SqlException
						isSuccess = False
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", "The stored procedure Billing_ExtraFeaturePromotionsGet failed with the following exceptions...")
						returnValue.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeaturePromotionsGet")
						
						Dim errorItem As SqlError
						For Each errorItem In ex.Errors
							Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorItem.Procedure, errorItem.Number, errorItem.Message))
						Next
						
						returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Promotions for Account Id: {0}: {1}", AccountId, ex.StackTrace)
					Finally
						If Not (reader Is Nothing) Then
							reader.Dispose()
						End If
						
						If conn.State = ConnectionState.Open Then
							conn.Close()
							conn.Dispose()
						End If
					End Try
				End If
			End If
			
			' Runs after any per-step SetResponse and depends only on isSuccess. For example, if
			' the plan query throws, isSuccess becomes False and BillingPromotionError is
			' reported, although the account-level promotions have already been added to the
			' caller's collection.
			If isSuccess Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", String.Format("Successfully retrieved all Promotions for Account Id {0}.", AccountId))
				returnValue.SetResponse(Response.ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPromotionSuccess")
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAllPromotions", String.Format("Failed to retrieve all Promotions for Account Id {0}.", AccountId))
				returnValue.SetResponse(Response.ResponseStatus.Error, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPromotionError")
			End If
			
			Return returnValue
		End Function
		
		''' <summary>
		''' Saves a Promotion.
		''' </summary>
		Friend Function Save(ByRef PromotionRef As Promotion) As Result
			Dim returnValue As Result = New Result()
			Dim returnCode As Integer
			Dim conn As SqlConnection = New SqlConnection()
			' Built only for the debug log. It lists fewer values than are sent: DurationType,
			' Duration and Interval go to the procedure but are not logged.
			Dim parametersString As Text.StringBuilder = New Text.StringBuilder()
			
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Promotion data to the database.")
			' IsNew selects the add path, and otherwise IsDirty selects the update path. When both
			' are False, no database call is made and the Result is returned as newly constructed,
			' with no response set.
			If PromotionRef.IsNew Then
				conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
				
				Try
					parametersString.AppendFormat("(@PromotionCode: {0}, @AccountId: {1}, ", PromotionRef.PromotionCode, PromotionRef.AccountId)
					parametersString.AppendFormat("@Description: {0}, @MoneyWorth: {1}, ", PromotionRef.Description, PromotionRef.MoneyWorth)
					parametersString.AppendFormat("@PercentageWorth: {0}, @IsEnabled: {1}, ", PromotionRef.PercentageWorth, PromotionRef.IsEnabled)
					parametersString.AppendFormat("@AvailableStartDate: {0}, @AvailableEndDate: {1}, ", PromotionRef.AvailableStartDateTicks, PromotionRef.AvailableEndDateTicks)
					parametersString.AppendFormat("@MinimumSpend: {0}, @MaximumUsagePerAccount : {1}, ", PromotionRef.MinimumSpend, PromotionRef.MaximumUsagePerCustomer)
					parametersString.AppendFormat("@MaximumUsage: {0}, @CreationDate: {1})", PromotionRef.MaximumUsage, PromotionRef.CreationDateUTC.Ticks)
					conn.Open()
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_PromotionAdd with parameters {0}.", parametersString.ToString()))
					' The creation date is sent as CreationDateUTC ticks. Note the argument order:
					' MaximumUsagePerCustomer and MaximumUsage come before MinimumSpend, unlike
					' the order in the log text. returnCode is passed in and then replaced by the
					' wrapper's return value.
					returnCode = BillingDB.Billing_PromotionAdd(conn, PromotionRef.PromotionCode, PromotionRef.AccountId, PromotionRef.Description, PromotionRef.MoneyWorth, PromotionRef.PercentageWorth, PromotionRef.IsEnabled, PromotionRef.AvailableStartDateTicks, PromotionRef.AvailableEndDateTicks, PromotionRef.MaximumUsagePerCustomer, PromotionRef.MaximumUsage, PromotionRef.MinimumSpend, PromotionRef.CreationDateUTC.Ticks, PromotionRef.DurationType, PromotionRef.Duration, PromotionRef.Interval, returnCode)
					If returnCode = 0 Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PromotionAdd executed successfully.")
						returnValue.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionAdd")
						' The flags are cleared only when the runtime type is exactly Promotion.
						' An instance of a derived type keeps IsNew and IsDirty unchanged after a
						' successful save, so a later Save on it takes the same path again.
						If PromotionRef.GetType() Is GetType(Promotion) Then
							PromotionRef.IsNew = False
							PromotionRef.IsDirty = False
						End If
					End If
				Catch ex As SqlException
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PromotionAdd failed with the following exceptions...")
					returnValue.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionAdd")
					
					Dim errorItem As SqlError
					For Each errorItem In ex.Errors
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorItem.Procedure, errorItem.Number, errorItem.Message))
					Next
					
					returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to add a Promotion: {0}", ex.StackTrace)
				Finally
					If conn.State = ConnectionState.Open Then
						conn.Close()
						conn.Dispose()
					End If
				End Try
			Else
				' A promotion that is already stored is written only when IsDirty is set. An
				' unchanged one is skipped without contacting the database.
				If PromotionRef.IsDirty Then
					conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
					
					Try
						parametersString.AppendFormat("(@PromotionCode: {0}, @AccountId: {1}, ", PromotionRef.PromotionCode, PromotionRef.AccountId)
						parametersString.AppendFormat("@Description: {0}, @MoneyWorth: {1}, ", PromotionRef.Description, PromotionRef.MoneyWorth)
						parametersString.AppendFormat("@PercentageWorth: {0}, @IsEnabled: {1}, ", PromotionRef.PercentageWorth, PromotionRef.IsEnabled)
						parametersString.AppendFormat("@AvailableStartDate: {0}, @AvailableEndDate: {1}, ", PromotionRef.AvailableStartDateTicks, PromotionRef.AvailableEndDateTicks)
						parametersString.AppendFormat("@MinimumSpend: {0}, @MaximumUsagePerAccount : {1}, ", PromotionRef.MinimumSpend, PromotionRef.MaximumUsagePerCustomer)
						parametersString.AppendFormat("@MaximumUsage: {0}, @LastModifiedDate: {1})", PromotionRef.MaximumUsage, PromotionRef.LastModifiedDateUTC.Ticks)
						conn.Open()
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_PromotionUpdate with parameters {0}.", parametersString.ToString()))
						' Sends whatever LastModifiedDateUTC currently holds. This method does not
						' refresh that timestamp before the update.
						returnCode = BillingDB.Billing_PromotionUpdate(conn, PromotionRef.PromotionCode, PromotionRef.AccountId, PromotionRef.Description, PromotionRef.MoneyWorth, PromotionRef.PercentageWorth, PromotionRef.IsEnabled, PromotionRef.AvailableStartDateTicks, PromotionRef.AvailableEndDateTicks, PromotionRef.MaximumUsagePerCustomer, PromotionRef.MaximumUsage, PromotionRef.MinimumSpend, PromotionRef.LastModifiedDateUTC.Ticks, PromotionRef.DurationType, PromotionRef.Duration, PromotionRef.Interval, returnCode)
						If returnCode = 0 Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PromotionUpdate executed successfully.")
							returnValue.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionUpdate")
							' Same exact-type check as on the add path, so derived instances keep
							' their flags after an update.
							If PromotionRef.GetType() Is GetType(Promotion) Then
								PromotionRef.IsNew = False
								PromotionRef.IsDirty = False
							End If
						End If
					Catch ex As SqlException
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_PromotionUpdate failed with the following exceptions...")
						returnValue.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionUpdate")
						
						Dim errorItem As SqlError
						For Each errorItem In ex.Errors
							Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorItem.Procedure, errorItem.Number, errorItem.Message))
						Next
						
						returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to update a Promotion: {0}", ex.StackTrace)
					Finally
						If conn.State = ConnectionState.Open Then
							conn.Close()
							conn.Dispose()
						End If
					End Try
				End If
			End If
			
			Return returnValue
		End Function
		
		''' <summary>
		''' Deletes a Promotion
		''' </summary>
		Friend Function Delete(ByRef PromotionRef As Promotion) As Result
			Dim returnValue As Result = New Result()
			Dim returnCode As Integer
			Dim conn As SqlConnection = New SqlConnection()
			
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Promotion from the database.")
			conn.ConnectionString = Data.BillingData.GetInstance().GetConnStr()
			
			Try
				conn.Open()
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_PromotionDelete with parameters (@PromotionCode: {0}, @AccountId: {1}).", PromotionRef.PromotionCode, PromotionRef.AccountId))
				' The row is identified only by PromotionCode and AccountId. The object's other
				' fields are not sent, and its IsNew and IsDirty flags are left as they were.
				returnCode = BillingDB.Billing_PromotionDelete(conn, PromotionRef.PromotionCode, PromotionRef.AccountId, returnCode)
				If returnCode = 0 Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_PromotionDelete executed successfully.")
					returnValue.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionDelete")
				End If
			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_PromotionDelete failed with the following exceptions...")
				returnValue.SetResponse(Response.ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PromotionDelete")
				
				Dim errorItem As SqlError
				For Each errorItem In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorItem.Procedure, errorItem.Number, errorItem.Message))
				Next
				
				returnValue.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Promotion: {0}", ex.StackTrace)
			Finally
				' As in the other methods, the connection is closed and disposed only when it
				' actually reached the Open state.
				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try
			
			Return returnValue
		End Function
		
	End Class
End Namespace
