' Reads and writes the links between tax rules and country codes through one shared instance
' returned by GetInstance. Each query, save and delete method opens its own SqlConnection from the
' billing connection string and calls one stored procedure through BillingDB. It either maps
' reader rows into TaxRuleCountry objects or passes object fields as parameters, then closes the
' connection in a Finally block. Outcomes come back as a Result whose status and message codes the
' caller inspects, while loaded or created objects travel back through ByRef arguments. Timestamps
' are stored as Int64 tick counts and rebuilt as UTC DateTime values on read.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text

Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Data.SqlClient

Namespace Billing

''' <summary>
''' The constructor is private, so GetInstance is the only way to obtain an instance. The class
''' keeps no per-call state; each method works only on its own locals and arguments.
''' </summary>
Friend NotInheritable Class TaxRuleCountryEngine

	''' <summary>
	''' Created lazily on the first GetInstance call and returned unchanged on every later call.
	''' </summary>
	Private Shared _engine As TaxRuleCountryEngine
	Private Const ClassName As String = "TaxRuleCountryEngine"

	Private Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub

	Friend Shared Function GetInstance() As TaxRuleCountryEngine
		If _engine Is Nothing Then
			_engine = New TaxRuleCountryEngine
		End If

		Return _engine
	End Function

	''' <summary>
	''' Builds a TaxRuleCountry with Id -1 and with creation and last-modified times both set to the
	''' same UtcNow value. It assigns that object to TaxRuleCountryRef before saving and returns
	''' whatever the object's own Save reports. Because the reference is assigned first, the caller
	''' receives the object even when saving fails.
	''' </summary>
	Friend Function Create(TaxRuleId As Int32, CountryCode As String, ByRef TaxRuleCountryRef As TaxRuleCountry) As Result

		Dim rResult As Result = Nothing
		Dim dtNow As DateTime = DateTime.UtcNow

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Tax Rule.")

		Try
			TaxRuleCountryRef = New TaxRuleCountry(-1, TaxRuleId, CountryCode, dtNow, dtNow)

			rResult = TaxRuleCountryRef.Save()
			If rResult.Status = ResponseStatus.Success Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Tax Rule Id {0} for Account Id {1}.", TaxRuleCountryRef.TaxRuleCountryId, TaxRuleId))
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Tax Rule for Account Id {0}.", TaxRuleId))
			End If

		Catch ex As Exception
			' Unlike the other methods, this catch takes any exception type, so a failure inside
			' the object's Save surfaces as a Failure result with message 1 instead of
			' propagating.
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Tax Rule.", ex.Message))

			rResult = New Result()
			rResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			' Only the stack trace goes into AdvancedErrors; the exception message is written to
			' the error log just above.
			rResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Tax Rule: {0}.", ex.StackTrace)
		End Try

		Return rResult
	End Function

	''' <summary>
	''' Loads one row by id. When the procedure returns 0 and yields a row, TaxRuleCountryRef is
	''' replaced with a new object built from it. When no row comes back, the reference is left as
	''' the caller passed it, yet the result is still Success. A nonzero return code leaves the
	''' Result as constructed, with no response set here.
	''' </summary>
	Friend Function GetTaxRuleCountry(TaxRuleCountryId As Int32, ByRef TaxRuleCountryRef As TaxRuleCountry) As Result

		Dim rResult As New Result()
		Dim rDbConn As New SqlConnection()
		' The code relies on the BillingDB call to set this reader. It stays Nothing if Open or
		' the call throws first, which is why the Finally block checks it before disposing.
		Dim rDataReader As System.Data.IDataReader = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountry", "Attempting to retrieve a Tax Rule from the database.")
		' The connection string is set before the Try, so a failure while obtaining it reaches the
		' caller as an exception rather than as a Failure result.
		rDbConn.ConnectionString = BillingData.GetInstance.GetConnStr

		Try
			Dim rc As Int32

			rDbConn.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountry", String.Format("Executing stored procedure Billing_TaxRuleCountryGet with parameters (@TaxRuleCountryId: {0}).", TaxRuleCountryId))
			rc = BillingDB.Billing_TaxRuleCountryGet(rDbConn, TaxRuleCountryId, rDataReader)

			If rc = 0 Then
				If rDataReader.Read Then
					' Columns are read by name. The two date columns hold tick counts: a stored
					' 864000000000 (86,400 seconds times 10,000,000 ticks per second) becomes one
					' day after DateTime.MinValue, marked as UTC. A DBNull in any column makes the
					' conversion throw InvalidCastException, which this method does not catch.
					TaxRuleCountryRef = New TaxRuleCountry((CInt(rDataReader("TaxRuleCountryId"))),
							  (CInt(rDataReader("TaxRuleId"))),
							   CStr(rDataReader("CountryCode")),
							   New DateTime(CLng(rDataReader("CreationDate")), DateTimeKind.Utc),
							   New DateTime(CLng(rDataReader("LastModifiedDate")), DateTimeKind.Utc))

				End If

				' Closing happens only on the zero-return path; on every other path the Dispose in
				' the Finally block releases the reader.
				rDataReader.Close()

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountry", "The stored procedure Billing_TaxRuleCountryGet executed successfully.")
				rResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountryGet")
			End If
		Catch ex As SqlException
			' Only SqlException is handled here. Each SqlError in the exception is logged
			' separately, so a batch with several errors keeps every procedure name, number and
			' message.
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountry", "The stored procedure Billing_TaxRuleCountryGet failed with the following exceptions...")

			rResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountryGet")

			For Each sqle As SqlError In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountry", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
			Next

			rResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rule Id {0}): {1}", TaxRuleCountryId, ex.StackTrace)
		Finally
			' Runs on success and failure alike. The reader is disposed before the connection is
			' touched, and Close plus Dispose run only when the connection reports Open.
			If rDataReader IsNot Nothing Then
				rDataReader.Dispose()
			End If

			If rDbConn.State = ConnectionState.Open Then
				rDbConn.Close()
				rDbConn.Dispose()
			End If
		End Try

		Return rResult
	End Function

	''' <summary>
	''' Loads every country row for one tax rule. Rows are appended to the collection passed in,
	''' which is created only when the caller passes Nothing. Reusing a populated collection across
	''' calls therefore accumulates rows, including repeats of the same row. Zero rows still gives
	''' Success, with an empty new collection or the caller's collection unchanged.
	''' </summary>
	Friend Function GetTaxRuleCountrys(TaxRuleId As Int32, ByRef TaxRuleCountrysRef As TaxRuleCountryCollection) As Result

		Dim rResult As New Result
		Dim rDbConn As New SqlConnection
		Dim rDataReader As System.Data.IDataReader = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", "Attempting to retrieve Tax Rules from the database.")
		rDbConn.ConnectionString = BillingData.GetInstance.GetConnStr

		Try
			Dim iRc As Int32
			Dim rTaxRuleCountry As TaxRuleCountry = Nothing

			If TaxRuleCountrysRef Is Nothing Then
				TaxRuleCountrysRef = New TaxRuleCountryCollection
			End If

			rDbConn.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", String.Format("Executing stored procedure Billing_TaxRuleCountrysGet with parameters (@TaxRuleId: {0}).", TaxRuleId))
			iRc = BillingDB.Billing_TaxRuleCountrysGet(rDbConn, TaxRuleId, rDataReader)

			If iRc = 0 Then
				' Each row gets its own new TaxRuleCountry, using the same column names and
				' tick-to-UTC mapping as GetTaxRuleCountry.
				Do While rDataReader.Read
					rTaxRuleCountry = New TaxRuleCountry(CInt(rDataReader("TaxRuleCountryId")),
						CInt(rDataReader("TaxRuleId")),
						CStr(rDataReader("CountryCode")),
						New DateTime(CLng(rDataReader("CreationDate")), DateTimeKind.Utc),
						New DateTime(CLng(rDataReader("LastModifiedDate")), DateTimeKind.Utc))

					TaxRuleCountrysRef.Add(rTaxRuleCountry)
				Loop

				rDataReader.Close()

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", "The stored procedure Billing_TaxRuleCountrysGet executed successfully.")
				rResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountrysGet")
			End If
		Catch ex As SqlException
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", "The stored procedure Billing_TaxRuleCountrysGet failed with the following exceptions...")

			rResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountrysGet")

			For Each sqle As SqlError In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
			Next

			rResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rules for Account Id {0}): {1}", TaxRuleId, ex.StackTrace)
		Finally
			If rDataReader IsNot Nothing Then
				rDataReader.Dispose()
			End If

			If rDbConn.State = ConnectionState.Open Then
				rDbConn.Close()
				rDbConn.Dispose()
			End If
		End Try

		Return rResult
	End Function

	''' <summary>
	''' Follows the same flow as GetTaxRuleCountrys, but the rows come from
	''' Billing_TaxRuleUnavailableCountrysGet, which takes the account id as well as the tax rule
	''' id. Which countries count as unavailable is decided inside that procedure, not here.
	''' </summary>
	Friend Function GetUnavailableTaxRuleCountrys(AccountId As Int32, TaxRuleId As Int32, ByRef TaxRuleCountrysRef As TaxRuleCountryCollection) As Result

		Dim rResult As New Result
		Dim rDbConn As New SqlConnection
		Dim rDataReader As System.Data.IDataReader = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", "Attempting to retrieve Tax Rules from the database.")
		rDbConn.ConnectionString = BillingData.GetInstance.GetConnStr

		Try
			Dim iRc As Int32
			Dim rTaxRuleCountry As TaxRuleCountry = Nothing

			If TaxRuleCountrysRef Is Nothing Then
				TaxRuleCountrysRef = New TaxRuleCountryCollection
			End If

			rDbConn.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", String.Format("Executing stored procedure Billing_TaxRuleCountrysGet with parameters (@TaxRuleId: {0}).", TaxRuleId))
			iRc = BillingDB.Billing_TaxRuleUnavailableCountrysGet(rDbConn, AccountId, TaxRuleId, rDataReader)

			If iRc = 0 Then
				' As in GetTaxRuleCountrys, rows are appended to whatever collection the caller
				' passed, so a collection already filled by another query ends up holding both
				' sets.
				Do While rDataReader.Read
					rTaxRuleCountry = New TaxRuleCountry(CInt(rDataReader("TaxRuleCountryId")),
						CInt(rDataReader("TaxRuleId")),
						CStr(rDataReader("CountryCode")),
						New DateTime(CLng(rDataReader("CreationDate")), DateTimeKind.Utc),
						New DateTime(CLng(rDataReader("LastModifiedDate")), DateTimeKind.Utc))

					TaxRuleCountrysRef.Add(rTaxRuleCountry)
				Loop

				rDataReader.Close()

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", "The stored procedure Billing_TaxRuleCountrysGet executed successfully.")
				rResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountrysGet")
			End If
		Catch ex As SqlException
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", "The stored procedure Billing_TaxRuleCountrysGet failed with the following exceptions...")

			rResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountrysGet")

			For Each sqle As SqlError In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleCountrys", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
			Next

			rResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rules for Account Id {0}): {1}", TaxRuleId, ex.StackTrace)
		Finally
			If rDataReader IsNot Nothing Then
				rDataReader.Dispose()
			End If

			If rDbConn.State = ConnectionState.Open Then
				rDbConn.Close()
				rDbConn.Dispose()
			End If
		End Try

		Return rResult
	End Function


	''' <summary>
	''' Inserts when IsNew, otherwise updates when IsDirty. An object with neither flag set causes
	''' no database call and gets back a Result with no response set. On a zero return code both
	''' flags are cleared, so a second Save of the same unchanged object does nothing.
	''' </summary>
	Friend Function Save(ByRef TaxRuleCountryRef As TaxRuleCountry) As Result
		Dim rResult As New Result
		Dim rDbConn As New SqlConnection
		' Holds the parameter text written to the debug log before each procedure call.
		Dim sbAdvancedErrors As New StringBuilder
		Dim sDBNull As String = "!$%NULL%$!"

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Tax Rule data to the database.")

		' IsNew is tested first, so an object that is both new and dirty is always inserted, never
		' updated.
		If TaxRuleCountryRef.IsNew Then
			rDbConn.ConnectionString = BillingData.GetInstance.GetConnStr

			Try
				Dim iRetCode As Int32
				Dim iStatus As Int32
				Dim iTaxRuleCountryId As Int32

				sbAdvancedErrors.AppendFormat("(@TaxRuleId: {0}, @CountryCode: {1}, ", TaxRuleCountryRef.TaxRuleId, TaxRuleCountryRef.CountryCode)
				sbAdvancedErrors.AppendFormat("@CreationDate: {0})", TaxRuleCountryRef.CreationDateUTC.Ticks)

				rDbConn.Open()

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TaxRuleCountryAdd with parameters {0}.", sbAdvancedErrors.ToString))
				' Only the creation ticks are sent; the last-modified time is not passed to the
				' add procedure. The code reads iTaxRuleCountryId afterwards as the id of the new
				' row.
				iRetCode = BillingDB.Billing_TaxRuleCountryAdd(rDbConn,
					(TaxRuleCountryRef.TaxRuleId),
					(TaxRuleCountryRef.CountryCode),
					(TaxRuleCountryRef.CreationDateUTC.Ticks),
					iTaxRuleCountryId, iStatus)

				If iRetCode = 0 Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleCountryAdd executed successfully.")
					rResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountryAdd")
					' The new id is handed back only through the Result's integer; this method
					' does not write it into TaxRuleCountryRef.
					rResult.SetInteger(iTaxRuleCountryId)
					TaxRuleCountryRef.IsNew = False
					TaxRuleCountryRef.IsDirty = False
				ElseIf iRetCode = 666 Then
					rResult.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", "CountryCode=" + TaxRuleCountryRef.CountryCode)
				End If
			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleCountryAdd failed with the following exceptions...")

				rResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountryAdd")

				For Each sqle As SqlError In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
				Next

				rResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a Tax Rule: {0}, {1}", ex.Message, ex.StackTrace)
			Finally
				If rDbConn.State = ConnectionState.Open Then
					rDbConn.Close()
					rDbConn.Dispose()
				End If
			End Try
		ElseIf TaxRuleCountryRef.IsDirty Then
			rDbConn.ConnectionString = BillingData.GetInstance.GetConnStr
			Try
				Dim iRetCode As Int32
				Dim iStatus As Int32

				sbAdvancedErrors.AppendFormat("(@TaxRuleCountryId: {0}, @TaxRuleId: {1}, @CountryCode: {2} ", TaxRuleCountryRef.TaxRuleCountryId, TaxRuleCountryRef.TaxRuleId, TaxRuleCountryRef.CountryCode)
				sbAdvancedErrors.AppendFormat("@CreationDate: {0})", TaxRuleCountryRef.LastModifiedDateUTC.Ticks)

				rDbConn.Open()

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TaxRuleCountryUpdate with parameters {0}.", sbAdvancedErrors.ToString))
				' The update sends the last-modified ticks as its only timestamp and leaves the
				' creation time out. The stored value therefore changes only as far as the
				' object's LastModifiedDateUTC has been changed before saving.
				iRetCode = BillingDB.Billing_TaxRuleCountryUpdate(rDbConn,
					(TaxRuleCountryRef.TaxRuleCountryId),
					(TaxRuleCountryRef.TaxRuleId),
					(TaxRuleCountryRef.CountryCode),
					(TaxRuleCountryRef.LastModifiedDateUTC.Ticks),
					iStatus)

				' Unlike the insert path, no nonzero return code gets a specific response here;
				' the Result is returned without one.
				If iRetCode = 0 Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleCountryUpdate executed successfully.")
					rResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountryUpdate")
					' Returns the existing id through the Result, matching the insert path, which
					' returns the new id the same way.
					rResult.SetInteger(TaxRuleCountryRef.TaxRuleCountryId)
					TaxRuleCountryRef.IsNew = False
					TaxRuleCountryRef.IsDirty = False
				End If
			Catch ex As SqlException
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleCountryUpdate failed with the following exceptions...")

				rResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountryUpdate")

				For Each sqle As SqlError In ex.Errors
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
				Next

				rResult.AdvancedErrors = String.Format("An exception occurred while attempting to update a Tax Rule: {0}, {1}", ex.Message, ex.StackTrace)
			Finally
				If rDbConn.State = ConnectionState.Open Then
					rDbConn.Close()
					rDbConn.Dispose()
				End If
			End Try
		End If

		Return rResult
	End Function

	''' <summary>
	''' Removes the row for the object's TaxRuleCountryId and, on a zero return code, returns that
	''' id through the Result. The object itself is not changed: its IsNew and IsDirty flags keep
	''' their values. A nonzero code leaves the Result without a response.
	''' </summary>
	Friend Function Delete(ByRef TaxRuleCountryRef As TaxRuleCountry) As Result

		Dim rResult As New Result
		Dim rDbConn As New SqlConnection

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Tax Rule from the database.")
		rDbConn.ConnectionString = BillingData.GetInstance.GetConnStr

		Try
			Dim iRc As Int32
			Dim iStatus As Int32

			rDbConn.Open()

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_TaxRuleCountryDelete with parameters (@TaxRuleCountryId: {0}).", TaxRuleCountryRef.TaxRuleCountryId))
			iRc = BillingDB.Billing_TaxRuleCountryDelete(rDbConn, TaxRuleCountryRef.TaxRuleCountryId, iStatus)

			If iRc = 0 Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TaxRuleCountryDelete executed successfully.")
				rResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountryDelete")
				rResult.SetInteger(TaxRuleCountryRef.TaxRuleCountryId)
			End If
		Catch ex As SqlException
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TaxRuleCountryDelete failed with the following exceptions...")

			rResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleCountryDelete")

			For Each sqle As SqlError In ex.Errors
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
			Next

			rResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Tax Rule: {0}", ex.StackTrace)
		Finally
			' As in the other methods, the connection is closed and disposed only if it still
			' reports Open.
			If rDbConn.State = ConnectionState.Open Then
				rDbConn.Close()
				rDbConn.Dispose()
			End If
		End Try

		Return rResult
	End Function

End Class

End Namespace
