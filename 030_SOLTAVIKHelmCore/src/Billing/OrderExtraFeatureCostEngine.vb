' Reads, creates, updates and deletes order extra-feature cost records in the billing database
' through stored-procedure wrappers on BillingDB, using one shared engine obtained from
' GetInstance. Each database method opens its own SqlConnection with the connection string from
' BillingData and calls one stored procedure. A return code of 0 becomes a Success response, and a
' SqlException becomes a Failure response, with every SqlError logged. The connection is closed in
' Finally. Read methods turn each row into an OrderExtraFeatureCost and rebuild stored tick counts
' as UTC DateTime values. Create builds a new in-memory record from an ExtraFeatureCost and hands
' it to the record's own Save, while this engine's Save picks an add or an update from the IsNew
' and IsDirty flags.
Imports System.Text
Imports System.Data.SqlClient

Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

	''' <summary>
	''' Keeps no per-call state in fields; every method creates and releases its own connection and
	''' reader, so the shared instance carries nothing between calls.
	''' </summary>
	Friend Class OrderExtraFeatureCostEngine

#Region "Class-level Declarations"

		''' <summary>
		''' Filled on the first GetInstance call and returned unchanged on every later call.
		''' </summary>
		Private Shared _engine As OrderExtraFeatureCostEngine
		Private Const CLASS_NAME As String = "OrderExtraFeatureCostEngine"

#End Region

#Region "Constructors and Finalizers"

		''' <summary>
		''' Private, so the only way to get an engine is through GetInstance.
		''' </summary>
		Private Sub New()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
		End Sub

#End Region

#Region "Public Functions"

		' ********************************************************************************
		' GetInstance makes sure that all consumers of this object are working with the 
		' same instance.
		' ********************************************************************************
		Friend Shared Function GetInstance() As OrderExtraFeatureCostEngine
			' The first call creates the engine, and later calls skip the assignment and return
			' the same object.
			If _engine Is Nothing Then _engine = New OrderExtraFeatureCostEngine
			Return _engine
		End Function

		''' <summary>
		''' Loads one record by id into the ByRef argument and returns a Result describing how the
		''' stored procedure call went.
		''' </summary>
		Friend Function GetOrderExtraFeatureCost(ByVal OrderExtraFeatureCostId As Integer, ByRef OrderExtraFeatureCostRef As OrderExtraFeatureCost) As Result

			Dim result As New Result
			Dim cn As New SqlConnection
			Dim dataReader As IDataReader = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCost", "Attempting to retrieve an OrderExtraFeatureCost from the database.")
			' The connection string is fetched before the Try, so an exception raised here reaches
			' the caller instead of becoming a Failure result.
			cn.ConnectionString = BillingData.GetInstance().GetConnStr()

			Try
				cn.Open()

				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCost", String.Format("Executing stored procedure Billing_OrderExtraFeatureCostGet with parameters (@OrderExtraFeatureCostId: {0}).", OrderExtraFeatureCostId))

				' BillingDB fills dataReader through its ByRef argument. A nonzero return code
				' skips the whole block, so the method returns the Result as constructed, with no
				' response set.
				Dim ret As Integer = BillingDB.Billing_OrderExtraFeatureCostGet(cn, OrderExtraFeatureCostId, dataReader)

				If ret = 0 Then

					' Only the first row is read. If there is no row, OrderExtraFeatureCostRef
					' keeps whatever the caller passed, and the response below is still Success.
					If dataReader.Read Then

						' RecurrenceType goes through CByte before the enum cast, which matches
						' the CByte narrowing Save uses when writing it. CreationDate and
						' LastModifiedDate are stored as Int64 tick counts, so a stored value of
						' 10000000 becomes a UTC DateTime one second after DateTime.MinValue.
						OrderExtraFeatureCostRef = New OrderExtraFeatureCost(CInt(dataReader("OrderExtraFeatureCostId")), _
																			CInt(dataReader("OrderPlanCostId")), _
																			CInt(dataReader("OrderId")), _
																			CInt(dataReader("PackageId")), _
																			CInt(dataReader("Quantity")), _
																			CInt(dataReader("OrderExtraFeatureCostRecurrence")), _
																			CInt(dataReader("OrderExtraFeatureCostRecurrenceType")), _
																			CType(dataReader("OrderExtraFeatureCostSetupFee"), Decimal), _
																			CType(dataReader("OrderExtraFeatureCostRecurringFee"), Decimal), _
																			CType(dataReader("OrderExtraFeatureCostTaxPercentage"), Decimal), _
																			CInt(dataReader("ExtraFeatureCostId")), _
																			CInt(dataReader("ExtraFeatureId")), _
																			CInt(dataReader("PackageExtraFeatureId")), _
																			CStr(dataReader("PromotionCode")), _
																			CInt(dataReader("Recurrence")), _
																			CType(CByte(dataReader("RecurrenceType")), CostIntervalTypeEnum), _
																			CType(dataReader("SetupFee"), Decimal), _
																			CType(dataReader("RecurringFee"), Decimal), _
																			CType(dataReader("IsAvailable"), Boolean), _
																			CType(dataReader("AvailableStartDate"), Long), _
																			CType(dataReader("AvailableEndDate"), Long), _
																			New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc), _
																			New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc))

						dataReader.Close()

					End If ' dataReader.Read

					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCost", "The stored procedure Billing_OrderExtraFeatureCostGet executed successfully.")
					' Success depends only on the return code being 0, not on whether a row was
					' found.
					result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderExtraFeatureCostGet")
				End If ' ret = 0

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCost", "The stored procedure Billing_OrderExtraFeatureCostGet failed with the following exceptions...")
				result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderExtraFeatureCostGet")
				' One SqlException can carry several SqlError entries, and each is logged with its
				' procedure, number and message.
				For Each e As SqlError In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCost", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
				Next
				' The id and the stack trace go into AdvancedErrors, while the response carries
				' only the generic code.
				result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an OrderExtraFeatureCost (OrderExtraFeatureCostId: {0}): {1}", OrderExtraFeatureCostId, ex.StackTrace)
			Finally
				' The reader is disposed whenever BillingDB assigned one, including after an
				' exception thrown partway through reading.
				If Not (dataReader Is Nothing) Then dataReader.Dispose()

				' The connection is closed and disposed only while it is still open.
				If cn.State = ConnectionState.Open Then
					cn.Close()
					cn.Dispose()
				End If ' close cn
			End Try

			Return result
		End Function


		''' <summary>
		''' Scopes the query to a whole order by passing VoidInteger in the plan-cost slot. For
		''' example, OrderId 42 becomes the call (VoidInteger, 42).
		''' </summary>
		Friend Function GetOrderOrderExtraFeatureCosts(ByVal OrderId As Integer, ByRef OrderExtraFeatureCostsRef As OrderExtraFeatureCostCollection) As Result

			Return GetOrderExtraFeatureCosts(Structures.VoidValue.VoidInteger, OrderId, OrderExtraFeatureCostsRef)
		End Function

		''' <summary>
		''' Scopes the query to one plan cost by passing VoidInteger in the order slot.
		''' </summary>
		Friend Function GetOrderPlanCostExtraFeatureCosts(ByVal OrderPlanCostId As Integer, ByRef OrderExtraFeatureCostsRef As OrderExtraFeatureCostCollection) As Result

			Return GetOrderExtraFeatureCosts(OrderPlanCostId, Structures.VoidValue.VoidInteger, OrderExtraFeatureCostsRef)

		End Function

		''' <summary>
		''' Shared worker for both wrappers. It passes both ids to
		''' Billing_OrderExtraFeatureCostsGet, and the wrappers set one of them to VoidInteger.
		''' </summary>
		Private Function GetOrderExtraFeatureCosts(ByVal OrderPlanCostId As Integer, ByVal OrderId As Integer, ByRef OrderExtraFeatureCostsRef As OrderExtraFeatureCostCollection) As Result

			Dim result As New Result
			Dim cn As New SqlConnection
			Dim dataReader As IDataReader = Nothing
			Dim o As OrderExtraFeatureCost

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCosts", "Attempting to retrieve OrderExtraFeatureCosts from the database.")
			cn.ConnectionString = BillingData.GetInstance().GetConnStr()

			Try
				cn.Open()

				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCosts", String.Format("Executing stored procedure Billing_OrderExtraFeatureCostsGet with parameters (@OrderPlanCostId: {0}, @OrderId: {1}).", OrderPlanCostId, OrderId))

				Dim ret As Integer = BillingDB.Billing_OrderExtraFeatureCostsGet(cn, OrderPlanCostId, OrderId, dataReader)

				If ret = 0 Then

					' Every row is appended to the caller's collection, which is neither created
					' nor cleared here. The caller must pass a non-null collection, and rows
					' already in it stay.
					While dataReader.Read
						o = New OrderExtraFeatureCost(CInt(dataReader("OrderExtraFeatureCostId")), _
													  CInt(dataReader("OrderPlanCostId")), _
													  CInt(dataReader("OrderId")), _
													  CInt(dataReader("PackageId")), _
													  CInt(dataReader("Quantity")), _
													  CInt(dataReader("OrderExtraFeatureCostRecurrence")), _
													  CInt(dataReader("OrderExtraFeatureCostRecurrenceType")), _
													  CType(dataReader("OrderExtraFeatureCostSetupFee"), Decimal), _
													  CType(dataReader("OrderExtraFeatureCostRecurringFee"), Decimal), _
													  CType(dataReader("OrderExtraFeatureCostTaxPercentage"), Decimal), _
													  CInt(dataReader("ExtraFeatureCostId")), _
													  CInt(dataReader("ExtraFeatureId")), _
													  CInt(dataReader("PackageExtraFeatureId")), _
													  CStr(dataReader("PromotionCode")), _
													  CInt(dataReader("Recurrence")), _
													  CType(CByte(dataReader("RecurrenceType")), CostIntervalTypeEnum), _
													  CType(dataReader("SetupFee"), Decimal), _
													  CType(dataReader("RecurringFee"), Decimal), _
													  CType(dataReader("IsAvailable"), Boolean), _
													  CType(dataReader("AvailableStartDate"), Long), _
													  CType(dataReader("AvailableEndDate"), Long), _
													  New DateTime(CLng(dataReader("CreationDate")), DateTimeKind.Utc), _
													  New DateTime(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc))

						OrderExtraFeatureCostsRef.Add(o)

					End While ' dataReader.Read

					dataReader.Close()

					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCosts", "The stored procedure Billing_OrderExtraFeatureCostsGet executed successfully.")
					' Success is set when the return code is 0, even if the reader produced no
					' rows and the collection is unchanged.
					result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OrderExtraFeatureCostsGet")
				End If ' ret = 0

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCosts", "The stored procedure Billing_OrderExtraFeatureCostsGet failed with the following exceptions...")
				result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderExtraFeatureCostsGet")
				For Each e As SqlError In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderExtraFeatureCosts", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
				Next
				result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve OrderExtraFeatureCosts (OrderPlanCostId: {0}, OrderId: {1}): {2}", OrderPlanCostId, OrderId, ex.StackTrace)
			Finally
				If Not (dataReader Is Nothing) Then dataReader.Dispose()

				If cn.State = ConnectionState.Open Then
					cn.Close()
					cn.Dispose()
				End If ' close cn
			End Try

			Return result
		End Function

		''' <summary>
		''' Builds an unsaved OrderExtraFeatureCost from a catalogue ExtraFeatureCost and persists
		''' it through the object's Save. The outcome, including the new id read through GetInteger,
		''' is returned in the Result.
		''' </summary>
		Friend Function Create(ByVal OrderPlanCostId As Integer, _
							   ByVal OrderId As Integer, _
							   ByVal PackageId As Integer, _
							   ByVal Quantity As Integer, _
							   ByRef ExtraFeatureCostRef As ExtraFeatureCost, _
							   ByRef OrderExtraFeatureCostRef As OrderExtraFeatureCost) As Result

			Dim result As Result = Nothing
			Dim utcNow As DateTime = DateTime.UtcNow

			Try
				' The id of -1, the VoidInteger values, the fixed decimal constants and the string
				' constant fill the order-level fields the caller does not supply. Recurrence,
				' fees, availability and the availability tick values are copied from
				' ExtraFeatureCostRef. Both timestamps share a single UtcNow reading, so they are
				' identical.
				OrderExtraFeatureCostRef = New OrderExtraFeatureCost(-1, OrderPlanCostId, OrderId, PackageId, Quantity, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, -777745684D, -777745684D, -777745684D, ExtraFeatureCostRef.ExtraFeatureCostId, ExtraFeatureCostRef.ExtraFeatureId, Structures.VoidValue.VoidInteger, "!$%NULL%$!", ExtraFeatureCostRef.Recurrence, ExtraFeatureCostRef.RecurrenceType, ExtraFeatureCostRef.SetupFee, ExtraFeatureCostRef.RecurringFee, ExtraFeatureCostRef.IsAvailable, ExtraFeatureCostRef.AvailableStartDateTicks, ExtraFeatureCostRef.AvailableEndDateTicks, utcNow, utcNow)

				' The Result comes from the object's own Save, so success or failure is decided
				' there rather than in this method.
				result = OrderExtraFeatureCostRef.Save()

				If result.Status = ResponseStatus.Success Then
					' On success the Result's integer holds the new record id, which is what this
					' log line reports.
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created OrderExtraFeatureCost '{0}'.", result.GetInteger))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create OrderExtraFeatureCost."))
				End If ' result.Status

			Catch ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create an OrderExtraFeatureCost.", ex.Message))
				result = New Result
				result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
				result.AdvancedErrors = String.Format("The following exception occurred while attempting to create an OrderExtraFeatureCost: {0}.", ex.StackTrace)
			End Try

			Return result
		End Function

		''' <summary>
		''' Inserts a new record or updates an existing one, choosing by IsNew and then IsDirty. On
		''' success the record id is placed in the Result's integer.
		''' </summary>
		Friend Function Save(ByRef OrderExtraFeatureCostRef As OrderExtraFeatureCost) As Result

			Dim result As New Result
			Dim cn As New SqlConnection
			Dim newOrderExtraFeatureCostId As Integer
			Dim rowCount As Integer
			Dim utcNow As DateTime = DateTime.UtcNow
			Dim sb As New StringBuilder

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save OrderExtraFeatureCost data to the database.")

			' New records always go to the add procedure, whatever IsDirty says.
			If OrderExtraFeatureCostRef.IsNew Then

				Try
					cn.ConnectionString = BillingData.GetInstance().GetConnStr()
					cn.Open()

					' The add procedure receives only the plan cost, order, package, extra-feature
					' cost and quantity. The new id and the row count come back through ByRef
					' arguments.
					Dim ret As Integer = BillingDB.Billing_OrderExtraFeatureCostAdd(cn, OrderExtraFeatureCostRef.OrderPlanCostId, OrderExtraFeatureCostRef.OrderId, OrderExtraFeatureCostRef.PackageId, OrderExtraFeatureCostRef.ExtraFeatureCostId, OrderExtraFeatureCostRef.Quantity, newOrderExtraFeatureCostId, rowCount)
					If ret = 0 Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderExtraFeatureCostAdd executed successfully.")
						result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderExtraFeatureCostAdd")
						' The new id is returned only inside the Result. This branch does not
						' write it back to the object or change its IsNew and IsDirty flags.
						result.SetInteger(newOrderExtraFeatureCostId)
					End If ' ret = 0

				Catch ex As SqlException
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderExtraFeatureCostAdd failed with the following exceptions...")
					result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderExtraFeatureCostAdd")
					For Each e As SqlError In ex.Errors
						Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
					Next
					result.AdvancedErrors = String.Format("An exception occurred while attempting to add an OrderExtraFeatureCost: {0}", ex.StackTrace)
				Finally
					If cn.State = ConnectionState.Open Then
						cn.Close()
						cn.Dispose()
					End If ' close cn
				End Try

			Else

				' A record that is neither new nor dirty never touches the database, so the method
				' returns the Result as constructed.
				If OrderExtraFeatureCostRef.IsDirty Then
					cn.ConnectionString = BillingData.GetInstance().GetConnStr()

					Try
						' The StringBuilder only assembles the parameter text for the debug log
						' below; the procedure call takes its values directly from the object.
						sb.AppendFormat("(@OrderExtraFeatureCostId: {0},", OrderExtraFeatureCostRef.OrderExtraFeatureCostId)
						sb.AppendFormat("@Recurrence: {0}, @RecurrenceType: {1},", OrderExtraFeatureCostRef.Recurrence, OrderExtraFeatureCostRef.RecurrenceType)
						sb.AppendFormat("@SetupFee: {0}, @RecurringFee: {1},", OrderExtraFeatureCostRef.SetupFee, OrderExtraFeatureCostRef.RecurringFee)
						sb.AppendFormat("@TaxPercentage: {0}, @PromotionCode: {1})", OrderExtraFeatureCostRef.GetTaxBand().Percentage, OrderExtraFeatureCostRef.PromotionCode)
						sb.AppendFormat("@PackageExtraFeatureId: {0})", OrderExtraFeatureCostRef.PackageExtraFeatureId)
						cn.Open()
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_OrderExtraFeatureCostUpdate with parameters {0}.", sb.ToString()))

						' RecurrenceType is narrowed with CByte to match how the read methods
						' convert it back. The tax percentage comes from GetTaxBand rather than a
						' stored field, and the last-modified value is DateTime.Now.Ticks taken at
						' call time.
						Dim ret As Integer = BillingDB.Billing_OrderExtraFeatureCostUpdate(cn, OrderExtraFeatureCostRef.OrderExtraFeatureCostId, OrderExtraFeatureCostRef.Recurrence, CByte(OrderExtraFeatureCostRef.RecurrenceType), OrderExtraFeatureCostRef.SetupFee, OrderExtraFeatureCostRef.RecurringFee, OrderExtraFeatureCostRef.GetTaxBand.Percentage, OrderExtraFeatureCostRef.PackageExtraFeatureId, OrderExtraFeatureCostRef.PromotionCode, DateTime.Now.Ticks, rowCount)
						If ret = 0 Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderExtraFeatureCostUpdate executed successfully.")
							result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderExtraFeatureCostUpdate")
							' Clearing both flags makes a repeated Save with no further changes
							' skip the database entirely.
							OrderExtraFeatureCostRef.IsNew = False
							OrderExtraFeatureCostRef.IsDirty = False
							' The existing id is returned so that callers read the id the same way
							' after an update as after an add.
							result.SetInteger(OrderExtraFeatureCostRef.OrderExtraFeatureCostId)
						End If ' ret = 0

					Catch ex As SqlException
						Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderExtraFeatureCostUpdate failed with the following exceptions...")
						result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderExtraFeatureCostUpdate")
						For Each e As SqlError In ex.Errors
							Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
						Next
						result.AdvancedErrors = String.Format("An exception occurred while attempting to update an OrderExtraFeatureCost: {0}", ex.StackTrace)
					Finally
						If cn.State = ConnectionState.Open Then
							cn.Close()
							cn.Dispose()
						End If ' close cn
					End Try

				End If ' OrderExtraFeatureCost.IsDirty

			End If ' OrderExtraFeatureCost.IsNew

			Return result
		End Function

		''' <summary>
		''' Deletes the record by its OrderExtraFeatureCostId. Success is reported as Boolean True
		''' in the Result.
		''' </summary>
		Friend Function Delete(ByRef OrderExtraFeatureCostRef As OrderExtraFeatureCost) As Result

			Dim result As New Result
			Dim cn As New SqlConnection
			Dim rowCount As Integer

			Try
				cn.ConnectionString = BillingData.GetInstance().GetConnStr()
				cn.Open()

				' Only the id is sent to the procedure, and the returned row count is not checked,
				' so a return code of 0 is reported as success even if no row matched.
				Dim ret As Integer = BillingDB.Billing_OrderExtraFeatureCostDelete(cn, OrderExtraFeatureCostRef.OrderExtraFeatureCostId, rowCount)

				If ret = 0 Then
					' This path sets Status directly and attaches no response code or message,
					' unlike the other success paths in this engine.
					result.Status = ResponseStatus.Success
					result.SetBoolean(True)
				End If ' ret = 0

			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_OrderExtraFeatureCostDelete failed with the following exceptions...")
				result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderExtraFeatureCostDelete")
				For Each e As SqlError In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", e.Procedure, e.Number, e.Message))
				Next
				result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an OrderExtraFeatureCost: {0}", ex.StackTrace)
			Finally
				If cn.State = ConnectionState.Open Then
					cn.Close()
					cn.Dispose()
				End If ' close cn
			End Try

			Return result
		End Function

#End Region

	End Class
	' OrderExtraFeatureCost_ENGINE

End Namespace
