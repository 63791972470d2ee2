' Reads and writes registrar properties, which are name/value pairs keyed by registrar id and
' property name, through the stored-procedure wrappers in Helm4DB. Callers get the single shared
' engine from GetInstance. Each data method opens its own connection from the HelmData connection
' string and calls one procedure. It treats a return value of 0 as success and reports the outcome
' in a Helm.Response.Result, catching SqlException instead of letting it propagate. Timestamps
' travel to and from the database as tick counts and are rebuilt as UTC values. Save picks add or
' update from the object's IsNew and IsDirty flags and clears both after success, while Create
' builds an object flagged IsNew and passes it to that object's own Save.
Namespace DomainRegistration


	''' <summary>
	''' Used to perform business operations on the RegistrarProperty object.
	''' </summary>
	Public Class RegistrarPropertyEngine

		''' <summary>
		''' Holds the one engine that GetInstance hands out; it is created on the first call, and no
		''' code in this class clears it afterwards.
		''' </summary>
		Private Shared _engine As RegistrarPropertyEngine

#Region "Constants"

		''' <summary>
		''' Source name passed to every log call in this class so its entries can be told apart from
		''' other classes'.
		''' </summary>
		Private Const CLASS_NAME As String = "RegistrarPropertyEngine"

#End Region

		''' <summary>
		''' Private constructor; use GetInstance to obtain the engine.
		''' </summary>
		Private Sub New()
			' The constructor is private, so GetInstance is the only way to build the engine, and
			' this debug line appears once per created instance.
			Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

		End Sub

		''' <summary>
		''' Gets the instance of the RegistrarPropertyEngine
		''' </summary>
		Public Shared Function GetInstance() As RegistrarPropertyEngine

			' Lazy creation: the first caller constructs the engine and every later call returns
			' that same object.
			If _engine Is Nothing Then

				_engine = New RegistrarPropertyEngine
			End If

			Return _engine

		End Function

		''' <summary>
		''' Creates a new Registrar Property object and saves it through the object's Save method.
		''' </summary>
		''' <param name="RegistrarId">The ID of the Registrar this object describes</param>
		''' <param name="PropertyName">The name of the property</param>
		''' <param name="PropertyValue">The value of the Property</param>
		''' <param name="RegistrarPropertyRef">The Registrar property object.</param>
		Public Function Create(ByVal RegistrarId As Integer, ByVal PropertyName As String, ByVal PropertyValue As String, _
		  ByRef RegistrarPropertyRef As RegistrarProperty) As Helm.Response.Result

			' Both the creation and last-modified timestamps get this one value, so a freshly
			' created property reports identical dates.
			Dim Now As Date
			Dim rtnResult As Helm.Response.Result = Nothing
			Now = DateTime.UtcNow

			Try

				' Once the object is constructed, the ByRef argument already points at it, so the
				' caller gets the new object back even if Save then reports failure or throws.
				RegistrarPropertyRef = New RegistrarProperty(RegistrarId, PropertyName, PropertyValue, Now, Now)
				' In this engine's Save, IsNew is what selects the add procedure; an object not
				' flagged new takes the update branch, or is not written at all when it isn't
				' dirty.
				RegistrarPropertyRef.IsNew = True

				rtnResult = RegistrarPropertyRef.Save

				' The result from the object's Save is returned unchanged; this branch only
				' chooses which debug message to log.
				If rtnResult.Status = Helm.Response.ResponseStatus.Success Then

					Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created RegistrarProperty '{0}'.", PropertyName))

				Else

					Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create RegistrarProperty '{0}'.", PropertyName))

				End If

			Catch ex As Exception

				'No object IDs to pass along
				Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a RegistrarProperty.", ex.Message))

				'Create a new failure response
				rtnResult = New Helm.Response.Result
				' Any exception during construction or saving becomes a failure result with code 1
				' instead of propagating; the log keeps ex.Message while AdvancedErrors keeps the
				' stack trace.
				rtnResult.SetResponse(Helm.Response.ResponseStatus.Failure, _
						   1, _
						   "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", _
						   "Generic")

				rtnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a RegistrarProperty: {0}.", _
				  ex.StackTrace)

			End Try

			' Returns either the object's own Save result or the failure result built in the Catch
			' block.
			Return rtnResult

		End Function

		''' <summary>
		''' Deletes the RegistrarProperty from the database
		''' </summary>
		''' <param name="RegistrarPropertyRef">The RegistrarProperty to delete from the database</param>
		Public Function Delete(ByRef RegistrarPropertyRef As RegistrarProperty) As Helm.Response.Result

			Dim cn As New SqlClient.SqlConnection
			Dim returnValue As Integer
			Dim sqlException As SqlClient.SqlException
			Dim sqlError As SqlClient.SqlError
			Dim rtnResult As New Helm.Response.Result()

			Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a RegistrarProperty from the database.")

			' Every call opens its own connection and closes it in Finally, so no connection is
			' held between calls on the shared engine.
			cn.ConnectionString = Helm.Core.Data.HelmData.GetInstance.GetConnStr

			Try

				'Open the connection
				cn.Open()

				' The row is addressed only by property name plus registrar id, so the passed
				' object needs just those two values; its value and dates are not sent.
				Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure RegistrarPropertyDelete with parameters (@PropertyName: {0} @RegistrarId: {1}).", _
				  RegistrarPropertyRef.PropertyName, _
				  RegistrarPropertyRef.RegistrarId))

				'Execute method
				returnValue = Helm4DB.RegistrarPropertyDelete(cn, RegistrarPropertyRef.PropertyName, RegistrarPropertyRef.RegistrarId, 0)

				'Verify response
				If returnValue = 0 Then

					' Only a zero return counts as success; any other return skips SetResponse and
					' the method returns the Result as it was constructed.
					Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure RegistrarPropertyDelete executed successfully.")

					rtnResult.SetResponse(Helm.Response.ResponseStatus.Success, _
					  2, _
					  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					  "Generic", _
					  "storedprocedurename=RegistrarPropertyDelete")

				End If

			Catch ex As SqlClient.SqlException

				' Only SqlException is caught; any other exception goes up to the caller after
				' Finally has closed the connection.
				sqlException = ex

				Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure RegistrarPropertyDelete failed with the following exceptions...")

				rtnResult.SetResponse(Helm.Response.ResponseStatus.Failure, _
					3, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					"storedprocedurename=RegistrarPropertyDelete")

				' Each entry in the exception's Errors collection is logged separately, because
				' one SqlException can carry several server errors.
				For Each sqlError In sqlException.Errors
					Helm.Diagnostics.Log.Error( _
					 "SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
					 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					  sqlError.Procedure, sqlError.Number, sqlError.Message))
				Next

				' The stack trace goes into AdvancedErrors for the caller, while the per-error
				' procedure, number and message only reach the log.
				rtnResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an RegistrarProperty: {0}", sqlException.StackTrace)

			Finally

				'Clean up
				If cn.State = ConnectionState.Open Then
					' Close and Dispose run only when the connection is Open, so a connection
					' whose Open call failed skips both.
					cn.Close()
					cn.Dispose()
				End If

			End Try

			Return rtnResult


		End Function

		''' <summary>
		''' Retrieves a Registrar Property object from the database.
		''' </summary>
		''' <param name="RegistrarId">The id of the Registrar the property belongs to</param>
		''' <param name="PropertyName">The name of the property object that needs to be retrieved
		''' from the database.</param>
		''' <param name="RegistrarPropertyRef">The object to populate from the database.</param>
		Public Function GetRegistrarProperty(ByVal RegistrarId As Integer, ByVal PropertyName As String, ByRef RegistrarPropertyRef As RegistrarProperty) As Helm.Response.Result

			Dim cn As New SqlClient.SqlConnection
			' Starts as Nothing and is expected to be filled by the procedure wrapper through its
			' last argument; the Finally block checks for Nothing so a failure before that point
			' doesn't touch a null reader.
			Dim rdr As IDataReader = Nothing
			Dim returnValue As Integer
			Dim sqlException As SqlClient.SqlException
			Dim sqlError As SqlClient.SqlError
			Dim rtnResult As New Helm.Response.Result()
			Dim _creationdate As DateTime
			Dim _lastmodifieddate As DateTime
			Dim _RegistrarId As Integer
			Dim _PropertyName As String
			Dim _PropertyValue As String

			Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperty", "Attempting to retrieve Registrar Property from the database.")

			cn.ConnectionString = Helm.Core.Data.HelmData.GetInstance.GetConnStr

			Try

				'Open the connection
				cn.Open()

				Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperty", String.Format("Executing stored procedure RegistrarPropertyGet with parameters (ParameterName: {0} RegistrarId: {1} ", _
				  PropertyName, RegistrarId))

				'Execute method
				returnValue = Helm4DB.RegistrarPropertyGet(cn, PropertyName, RegistrarId, rdr)

				'Verify response
				If returnValue = 0 Then

					' Only the first row is read. If the procedure returns no row,
					' RegistrarPropertyRef is left as the caller passed it, yet the result is
					' still marked success, so callers need to check the reference as well as the
					' status.
					If rdr.Read Then

						' Each CType throws InvalidCastException if its column holds DBNull, and
						' that exception is not an SqlException, so it leaves this method
						' uncaught.
						_RegistrarId = CType(rdr("RegistrarId"), Integer)
						_PropertyName = CType(rdr("PropertyName"), String)
						_PropertyValue = CType(rdr("PropertyValue"), String)

						' Dates are stored as Int64 counts of 100-nanosecond ticks, the same scale
						' Save writes through CreationDateUTC.Ticks, and are rebuilt with
						' DateTimeKind.Utc so no time-zone shift is applied; for example, a stored
						' 10,000,000 becomes one second after DateTime.MinValue.
						_creationdate = New DateTime(CType(rdr("CreationDate"), Long), DateTimeKind.Utc)
						_lastmodifieddate = New DateTime(CType(rdr("LastModifiedDate"), Long), DateTimeKind.Utc)

						' A new object is built from the row, so the caller's previous instance is
						' replaced rather than updated in place.
						RegistrarPropertyRef = New RegistrarProperty(_RegistrarId, _PropertyName, _PropertyValue, _creationdate, _lastmodifieddate)

						' This Close covers the row-found case; the Dispose in Finally runs in
						' every case where the reader was set.
						rdr.Close()

					End If

					Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperty", "The stored procedure RegistrarPropertyGet executed successfully.")

					rtnResult.SetResponse(Helm.Response.ResponseStatus.Success, _
					  2, _
					  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					  "Generic", _
					  "storedprocedurename=RegistrarPropertyGet")

				End If

			Catch ex As SqlClient.SqlException

				sqlException = ex

				Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperty", "The stored procedure RegistrarPropertyGet failed with the following exceptions...")

				rtnResult.SetResponse(Helm.Response.ResponseStatus.Failure, _
					3, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					"storedprocedurename=RegistrarPropertyGet")

				For Each sqlError In sqlException.Errors
					Helm.Diagnostics.Log.Error( _
					 "SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperty", _
					 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					  sqlError.Procedure, sqlError.Number, sqlError.Message))
				Next

				' Unlike the other methods, this message includes the requested registrar id and
				' property name, so a failed lookup can be matched to its inputs.
				rtnResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve RegistrarProperty (RegistrarId: {0} : PropertyName {1} : {2}", _
				RegistrarId, PropertyName, sqlException.StackTrace)

			Finally

				If Not rdr Is Nothing Then rdr.Dispose()

				'Clean up
				If cn.State = ConnectionState.Open Then
					cn.Close()
					cn.Dispose()
				End If

			End Try

			Return rtnResult

		End Function

		''' <summary>
		''' Retrieves a collection of RegistrarProperties from the database.
		''' </summary>
		''' <param name="RegistrarPropertiesRef">The collection to hold the properties</param>
		Public Function GetRegistrarProperties(ByVal RegistrarId As Integer, ByRef RegistrarPropertiesRef As RegistrarPropertyCollection) As Helm.Response.Result

			Dim cn As New SqlClient.SqlConnection
			Dim rdr As IDataReader = Nothing
			Dim returnValue As Integer
			Dim sqlException As SqlClient.SqlException
			Dim sqlError As SqlClient.SqlError
			Dim rtnResult As New Helm.Response.Result()
			Dim _creationdate As DateTime
			Dim _lastmodifieddate As DateTime
			Dim _RegistrarId As Integer
			Dim _PropertyName As String
			Dim _PropertyValue As String
			Dim AccountProperty As RegistrarProperty

			Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperties", "Attempting to retrieve Properties from the database.")

			cn.ConnectionString = Helm.Core.Data.HelmData.GetInstance.GetConnStr

			Try

				'Open the connection
				cn.Open()

				Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperties", String.Format("Executing stored procedure RegistrarPropertiesGet with RegistrarId {0}.", RegistrarId))

				'Execute method
				returnValue = Helm4DB.RegistrarPropertiesGet(cn, RegistrarId, rdr)

				'Verify response
				If returnValue = 0 Then

					' Each row becomes a RegistrarProperty appended to RegistrarPropertiesRef. The
					' collection must already exist because Add is called on it, and items already
					' in it are kept because nothing clears it first. An empty result set adds
					' nothing and still reports success.
					Do While rdr.Read

						_RegistrarId = CType(rdr("RegistrarId"), Integer)
						_PropertyName = CType(rdr("PropertyName"), String)
						_PropertyValue = CType(rdr("PropertyValue"), String)
						' Same tick-to-UTC conversion as in GetRegistrarProperty, so both readers
						' produce matching dates for the same row.
						_creationdate = New DateTime(CType(rdr("CreationDate"), Long), DateTimeKind.Utc)
						_lastmodifieddate = New DateTime(CType(rdr("LastModifiedDate"), Long), DateTimeKind.Utc)

						AccountProperty = New RegistrarProperty(_RegistrarId, _PropertyName, _PropertyValue, _creationdate, _lastmodifieddate)

						RegistrarPropertiesRef.Add(AccountProperty)

					Loop

					' The reader is closed once the loop has consumed every row, and Finally
					' disposes it whether or not this line is reached.
					rdr.Close()

					Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperties", "The stored procedure RegistrarPropertiesGet executed successfully.")

					rtnResult.SetResponse(Helm.Response.ResponseStatus.Success, _
					  2, _
					  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					  "Generic", _
					  "storedprocedurename=RegistrarPropertiesGet")

				End If

			Catch ex As SqlClient.SqlException

				sqlException = ex

				Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperties", "The stored procedure RegistrarPropertiesGet failed with the following exceptions...")

				rtnResult.SetResponse(Helm.Response.ResponseStatus.Failure, _
					3, _
					"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
					"Generic", _
					"storedprocedurename=RegistrarPropertiesGet")

				For Each sqlError In sqlException.Errors
					Helm.Diagnostics.Log.Error( _
					 "SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetRegistrarProperties", _
					 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
					  sqlError.Procedure, sqlError.Number, sqlError.Message))
				Next

				rtnResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve RegistrarProperties: {0}", _
				 sqlException.StackTrace)

			Finally


				If Not rdr Is Nothing Then rdr.Dispose()

				'Clean up
				If cn.State = ConnectionState.Open Then
					cn.Close()
					cn.Dispose()
				End If

			End Try

			Return rtnResult

		End Function

		''' <summary>
		''' Saves the data for the RegistrarProperty class to the database.
		''' </summary>
		''' <param name="RegistrarPropertyRef">The RegistrarProperty to save to the database</param>
		Public Function Save(ByRef RegistrarPropertyRef As RegistrarProperty) As Helm.Response.Result

			Dim cn As New SqlClient.SqlConnection
			Dim sb As New System.Text.StringBuilder
			Dim returnValue As Integer
			Dim outputValue As Integer
			Dim newRegistrarPropertyId As Integer
			Dim sqlException As SqlClient.SqlException
			Dim sqlError As SqlClient.SqlError
			Dim rtnResult As New Helm.Response.Result()

			Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save RegistrarProperty data to the database.")

			' IsNew selects RegistrarPropertyAdd. Otherwise only a dirty object is written,
			' through RegistrarPropertyUpdate. A clean existing object makes no database call and
			' gets back the Result as constructed.
			If RegistrarPropertyRef.IsNew Then

				cn.ConnectionString = Helm.Core.Data.HelmData.GetInstance.GetConnStr

				Try

					'Set the parameters string
					sb.AppendFormat("(@RegistrarId: {0}, @PropertyName {1} @PropertyValue {2} ", RegistrarPropertyRef.RegistrarId, RegistrarPropertyRef.PropertyName, RegistrarPropertyRef.PropertyValue)
					' This text is built only for the debug log; the procedure receives the values
					' as arguments. The creation date is logged and sent as ticks, matching how
					' the readers rebuild it.
					sb.AppendFormat("CreationDate: {0})", RegistrarPropertyRef.CreationDateUTC.Ticks)

					'Open the connection
					cn.Open()

					Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure RegistrarPropertyUpdate with parameters {0}.", sb.ToString))

					'Execute method
					returnValue = Helm4DB.RegistrarPropertyAdd(cn, RegistrarPropertyRef.PropertyName, RegistrarPropertyRef.RegistrarId, RegistrarPropertyRef.PropertyValue, RegistrarPropertyRef.CreationDateUTC.Ticks, outputValue)

					'Verify response
					If returnValue = 0 Then

						' Both flags are cleared only after a zero return, so a second Save on the
						' same object does nothing until it is marked dirty again; after a failure
						' the flags stay set, and a retry takes the same branch.
						Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure RegistrarPropertyAdd executed successfully.")

						rtnResult.SetResponse(Helm.Response.ResponseStatus.Success, _
						 2, _
						 "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
						 "Generic", _
						 "storedprocedurename=RegistrarPropertyAdd")

						rtnResult.SetInteger(newRegistrarPropertyId)

						'Set the IsNew property to false since we have now saved it to the database.
						RegistrarPropertyRef.IsNew = False

						'Set the Is Dirty bit to false since we have now saved it to the database.
						RegistrarPropertyRef.IsDirty = False

					End If

				Catch ex As SqlClient.SqlException

					sqlException = ex

					Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure RegistrarPropertyAdd failed with the following exceptions...")

					rtnResult.SetResponse(Helm.Response.ResponseStatus.Failure, _
						3, _
						"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
						"Generic", _
						"storedprocedurename=RegistrarPropertyAdd")

					For Each sqlError In sqlException.Errors
						Helm.Diagnostics.Log.Error( _
						 "SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
						 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
						  sqlError.Procedure, sqlError.Number, sqlError.Message))
					Next

					rtnResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an RegistrarProperty: {0}", sqlException.StackTrace)

				Finally

					'Clean up
					If cn.State = ConnectionState.Open Then
						cn.Close()
						cn.Dispose()
					End If

				End Try

			Else

				'Check to see if the dirty bit is enabled
				If RegistrarPropertyRef.IsDirty Then

					cn.ConnectionString = Helm.Core.Data.HelmData.GetInstance.GetConnStr

					Try

						'Open the connection
						cn.Open()

						' The update sends LastModifiedDateUTC.Ticks exactly as the object holds
						' it; this method does not refresh that timestamp, so the stored modified
						' time is whatever the object carried when Save was called.
						Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure RegistrarPropertyUpdate with parameters {0}.", sb.ToString))

						'Set the parameters string
						sb.AppendFormat("@RegistrarId: {0}, @PropertyName {1}, @PropertyValue {2} ", RegistrarPropertyRef.RegistrarId, RegistrarPropertyRef.PropertyName, RegistrarPropertyRef.PropertyValue)
						returnValue = Helm4DB.RegistrarPropertyUpdate(cn, RegistrarPropertyRef.PropertyName, RegistrarPropertyRef.RegistrarId, RegistrarPropertyRef.PropertyValue, RegistrarPropertyRef.LastModifiedDateUTC.Ticks, 0)

						'Verify response
						If returnValue = 0 Then

							' Clears the flags as in the add branch; IsNew is already False on
							' this path, so only the IsDirty change matters.
							Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure RegistrarPropertyUpdate executed successfully.")

							rtnResult.SetResponse(Helm.Response.ResponseStatus.Success, _
							  2, _
							  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
							  "Generic", _
							  "storedprocedurename=RegistrarPropertyUpdate")

							'Set the IsNew property to false since we have now saved it to the database.
							RegistrarPropertyRef.IsNew = False

							'Set the Is Dirty bit to false since we have now saved it to the database.
							RegistrarPropertyRef.IsDirty = False

						End If

					Catch ex As SqlClient.SqlException

						sqlException = ex

						Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure RegistrarPropertyUpdate failed with the following exceptions...")

						rtnResult.SetResponse(Helm.Response.ResponseStatus.Failure, _
							3, _
							"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
							"Generic", _
							"storedprocedurename=RegistrarPropertyUpdate")

						For Each sqlError In sqlException.Errors
							Helm.Diagnostics.Log.Error( _
							 "SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
							 String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
							  sqlError.Procedure, sqlError.Number, sqlError.Message))
						Next

						rtnResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an RegistrarProperty: {0}", sqlException.StackTrace)

					Finally

						'Clean up
						If cn.State = ConnectionState.Open Then
							cn.Close()
							cn.Dispose()
						End If

					End Try

				End If

			End If

			' rtnResult is either set by the branch that ran or untouched when the object was
			' neither new nor dirty.
			Return rtnResult

		End Function

	End Class

End Namespace
