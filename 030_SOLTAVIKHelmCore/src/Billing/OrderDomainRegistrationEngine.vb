' Loads, creates, saves and deletes order domain registration records through the BillingDB
' stored-procedure wrappers, using one lazily created engine instance. Each database method opens
' its own SqlConnection from the BillingData connection string and calls one wrapper. A zero
' return becomes a Success Result, and a SqlException becomes a Failure Result with every SQL
' error logged. Reads build OrderDomainRegistration objects from reader columns and turn stored
' tick counts into UTC DateTime values. Create builds an unsaved object and hands it to that
' object's own Save, while the engine's Save picks an insert or an update from the object's IsNew
' and IsDirty flags and clears both after success.
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing
	''' <summary>
	''' Holds no per-call state. The only shared field is the singleton reference, so every method
	''' works from its arguments and the database alone.
	''' </summary>
	Friend Class OrderDomainRegistrationEngine

#Region " Class Member Declarations "
		''' <summary>
		''' Set by the first GetInstance call and returned by every later one.
		''' </summary>
		Private Shared _engine As OrderDomainRegistrationEngine
		''' <summary>
		''' Passed as the class-name argument of every Log call in this class.
		''' </summary>
		Private Const CLASS_NAME As String = "OrderDomainRegistrationEngine"
#End Region

#Region " Constructors "
		''' <summary>
		''' Private, so GetInstance is the only way to obtain an instance, and this debug line is
		''' written once, when that instance is first built.
		''' </summary>
		Private Sub New()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
		End Sub 'New 
#End Region

#Region " Methods "
		''' <summary>
		''' Creates a new OrderDomainRegistrationEngine if required and then returns a singleton instance.
		''' </summary>
		''' <returns>Singleton instance of OrderDomainRegistrationEngine.</returns>
		Friend Shared Function GetInstance() As OrderDomainRegistrationEngine
			' The first caller builds the instance; every later call returns the same reference.
			If _engine Is Nothing Then
				_engine = New OrderDomainRegistrationEngine
			End If
			Return (_engine)
		End Function 'GetInstance

		''' <summary>
		''' Retrieves a OrderDomainRegistration object from the database that matches the specified OrderDomainRegistration.
		''' </summary>
		''' <param name="OrderDomainRegistrationId">Unique identifier of the OrderDomainRegistration to retrieve.</param>
		''' <param name="OrderDomainRegistrationRef">The retrieved OrderDomainRegistration object.</param>
		''' <returns>Response object with a Status of Failure if an error occurs, else Success.</returns>
		Friend Function GetOrderDomainRegistration(ByVal OrderDomainRegistrationId As Integer, ByRef OrderDomainRegistrationRef As OrderDomainRegistration) As Result
			' The Result is changed only when the wrapper returns zero or a SqlException is
			' caught. Any other return code leaves the Result in whatever state a new Result has.
			Dim oResult As New Result
			Dim conn As New SqlConnection
			' Starts as Nothing so the Finally block can tell whether the wrapper ever supplied a
			' reader.
			Dim datareader As IDataReader = Nothing

			' Log entries for this method are tagged GetOrderDomainRegistrationEngine, so search
			' the logs by that name rather than the method name.
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationEngine", "Attempting to retrieve an OrderDomainRegistration from the database.")

			' Retrieve the connection string and assign to the connection object.
			conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

			' Open sits inside the Try, so a SqlException raised while connecting is handled the
			' same way as one raised by the procedure.
			Try
				' Open the connection.
				conn.Open()

				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationEngine", String.Format("Executing stored procedure Billing_OrderDomainRegistrationGet with parameters (@OrderDomainRegistrationId: {0}).", OrderDomainRegistrationId))
				' The wrapper fills datareader through its ByRef argument. Only a zero return
				' moves on to reading rows.
				Dim retVal As Integer = BillingDB.Billing_OrderDomainRegistrationGet(conn, OrderDomainRegistrationId, datareader)
				If retVal = 0 Then
					' Only the first row is read. If no row matches, OrderDomainRegistrationRef
					' keeps whatever the caller passed in, yet the status below is still Success,
					' so callers detect not-found from the reference, not the status.
					Dim bFound As Boolean = datareader.Read
					If bFound Then
						' Column names must match the procedure's result set exactly. CType on
						' DBNull throws InvalidCastException, which the SqlException handler does
						' not catch. The dates are stored as Int64 ticks, where 10,000,000 ticks
						' make one second, and the resulting DateTime is marked Utc.
						OrderDomainRegistrationRef = New OrderDomainRegistration( _
						 CType(datareader("OrderDomainRegistrationId"), Integer), _
						 CType(datareader("OrderId"), Integer), _
						 CType(datareader("Name"), String), _
						 CType(datareader("DomainRegistrationId"), Integer), _
						 CType(datareader("DomainRegistrationExtId"), Integer), _
						 CType(datareader("DomainRegistrationExtPeriodId"), Integer), _
						 CType(datareader("RegistrationType"), DomainRegistration.Enumerators.DomainRegistrationTypeEnum), _
						 CType(datareader("DomainName"), String), _
						 CType(datareader("TaxPercentage"), Decimal), _
						 CType(datareader("Cost"), Decimal), _
						 CType(datareader("PromotionCode"), String), _
						 New DateTime(CType(datareader("CreationDate"), Long), DateTimeKind.Utc), _
						 New DateTime(CType(datareader("LastModifiedDate"), Long), DateTimeKind.Utc))
						' Closed here only on the found path; the Finally block disposes the
						' reader on every path.
						datareader.Close()
					End If
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationEngine", "The stored procedure Billing_OrderDomainRegistrationGet executed " & _
					 "successfully.")
					' Success is set only after the row has been mapped, so an exception during
					' mapping never leaves a Success status behind.
					oResult.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					  "Generic", "storedprocedurename=Billing_OrderDomainRegistrationGet")
				End If
			Catch sqex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationEngine", "The stored procedure Billing_OrderDomainRegistrationGet " & _
				 "failed with the following exceptions...")
				oResult.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					   "Generic", "storedprocedurename=Billing_OrderDomainRegistrationGet")
				' One SqlException can carry several server errors, so each is logged with its
				' procedure, number and message.
				For Each sqlerror As SqlError In sqex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationEngine", String.Format("Procedure: {0}, " & _
					 "Error Number: {1}, Message: {2}.", sqlerror.Procedure, sqlerror.Number, sqlerror.Message))
				Next
				' AdvancedErrors gets the stack trace; the server messages go only to the log
				' above.
				oResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a OrderDomainRegistration " & _
				   "(OrderDomainRegistrationId: {0}): {1}", OrderDomainRegistrationId, sqex.StackTrace)
			Finally
				' Close the data reader
				If Not datareader Is Nothing Then
					' Dispose closes the reader as well, which covers the no-row path where the
					' Close above was skipped.
					datareader.Dispose()
				End If
				' Check the state of the connection object.
				If conn.State = ConnectionState.Open Then
					' Close the conection.
					conn.Close()
					' Dispose of the connection object;
					conn.Dispose()
				End If
			End Try

			' When the wrapper returned non-zero, this is the Result exactly as it was
			' constructed.
			Return (oResult)
		End Function 'GetOrderDomainRegistration

		''' <summary>
		''' Retrieves OrderDomainRegistration objects from the database that belong to the specified object.
		''' </summary>
		''' <param name="OrderId">Value of the OrderId used to filter the results.</param>
		''' <param name="OrderDomainRegistrationsRef">The retrieved OrderDomainRegistration object.</param>
		''' <returns>Response object with a Status of Failure if an error occurs, else Success.</returns>
		Friend Function GetOrderDomainRegistrations(ByVal OrderId As Integer, ByRef OrderDomainRegistrationsRef As OrderDomainRegistrationCollection) As Result
			Dim oResult As New Result
			Dim conn As New SqlConnection
			Dim datareader As IDataReader = Nothing
			' Assigned a new object on each pass, so the collection receives a distinct instance
			' per row.
			Dim oOrderDomainRegistration As OrderDomainRegistration

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrations", "Attempting to retrieve OrderDomainRegistrations from the database.")

			' Retrieve the connection string and assign to the connection object.
			conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

			Try
				' Open the connection.
				conn.Open()

				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrations", String.Format("Executing stored procedure Billing_OrderDomainRegistrationsGet with parameters (@OrderId: {0}).", OrderId))
				' As in the single-row getter, datareader comes back through ByRef and only a zero
				' return is read.
				Dim retVal As Integer = BillingDB.Billing_OrderDomainRegistrationsGet(conn, OrderId, datareader)
				If retVal = 0 Then
					' Every row is mapped exactly as in GetOrderDomainRegistration. Zero rows
					' leave the collection untouched and still yield Success.
					While datareader.Read
						oOrderDomainRegistration = New OrderDomainRegistration( _
						 CType(datareader("OrderDomainRegistrationId"), Integer), _
						 CType(datareader("OrderId"), Integer), _
						 CType(datareader("Name"), String), _
						 CType(datareader("DomainRegistrationId"), Integer), _
						 CType(datareader("DomainRegistrationExtId"), Integer), _
						 CType(datareader("DomainRegistrationExtPeriodId"), Integer), _
						 CType(datareader("RegistrationType"), DomainRegistration.Enumerators.DomainRegistrationTypeEnum), _
						 CType(datareader("DomainName"), String), _
						 CType(datareader("TaxPercentage"), Decimal), _
						 CType(datareader("Cost"), Decimal), _
						 CType(datareader("PromotionCode"), String), _
						 New DateTime(CType(datareader("CreationDate"), Long), DateTimeKind.Utc), _
						 New DateTime(CType(datareader("LastModifiedDate"), Long), DateTimeKind.Utc))
						' Rows are appended to the caller's collection, so it must already exist.
						' Existing entries are kept, so reusing one collection across calls
						' accumulates records.
						OrderDomainRegistrationsRef.Add(oOrderDomainRegistration)
					End While
					' Closed before Success is set; the Finally block still disposes it.
					datareader.Close()
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrations", "The stored procedure Billing_OrderDomainRegistrationsGet executed " & _
					 "successfully.")
					oResult.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					  "Generic", "storedprocedurename=Billing_OrderDomainRegistrationsGet")
				End If
			Catch sqex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrations", "The stored procedure Billing_OrderDomainRegistrationsGet " & _
				 "failed with the following exceptions...")
				oResult.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					   "Generic", "storedprocedurename=Billing_OrderDomainRegistrationsGet")
				For Each sqlerror As SqlError In sqex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrations", String.Format("Procedure: {0}, " & _
					 "Error Number: {1}, Message: {2}.", sqlerror.Procedure, sqlerror.Number, sqlerror.Message))
				Next
				' Includes OrderId so a failure can be traced to the order whose registrations
				' were requested.
				oResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve OrderDomainRegistrations " & _
				   "(OrderId: {0}): {1}", OrderId, sqex.StackTrace)
			Finally
				' Close the data reader
				If Not datareader Is Nothing Then
					datareader.Dispose()
				End If
				' Check the state of the connection object.
				If conn.State = ConnectionState.Open Then
					' Close the conection.
					conn.Close()
					' Dispose of the connection object;
					conn.Dispose()
				End If
			End Try

			Return (oResult)
		End Function 'GetOrderDomainRegistrations

		''' <summary>
		''' Create a new order domain registration
		''' </summary>
		''' <param name="OrderId">Unique identifier of the order the registration belongs to</param>
		''' <param name="Name">Name of the order registration for display purposes</param>
		''' <param name="DomainRegistrationExtId">Unique identifier of the original ext offer purchased</param>
		''' <param name="DomainRegistrationExtPeriodId">Unique identifier of the original ext offer per period purchased</param>
		''' <param name="RegistrationType">Registration type New,Renewal or Transfer</param>
		''' <param name="DomainName">Name of the domain being registered</param>
		''' <param name="TaxPercentage">Tax percentage</param>
		''' <param name="Cost">Cost of the registration</param>
		''' <param name="PromotionCode">Promotion code if applicable</param>
		''' <param name="OrderDomainRegistrationRef">The created OrderDomainRegistration object.</param>
		''' <returns>Response object with a Status of Failure if an error occurs, else Success.</returns>
		Friend Function Create(ByVal OrderId As Integer, _
				ByVal Name As String, _
				ByVal DomainRegistrationExtId As Integer, _
				ByVal DomainRegistrationExtPeriodId As Integer, _
				ByVal RegistrationType As DomainRegistration.Enumerators.DomainRegistrationTypeEnum, _
				ByVal DomainName As String, _
				ByVal TaxPercentage As Decimal, _
				ByVal Cost As Decimal, _
				ByVal PromotionCode As String, _
				ByRef OrderDomainRegistrationRef As OrderDomainRegistration) As Result

			' Stays Nothing until either Save returns a Result or the catch builds a fresh one.
			Dim oResult As Result = Nothing

			' One timestamp feeds both creation and last-modified values, so a new object starts
			' with the two equal.
			Dim dtNow As DateTime = Date.UtcNow
			Try
				' The id goes in as -1 and DomainRegistrationId as
				' Structures.VoidValue.VoidInteger. TaxPercentage, Cost and PromotionCode pass
				' through exactly as given.
				OrderDomainRegistrationRef = New OrderDomainRegistration( _
				 -1, _
				 OrderId, _
				 Name, _
				 Structures.VoidValue.VoidInteger, _
				 DomainRegistrationExtId, _
				 DomainRegistrationExtPeriodId, _
				 RegistrationType, _
				 DomainName, _
				 TaxPercentage, _
				 Cost, _
				 PromotionCode, _
				 dtNow, _
				 dtNow)

				' Attempt to save the object to the database.
				oResult = OrderDomainRegistrationRef.Save()
				' GetInteger reads the integer the Result carries; after an insert, the engine's
				' Save below stores the new row id there.
				If oResult.Status = Response.ResponseStatus.Success Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created OrderDomainRegistration '{0}' for Order '{1}'.", oResult.GetInteger, OrderId))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create OrderDomainRegistration for Order '{0}'.", OrderId))
				End If

			Catch ex As Exception
				' Catches every exception type, including the non-SQL ones the engine's methods
				' let through, and replaces any earlier Result with a new Failure.
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create an OrderDomainRegistration.", ex.Message))
				oResult = New Result
				oResult.SetResponse(Response.ResponseStatus.Failure, 1, _
				  "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
				oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an OrderDomainRegistration: {0}.", _
				  ex.StackTrace)
			End Try

			' OrderDomainRegistrationRef is assigned before Save runs, so the caller gets the
			' built object even when saving failed.
			Return (oResult)

		End Function 'Create


		''' <summary>
		''' Core method used to save OrderDomainRegistration data to the database (Add or Update).
		''' </summary>
		''' <param name="OrderDomainRegistrationRef">OrderDomainRegistration to be passed which holds the data.</param>
		''' <returns>Response object with a Status of Failure if an error occurs, else Success.</returns>
		Friend Function Save(ByRef OrderDomainRegistrationRef As OrderDomainRegistration) As Result
			Dim oResult As New Result
			Dim conn As New SqlConnection
			Dim dtNow As DateTime = Date.UtcNow
			' Filled through ByRef by the insert wrapper with the id the database assigned.
			Dim orderDomainRegistrationId As Integer
			Dim ts As Integer
			' Builds a readable parameter list only for the update's debug log; it is never passed
			' to the database.
			Dim sqlStmt As New System.Text.StringBuilder

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save OrderDomainRegistration data to the database.")

			' Order of decisions: a new object is inserted whatever its IsDirty value. An existing
			' object is updated only when dirty. An existing clean object makes no database call,
			' and the Result comes back as constructed.
			If OrderDomainRegistrationRef.IsNew Then
				Try
					conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr
					conn.Open()
					' The tax sent is GetTaxBand.Percentage and the cost sent is GrossAmount. The
					' creation time goes as CreationDateUTC ticks, and orderDomainRegistrationId
					' and ts come back through ByRef.
					Dim retVal As Integer = BillingDB.Billing_OrderDomainRegistrationAdd( _
					  conn, _
					  OrderDomainRegistrationRef.OrderId, _
					  OrderDomainRegistrationRef.Name, _
					  OrderDomainRegistrationRef.DomainRegistrationId, _
					  OrderDomainRegistrationRef.DomainRegistrationExtId, _
					  OrderDomainRegistrationRef.DomainRegistrationExtPeriodId, _
					  OrderDomainRegistrationRef.RegistrationType, _
					  OrderDomainRegistrationRef.DomainName, _
					  OrderDomainRegistrationRef.GetTaxBand.Percentage, _
					  OrderDomainRegistrationRef.GrossAmount, _
					  OrderDomainRegistrationRef.PromotionCode, _
					  OrderDomainRegistrationRef.CreationDateUTC.Ticks, _
					  orderDomainRegistrationId, _
					  ts)
					If retVal = 0 Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderDomainRegistrationAdd executed " & _
						 "successfully.")
						oResult.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
						  "Generic", "storedprocedurename=Billing_OrderDomainRegistrationAdd")
						' Hands the new row id to the caller inside the Result, which Create then
						' reads with GetInteger.
						oResult.SetInteger(orderDomainRegistrationId)
						' Clearing both flags means a repeat Save with no changes makes no
						' database call. A later edit that sets IsDirty sends the object down the
						' update branch.
						OrderDomainRegistrationRef.IsNew = False
						OrderDomainRegistrationRef.IsDirty = False
					End If
				Catch sqex As SqlException
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderDomainRegistrationAdd failed with the " & _
					 "following exceptions...")
					oResult.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
						   "Generic", "storedprocedurename=Billing_OrderDomainRegistrationAdd")
					For Each sqlerror As SqlError In sqex.Errors
						Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, " & _
						  "Error Number: {1}, Message: {2}.", sqlerror.Procedure, sqlerror.Number, sqlerror.Message))
					Next
					oResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an OrderDomainRegistration: {0}", _
					   sqex.StackTrace)
				Finally
					' Close and Dispose run only when the connection reached the Open state.
					If conn.State = ConnectionState.Open Then
						conn.Close()
						conn.Dispose()
					End If
				End Try
			Else
				' Unlike the insert branch, the connection string is assigned before the Try, so
				' an exception while reading it escapes this method.
				If OrderDomainRegistrationRef.IsDirty Then
					' Assign the connection string.
					conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr
					Try
						sqlStmt.AppendFormat("(@orderDomainRegistrationId: {0}, @Name: {1}, ", OrderDomainRegistrationRef.orderDomainRegistrationId, OrderDomainRegistrationRef.Name)
						sqlStmt.AppendFormat("@DomainRegistrationId: {0}, @DomainRegistrationExtId: {1}))", OrderDomainRegistrationRef.DomainRegistrationId, OrderDomainRegistrationRef.DomainRegistrationExtId)
						sqlStmt.AppendFormat("@DomainRegistrationExtPeriodId: {0}, @RegistrationType: {1}))", OrderDomainRegistrationRef.DomainRegistrationExtPeriodId, OrderDomainRegistrationRef.RegistrationType)
						sqlStmt.AppendFormat("@DomainName: {0}, @TaxPercentage: {1}))", OrderDomainRegistrationRef.DomainName, OrderDomainRegistrationRef.GetTaxBand.Percentage)
						sqlStmt.AppendFormat("@GrossAmount: {0}, @PromotionCode: {1}))", OrderDomainRegistrationRef.GrossAmount, OrderDomainRegistrationRef.PromotionCode)
						' Open the connection.
						conn.Open()
						' The parameter text is built before Open, so it is ready for this line
						' whether or not the update goes on to succeed.
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_OrderDomainRegistrationUpdate with parameters {0}.", sqlStmt.ToString))
						' Sends dtNow.Ticks, taken when Save began, as the modification time.
						' OrderId and CreationDateUTC are not among the arguments.
						Dim retVal As Integer = BillingDB.Billing_OrderDomainRegistrationUpdate(conn, OrderDomainRegistrationRef.orderDomainRegistrationId, OrderDomainRegistrationRef.Name, OrderDomainRegistrationRef.DomainRegistrationId, OrderDomainRegistrationRef.DomainRegistrationExtId, OrderDomainRegistrationRef.DomainRegistrationExtPeriodId, OrderDomainRegistrationRef.RegistrationType, OrderDomainRegistrationRef.DomainName, OrderDomainRegistrationRef.GetTaxBand.Percentage, OrderDomainRegistrationRef.GrossAmount, OrderDomainRegistrationRef.PromotionCode, dtNow.Ticks, ts)
						If retVal = 0 Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderDomainRegistrationUpdate " & _
							   "executed successfully.")
							oResult.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
							  "Generic", "storedprocedurename=Billing_OrderDomainRegistrationUpdate")
							' IsNew is already False on this branch. Setting it again makes both
							' branches end in the same state.
							OrderDomainRegistrationRef.IsNew = False
							OrderDomainRegistrationRef.IsDirty = False
							' Returns the existing id, so callers read the id the same way after
							' an insert or an update.
							oResult.SetInteger(OrderDomainRegistrationRef.orderDomainRegistrationId)
						End If
					Catch sqex As SqlException
						Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderDomainRegistrationUpdate failed with the " & _
						 "following exceptions...")
						oResult.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
							   "Generic", "storedprocedurename=Billing_OrderDomainRegistrationUpdate")
						For Each sqlerror As SqlError In sqex.Errors
							Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, " & _
							 "Error Number: {1}, Message: {2}.", sqlerror.Procedure, sqlerror.Number, sqlerror.Message))
						Next
						oResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an OrderDomainRegistration: {0}", _
						   sqex.StackTrace)
					Finally
						If conn.State = ConnectionState.Open Then
							conn.Close()
							conn.Dispose()
						End If
					End Try
				End If
			End If

			' Comes back unchanged from construction when neither branch ran or a wrapper returned
			' non-zero.
			Return (oResult)
		End Function 'Save

		''' <summary>
		''' Delete the OrderDomainRegistration matching the given OrderDomainRegistrationRef.
		''' </summary>	
		''' <param name="OrderDomainRegistrationRef">OrderDomainRegistration object that specifies the criteria to match.</param>
		''' <returns>Response object with a Status of Failure if an error occurs, else Success.</returns>
		Friend Function Delete(ByRef OrderDomainRegistrationRef As OrderDomainRegistration) As Result
			Dim oResult As New Result
			Dim conn As New SqlConnection
			Dim ts As Integer

			Try
				conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr
				conn.Open()
				' Only orderDomainRegistrationId is read from the argument; its IsNew and IsDirty
				' flags are left as they were.
				Dim retVal As Integer = BillingDB.Billing_OrderDomainRegistrationDelete(conn, OrderDomainRegistrationRef.orderDomainRegistrationId, ts)
				If retVal = 0 Then
					' Status is set directly rather than through SetResponse, and the Boolean True
					' records that the delete returned zero. Nothing is logged on this path.
					oResult.Status = Response.ResponseStatus.Success
					oResult.SetBoolean(True)
				End If
			Catch sqex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_OrderDomainRegistrationDelete failed with " & _
				 "the following exceptions...")
				oResult.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					   "Generic", "storedprocedurename=Billing_OrderDomainRegistrationDelete")
				For Each sqlerror As SqlError In sqex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, " & _
					 "Error Number: {1}, Message: {2}.", sqlerror.Procedure, sqlerror.Number, sqlerror.Message))
				Next
				oResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an OrderDomainRegistration: {0}", _
					sqex.StackTrace)
			Finally
				' As elsewhere, the connection is released only if it reached the Open state.
				If conn.State = ConnectionState.Open Then
					conn.Close()
					conn.Dispose()
				End If
			End Try

			Return (oResult)
		End Function 'Delete
#End Region

	End Class

End Namespace
