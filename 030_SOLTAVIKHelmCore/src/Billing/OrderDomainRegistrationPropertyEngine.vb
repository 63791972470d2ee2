' Reads, inserts, updates and deletes name/value properties that belong to an order domain
' registration. Each database method opens its own SqlConnection from the billing connection
' string, runs one BillingDB stored-procedure wrapper, and returns a Result while handing data
' back through a ByRef argument. Callers reach the single shared engine through GetInstance.
' Create builds a property object, flags it IsNew and asks the object to save itself, while Save
' here picks insert or update from the object's IsNew and IsDirty flags. Dates move to and from
' the database as UTC tick counts.
Imports System.Data.SqlClient

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

	Public Class OrderDomainRegistrationPropertyEngine
		
		''' <summary>
		''' Cached single instance, created on the first GetInstance call and kept from then on,
		''' since nothing in this class resets it.
		''' </summary>
		Private Shared _engine As OrderDomainRegistrationPropertyEngine
		Private Const CLASS_NAME As String = "OrderDomainRegistrationPropertyEngine"
		
		'
		' DO NOT ALLOW PUBLIC CONSTRUCTOR
		'
		' Use GetInstance() to obtain a reference to
		' an instance of this class.
		'
		Private Sub New()
			
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
			
		End Sub
		
		''' <summary>
		''' The first call constructs the instance, which logs the creation message once, and every
		''' later call returns that same object.
		''' </summary>
		Public Shared Function GetInstance() As OrderDomainRegistrationPropertyEngine
			If _engine Is Nothing Then
				_engine = New OrderDomainRegistrationPropertyEngine()
			End If
			Return _engine
		End Function
		
		Public Function Create(ByVal OrderDomainRegistrationId as Integer, ByVal PropertyName As String, ByVal PropertyValue As String, ByRef OrderDomainRegistrationPropertyRef As OrderDomainRegistrationProperty) As Result
			
			Dim response As Result = Nothing
			' The time is read once and passed as both the creation and last-modified dates, so a
			' new property starts with the two equal.
			Dim dateCreated As Date = Date.UtcNow
			
			Try
				' The ByRef argument is assigned before saving, so the caller receives the new
				' object even when the save reports failure or throws.
				OrderDomainRegistrationPropertyRef = New OrderDomainRegistrationProperty(OrderDomainRegistrationId, PropertyName, PropertyValue, dateCreated, dateCreated)
				OrderDomainRegistrationPropertyRef.IsNew = True
				' Persistence goes through the object's own Save, and the Result it returns is
				' passed back unchanged; this method only adds a debug line on success or failure.
				response = OrderDomainRegistrationPropertyRef.Save
				If response.Status = ResponseStatus.Success Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Successfully created OrderDomainRegistrationProperty '" & PropertyName & "'.")
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Failed to create OrderDomainRegistrationProperty '" & PropertyName & "'.")
				End If
			Catch ex As Exception
				' This method catches every exception type, while the other methods here catch
				' only SqlException. The result becomes an Error with code 1, and the stack trace
				' goes into AdvancedErrors.
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "The exception " & ex.Message & " occurred while attempting to create a OrderDomainRegistrationProperty.")
				'
				' Set internal server error response
				'
				response = New Result()
				response.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
				response.AdvancedErrors = "The following exception occurred while attempting to create a OrderDomainRegistrationProperty: " & ex.StackTrace & "."
			End Try
			
			Return (response)
			
		End Function
		
		
		''' <summary>
		''' Deletes the row identified by the registration id and property name taken from the
		''' passed object, and leaves the object itself unchanged. A non-zero status from the
		''' wrapper leaves the response as the fresh Result with no status set. Exceptions other
		''' than SqlException are not caught here, though Finally still closes the connection.
		''' </summary>
		Public Function Delete(ByRef OrderDomainRegistrationPropertyRef as OrderDomainRegistrationProperty) As Result
			
			Dim response As New Result()
			Dim cnn As New SqlConnection()
			Dim returnValue as Integer
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a OrderDomainRegistrationProperty from the database.")
			
			' The connection string is fetched before Try, so a failure there leaves the method
			' without a Result.
			cnn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance().GetConnStr()
			Try
				'
				' Get connection to the database
				'
				cnn.Open()
				
				'
				' Execute command
				'
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Executing stored procedure Billing_OrderDomainRegistrationPropertyDelete with parameters (@PropertyName: " & OrderDomainRegistrationPropertyRef.PropertyName & " @OrderDomainRegistrationId: " & OrderDomainRegistrationPropertyRef.OrderDomainRegistrationId & ").")
				Dim status As Integer = BillingDB.Billing_OrderDomainRegistrationPropertyDelete(cnn, OrderDomainRegistrationPropertyRef.OrderDomainRegistrationId, OrderDomainRegistrationPropertyRef.PropertyName, returnValue)
				' Only status 0 produces Success with code 2. Every stored-procedure success path
				' in this file uses that code and GUID pair, and every SqlException path uses code
				' 3 with the same GUID.
				If status = 0 Then ' SUCCESS
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_OrderDomainRegistrationPropertyDelete executed successfully.")
					response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertyDelete")
				End If
				
			Catch ex As System.Data.SqlClient.SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_OrderDomainRegistrationPropertyDelete failed with the following exceptions...")
				response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertyDelete")
				'
				' Update exceptions array
				'
				For Each er As System.Data.SqlClient.SqlError In ex.Errors
					' One SqlException can carry several errors, so each is logged separately with
					' its procedure, number and message.
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Procedure: " + er.Procedure + ", Error Number: " + er.Number.ToString + ", Message: " + er.Message + ".")
				Next
				response.AdvancedErrors = "An exception occurred while attempting to delete an OrderDomainRegistrationProperty: " & ex.StackTrace

			Finally
				' Close and Dispose run only when the connection reached Open; if Open itself
				' threw, neither is called.
				If cnn.State = ConnectionState.Open Then
					cnn.Close()
					cnn.Dispose()
				End If
			End Try
			
			Return (response)
			
		End Function
		
		
		''' <summary>
		''' Looks up one property by registration id and name. When no row comes back, the ByRef
		''' argument keeps whatever the caller passed in, yet the result is still Success. Callers
		''' therefore have to test the reference, not the status, to learn whether the property
		''' exists.
		''' </summary>
		Public Function GetOrderDomainRegistrationProperty(ByVal OrderDomainRegistrationId as Integer, ByVal PropertyName As String, ByRef OrderDomainRegistrationPropertyRef As OrderDomainRegistrationProperty) As Result
			
			Dim response As New Result()
			Dim cnn As New SqlConnection()
			Dim dataReader As System.Data.IDataReader = Nothing
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperty", "Attempting to retrieve OrderDomainRegistration Property from the database.")
			cnn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance().GetConnStr()
			Try
				'
				' Get connection to the database
				'
				cnn.Open()
				
				'
				' Execute command
				'
				Log.Debug ("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperty", "Executing stored procedure Billing_OrderDomainRegistrationPropertyGet with parameters (ParameterName: " & PropertyName & " OrderDomainRegistrationId: " & OrderDomainRegistrationId & " ")
				Dim status As Integer = BillingDB.Billing_OrderDomainRegistrationPropertyGet(cnn, OrderDomainRegistrationId, PropertyName, dataReader)

				If status = 0 Then ' SUCCESS
					' Only the first row is read, and any further rows are ignored.
					If dataReader.Read() Then
						' CInt and CStr throw InvalidCastException if a column holds DBNull. That
						' exception is not a SqlException, so it leaves the method once Finally
						' has cleaned up.
						Dim oOrderDomainRegistrationId As Integer = CInt(dataReader("OrderDomainRegistrationId"))
						Dim oPropertyName As String = CStr(dataReader("PropertyName"))
						Dim oPropertyValue As String = CStr(dataReader("PropertyValue"))
						' Dates are stored as Int64 tick counts and rebuilt as UTC values. For
						' example, 864000000000 ticks is one day, which gives midnight on 2
						' January of year 1, UTC.
						Dim oCreationDate As New date(CLng(dataReader("CreationDate")), DateTimeKind.Utc)
						Dim oLastModifiedDate As New date(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc)
						OrderDomainRegistrationPropertyRef = New OrderDomainRegistrationProperty(oOrderDomainRegistrationId, oPropertyName, oPropertyValue, oCreationDate, oLastModifiedDate)
						' The reader is closed here only when a row was found; when Read returns
						' False it stays open until Dispose in Finally.
						dataReader.Close()
					End If
					
					Log.Debug ("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperty", "The stored procedure Billing_OrderDomainRegistrationPropertyGet executed successfully.")
					response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertyGet")
				End If
				
			Catch ex As System.Data.SqlClient.SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperty", "The stored procedure Billing_OrderDomainRegistrationPropertyGet failed with the following exceptions...")
				response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertyGet")
				
				'
				' Update exceptions array
				'
				For Each er As System.Data.SqlClient.SqlError In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperty", "Procedure: " + er.Procedure + ", Error Number: " + er.Number.ToString + ", Message: " + er.Message + ".")
				Next
				response.AdvancedErrors = "An exception occurred while attempting to retrieve OrderDomainRegistrationProperty (OrderDomainRegistrationId: " & OrderDomainRegistrationId & " : PropertyName " & PropertyName & " : " & ex.StackTrace
			Finally
				' Dispose covers the reader on every path, including a SqlException raised partway
				' through reading.
				If Not dataReader Is Nothing Then
					dataReader.Dispose()
				End If
				
				If cnn.State = ConnectionState.Open Then
					cnn.Close()
					cnn.Dispose()
				End If
			End Try
			
			Return (response)
			
		End Function
		
		
		''' <summary>
		''' Loads every property of one registration into a new collection tagged with that id. The
		''' collection is created before any database work, so after a SqlException the caller still
		''' gets an empty or partly filled collection rather than Nothing. Zero rows yields an empty
		''' collection together with Success.
		''' </summary>
		Public Function GetOrderDomainRegistrationProperties(ByVal OrderDomainRegistrationId As Integer, ByRef OrderDomainRegistrationPropertiesRef As OrderDomainRegistrationPropertyCollection) As Result
			
			Dim response As New Result()
			Dim cnn As New SqlConnection()
			Dim dataReader As System.Data.IDataReader = Nothing
			OrderDomainRegistrationPropertiesRef = New OrderDomainRegistrationPropertyCollection(OrderDomainRegistrationId)
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperties", "Attempting to retrieve Properties from the database.")
			
			cnn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance().GetConnStr()
			Try
				'
				' Get connection to the database
				'
				cnn.Open()
				
				'
				' Execute command
				'
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperties", "Executing stored procedure Billing_OrderDomainRegistrationPropertiesGet with OrderDomainRegistrationId " & OrderDomainRegistrationId & ".")
				Dim status As Integer = BillingDB.Billing_OrderDomainRegistrationPropertiesGet(cnn, OrderDomainRegistrationId, dataReader)
				
				If status = 0 Then ' SUCCESS
					' Each row becomes one property object, converted the same way as in
					' GetOrderDomainRegistrationProperty, and is added in the order the reader
					' returns it.
					While dataReader.Read()
						Dim oOrderDomainRegistrationId As Integer = CInt(dataReader("OrderDomainRegistrationId"))
						Dim oPropertyName As String = CStr(dataReader("PropertyName"))
						Dim oPropertyValue As String = CStr(dataReader("PropertyValue"))
						Dim oCreationDate As New date(CLng(dataReader("CreationDate")), DateTimeKind.Utc)
						Dim oLastModifiedDate As New date(CLng(dataReader("LastModifiedDate")), DateTimeKind.Utc)
						Dim registrationProperty As New OrderDomainRegistrationProperty(oOrderDomainRegistrationId, oPropertyName, oPropertyValue, oCreationDate, oLastModifiedDate)
						OrderDomainRegistrationPropertiesRef.Add(registrationProperty)
					End While
					dataReader.Close()
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperties", "The stored procedure Billing_OrderDomainRegistrationPropertiesGet executed successfully.")
					response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertiesGet")
				End If
				
			Catch ex As System.Data.SqlClient.SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperties", "The stored procedure Billing_OrderDomainRegistrationPropertiesGet failed with the following exceptions...")
				response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertiesGet")
				
				'
				' Update exceptions array
				'
				For Each er As System.Data.SqlClient.SqlError In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrderDomainRegistrationProperties", "Procedure: " + er.Procedure + ", Error Number: " + er.Number.ToString + ", Message: " + er.Message + ".")
				Next
				response.AdvancedErrors = "An exception occurred while attempting to retrieve OrderDomainRegistrationProperties: " & ex.StackTrace
				
			Finally
				If Not dataReader Is Nothing Then
					dataReader.Dispose()
				End If
				
				If cnn.State = ConnectionState.Open Then
					cnn.Close()
					cnn.Dispose()
				End If
			End Try
			
			Return (response)
			
		End Function
		
		
		''' <summary>
		''' Picks the stored procedure from the object's flags: IsNew inserts, and otherwise an
		''' update runs only when IsDirty is set. An already saved, unchanged object makes no
		''' database call and gets back a fresh Result with no status set. Both flags are cleared
		''' only when the wrapper returns 0, so a failed save leaves the object marked for another
		''' attempt.
		''' </summary>
		Public Function Save(ByRef OrderDomainRegistrationPropertyRef As OrderDomainRegistrationProperty) As Result
			
			Dim response As New Result()
			Dim cnn As New SqlConnection()
			Dim id As Integer
			Dim returnValue as Integer
			Dim stringBuilder As New Text.StringBuilder
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save OrderDomainRegistrationProperty data to the database.")
			
			If OrderDomainRegistrationPropertyRef.IsNew Then
				'
				' Insert OrderDomainRegistrationProperty into database
				'
				cnn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance().GetConnStr()
				Try
					' This parameter text is built only for the debug log; the values sent to the
					' database come straight from the object in the call below.
					stringBuilder.AppendFormat("(@OrderDomainRegistrationId: {0}, @PropertyName {1} @PropertyValue {2} ", OrderDomainRegistrationPropertyRef.OrderDomainRegistrationId, OrderDomainRegistrationPropertyRef.PropertyName, OrderDomainRegistrationPropertyRef.PropertyValue)
					stringBuilder.AppendFormat("CreationDate: {0})", OrderDomainRegistrationPropertyRef.CreationDateUTC.Ticks)
					
					'
					' Get connection to the database
					'
					cnn.Open()
					
					'
					' Execute command
					'
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Executing stored procedure Billing_OrderDomainRegistrationPropertyUpdate with parameters " & stringBuilder.ToString & ".")
					' The insert passes CreationDateUTC as ticks and no separate last-modified
					' value.
					Dim status As Integer = BillingDB.Billing_OrderDomainRegistrationPropertyAdd(cnn, OrderDomainRegistrationPropertyRef.OrderDomainRegistrationId, OrderDomainRegistrationPropertyRef.PropertyName, OrderDomainRegistrationPropertyRef.PropertyValue, OrderDomainRegistrationPropertyRef.CreationDateUTC.Ticks, returnValue)
					If status = 0 Then ' SUCCESS
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderDomainRegistrationPropertyAdd executed successfully.")
						response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertyAdd")
						response.SetInteger(id)
						' Clearing IsNew makes the next Save on this object take the update
						' branch.
						OrderDomainRegistrationPropertyRef.IsNew = False
						OrderDomainRegistrationPropertyRef.IsDirty = False
					End If
					
				Catch ex As System.Data.SqlClient.SqlException
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderDomainRegistrationPropertyAdd failed with the following exceptions...")
					response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertyAdd")
					'
					' Update exceptions array
					'
					For Each er As System.Data.SqlClient.SqlError In ex.Errors
						Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Procedure: " + er.Procedure + ", Error Number: " + er.Number.ToString + ", Message: " + er.Message + ".")
					Next
					response.AdvancedErrors = "An exception occurred while attempting to add an OrderDomainRegistrationProperty: " & ex.StackTrace
				Finally
					If cnn.State = ConnectionState.Open Then
						cnn.Close()
						cnn.Dispose()
					End If
				End Try
			Else ' Update OrderDomainRegistrationProperty
				
				If OrderDomainRegistrationPropertyRef.IsDirty Then
					'
					' Update OrderDomainRegistrationProperty in database
					' 
					cnn.ConnectionString = SOLTAVIK.Helm.Core.Billing.Data.BillingData.GetInstance().GetConnStr()
					Try
						'
						' Get connection to the database
						'
						cnn.Open()
						
						'
						' Execute command
						'
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Executing stored procedure Billing_OrderDomainRegistrationPropertyUpdate with parameters " & stringBuilder.ToString & ".")
						stringBuilder.AppendFormat("@OrderDomainRegistrationId: {0}, @PropertyName {1}, @PropertyValue {2} ", OrderDomainRegistrationPropertyRef.OrderDomainRegistrationId, OrderDomainRegistrationPropertyRef.PropertyName, OrderDomainRegistrationPropertyRef.PropertyValue)
						' The row is located by OriginalPropertyName while PropertyName carries
						' the new value, so a property can be renamed as well as given a new
						' value. LastModifiedDateUTC is sent as ticks and is not changed by this
						' method.
						Dim status As Integer = BillingDB.Billing_OrderDomainRegistrationPropertyUpdate(cnn, OrderDomainRegistrationPropertyRef.OrderDomainRegistrationId, OrderDomainRegistrationPropertyRef.OriginalPropertyName, OrderDomainRegistrationPropertyRef.PropertyName, OrderDomainRegistrationPropertyRef.PropertyValue, OrderDomainRegistrationPropertyRef.LastModifiedDateUTC.Ticks, returnValue)
						
						If status = 0 Then ' SUCCESS
							Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderDomainRegistrationPropertyUpdate executed successfully.")
							response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertyUpdate")
							OrderDomainRegistrationPropertyRef.IsNew = False
							OrderDomainRegistrationPropertyRef.IsDirty = False
						End If
						
					Catch ex As System.Data.SqlClient.SqlException
						Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderDomainRegistrationPropertyUpdate failed with the following exceptions...")
						response.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDomainRegistrationPropertyUpdate")
						'
						' Update exceptions array
						'
						For Each er As System.Data.SqlClient.SqlError In ex.Errors
							Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Procedure: " + er.Procedure + ", Error Number: " + er.Number.ToString + ", Message: " + er.Message + ".")
						Next
						response.AdvancedErrors = "An exception occurred while attempting to update an OrderDomainRegistrationProperty: " & ex.StackTrace
					Finally
						If cnn.State = ConnectionState.Open Then
							cnn.Close()
							cnn.Dispose()
						End If
					End Try
				End If
			End If
			
			Return (response)
			
		End Function
		
	End Class
	
End Namespace
