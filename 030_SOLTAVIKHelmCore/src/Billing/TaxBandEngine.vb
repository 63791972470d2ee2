' Loads, lists, saves and deletes tax band records through stored-procedure wrappers, and reports
' each outcome as a Result object while the data itself goes back through ByRef parameters.
' Callers reach one shared instance through GetInstance. Each data method opens its own
' SqlConnection from the billing connection string, calls one BillingDB wrapper, maps reader
' columns into TaxBand or Account objects, and closes the connection in a Finally block. Dates
' move to and from the database as Int64 tick counts that are read back as UTC. Save picks insert
' or update from the object's IsNew and IsDirty flags, and Create builds a fresh band and hands
' persistence to the object's own Save.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Text

Namespace Billing

    ''' <summary>
    ''' The basis for all interactions between the SOLTAVIK.Helm.Core assembly and the underlying
    ''' data store.
    ''' </summary>
    Friend NotInheritable Class TaxBandEngine

        ''' <summary>
        ''' Holds the one shared engine. It stays Nothing until the first GetInstance call and is
        ''' reused after that.
        ''' </summary>
        Private Shared _engine As TaxBandEngine

#Region "Constants"

        ''' <summary>
        ''' Passed as the class argument to every Log call, so entries from this engine can be
        ''' grouped together.
        ''' </summary>
        Private Const ClassName As String = "TaxBandEngine"

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Private constructor to enforce the singleton pattern.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub


        ''' <summary>
        ''' Returns a singleton instance of the engine.
        ''' </summary>
        Friend Shared Function GetInstance() As TaxBandEngine
            ' The first call builds the engine and every later call returns that same object.
            If _engine Is Nothing Then
                _engine = New TaxBandEngine
            End If

            Return _engine
        End Function

#End Region

#Region "Add/Retrieve/Update/Delete"

        ''' <summary>
        ''' Creates a new Tax Band for the associated account and saves it
        ''' to the database.
        ''' </summary>
        ''' <param name="AccountId">The Id of the Account.</param>
        ''' <param name="Name">The Name of the TaxBand.</param>
        ''' <param name="Percentage">The Tax Band Percentage for this account.</param>
        ''' <param name="TaxBandRef">Output. The TaxBand object.</param>
        Friend Function Create(ByVal AccountId As Int32, _
                        ByVal Name As String, _
                        ByVal Percentage As Decimal, _
                        ByRef TaxBandRef As TaxBand) As Result

            ' Builds a TaxBand in memory and persists it through the object's Save, returning
            ' whatever Result that call produces. TaxBandRef is assigned before Save runs, so the
            ' caller receives the object even when the save fails or throws.
            Dim result As Result = Nothing

            ' Captured once so the creation and last-modified stamps are identical. Both are UTC
            ' and are later stored as tick counts.
            Dim utcNow As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Tax Band.")

            Try

                ' -1 goes in as the id because no database row exists yet.
                TaxBandRef = New TaxBand(-1, _
                                         AccountId, _
                                         Name, _
                                         Percentage, _
                                         utcNow, _
                                         utcNow)

                ' Status and messages come entirely from the object's Save. This method only adds
                ' logging around that call.
                result = TaxBandRef.Save

                ' Both branches only log, and the Result is returned unchanged.
                If result.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Tax Band Id {0} for Account Id {1}.", TaxBandRef.TaxBandId, AccountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Tax Band for Account Id {0}.", AccountId))
                End If


            Catch ex As Exception
                ' Any exception type is caught here, unlike the data methods below, which catch
                ' only SqlException.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Tax Band.", ex.Message))

                ' A fresh Result replaces whatever Save may have set, with status Error and code
                ' 1. This path is the only place in the class that uses code 1.
                result = New Result
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The stack trace, not the message, goes into AdvancedErrors. The message is only
                ' written to the log above.
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Tax Band: {0}.", ex.StackTrace)
            End Try

            'return the result to the caller
            Return result
        End Function

        ''' <summary>
        ''' This method calls the Billing_TaxBandGet stored procedure 
        ''' to retrieve a Tax Band from the database for the given TaxBand Id.
        ''' </summary>
        ''' <param name="TaxBandId">The Id of the TaxBand.</param>
        ''' <param name="TaxBandRef">Output. The TaxBand object.</param>
        Friend Function GetTaxBand(ByVal TaxBandId As Int32, _
                                   ByRef TaxBandRef As TaxBand) As Result

            ' Looks up one band by id and returns it through TaxBandRef. The Result starts with no
            ' status and only receives one when the procedure returns 0 or a SqlException is
            ' caught.
            Dim result As New Result
            Dim cn As New SqlClient.SqlConnection
            Dim dataReader As IDataReader = Nothing
            Dim returnCode As Int32

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBand", "Attempting to retrieve a Tax Band from the database.")

            ' Each call builds its own connection from the billing connection string, so no
            ' connection object is shared between calls.
            cn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            Try

                ' Opened inside Try so that a SqlException raised while connecting is handled by
                ' the same Catch as a failing procedure.
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBand", String.Format("Executing stored procedure Billing_TaxBandGet with parameters (@TaxBandId: {0}).", TaxBandId))

                ' The wrapper fills dataReader through its ByRef argument and returns the
                ' procedure's return code. Any value other than 0 skips the mapping and leaves the
                ' Result with no status set.
                returnCode = BillingDB.Billing_TaxBandGet(cn, _
                                                          TaxBandId, _
                                                          dataReader)

                If returnCode = 0 Then

                    ' Only the first row is read. When no row matches, TaxBandRef keeps whatever
                    ' the caller passed in and the call still reports Success, so callers must
                    ' check the reference as well as the status.
                    If dataReader.Read Then

                        ' Dates are stored as Int64 tick counts and rebuilt as UTC DateTime
                        ' values. One tick is 100 nanoseconds, so a stored 10000000 is one second
                        ' past DateTime's minimum. A DBNull in any column makes its cast throw
                        ' InvalidCastException, which this method does not catch.
                        TaxBandRef = New TaxBand(CType(dataReader("TaxBandId"), Int32), _
                                                 CType(dataReader("AccountId"), Int32), _
                                                 CType(dataReader("Name"), String), _
                                                 CType(dataReader("Percentage"), Decimal), _
                                                        New DateTime(CType(dataReader("CreationDate"), Long), DateTimeKind.Utc), _
                                                        New DateTime(CType(dataReader("LastModifiedDate"), Long), DateTimeKind.Utc))

                    End If

                    ' Closed here on the success path, and the Finally block still disposes it
                    ' afterwards.
                    dataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBand", "The stored procedure Billing_TaxBandGet executed successfully.")

                    ' Code 2 goes with every success response in this class, and the procedure
                    ' name is attached as a detail string.
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandGet")

                End If

            Catch oEx As SqlClient.SqlException

                ' Only SqlException is handled here. Other exceptions, such as a failed cast while
                ' mapping, pass to the caller after Finally runs.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBand", "The stored procedure Billing_TaxBandGet failed with the following exceptions...")

                ' Code 3 goes with every SQL failure in this class. The status becomes Error even
                ' if TaxBandRef was assigned before the exception.
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandGet")

                ' One SqlException can carry several server errors, so each one is logged with its
                ' procedure, number and message.
                For Each oError As SqlClient.SqlError In oEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBand", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Band Id {0}): {1}", TaxBandId, oEx.StackTrace)

            Finally

                ' The reader stays Nothing if the wrapper threw before assigning it, which is why
                ' this check comes first.
                If Not dataReader Is Nothing Then
                    dataReader.Dispose()
                End If

                ' Close and Dispose run only when the connection actually reached the Open state.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

            'return the result to the caller
            Return result

        End Function


        ''' <summary>
        ''' This method calls the Billing_TaxBandsGet stored procedure 
        ''' to retrieve Tax Bands from the database for the supplied account.
        ''' </summary>
        ''' <param name="AccountId">The Id of the Account.</param>
        ''' <param name="TaxBandsRef">Output. The TaxBandCollection object.</param>
        Friend Function GetTaxBands(ByVal AccountId As Int32, _
                                   ByRef TaxBandsRef As TaxBandCollection) As Result

            ' Appends every band for the account to the caller's collection. TaxBandsRef must
            ' already exist because Add is called on it, and it is never cleared, so reusing one
            ' collection across calls gives duplicate entries.
            Dim result As New Result
            Dim cn As New SqlClient.SqlConnection
            Dim dataReader As IDataReader = Nothing
            Dim returnCode As Int32
            ' Reused as the loop variable, but each row creates a new TaxBand, so items added
            ' earlier are not overwritten.
            Dim taxBand As TaxBand = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBands", "Attempting to retrieve Tax Bands from the database.")

            cn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            Try

                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBands", String.Format("Executing stored procedure Billing_TaxBandsGet with parameters (@AccountId: {0}).", AccountId))

                returnCode = BillingDB.Billing_TaxBandsGet(cn, _
                                                          AccountId, _
                                                          dataReader)

                If returnCode = 0 Then

                    ' When no rows come back, the loop adds nothing and the call still reaches the
                    ' Success response below.
                    While dataReader.Read

                        taxBand = New TaxBand(CType(dataReader("TaxBandId"), Int32), _
                                              CType(dataReader("AccountId"), Int32), _
                                              CType(dataReader("Name"), String), _
                                              CType(dataReader("Percentage"), Decimal), _
                                                New DateTime(CType(dataReader("CreationDate"), Long), DateTimeKind.Utc), _
                                                New DateTime(CType(dataReader("LastModifiedDate"), Long), DateTimeKind.Utc))

                        ' Items appear in the order in which the procedure returns its rows.
                        TaxBandsRef.Add(taxBand)

                    End While

                    dataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBands", "The stored procedure Billing_TaxBandsGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandsGet")

                End If

            Catch oEx As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBands", "The stored procedure Billing_TaxBandsGet failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandsGet")

                For Each oError As SqlClient.SqlError In oEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxBands", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                Next

                ' The account id is placed in AdvancedErrors so that the failing request can be
                ' identified from the Result alone.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Bands for Account Id {0}): {1}", AccountId, oEx.StackTrace)

            Finally

                If Not dataReader Is Nothing Then
                    dataReader.Dispose()
                End If

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

            'return the result to the caller
            Return result

        End Function

        ''' <summary>
        ''' This method calls the Billing_TaxBandAccountsGet stored procedure 
        ''' to retrieve Accounts for Tax Band.
        ''' </summary>
        ''' <param name="TaxBandId">The Id of the TaxBand.</param>
        ''' <param name="AccountsRef">Output. The AccountCollection object.</param>
        Friend Function GetAccounts(ByVal TaxBandId As Int32, _
                                   ByRef AccountsRef As AccountCollection) As Result

            ' Collects the accounts returned for a tax band into AccountsRef. As in GetTaxBands,
            ' the collection must exist beforehand and is only appended to.
            Dim result As New Result
            Dim cn As New SqlClient.SqlConnection
            Dim dataReader As IDataReader = Nothing
            Dim returnCode As Int32
            Dim account As Account = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", "Attempting to retrieve Accounts from the database.")

            cn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            Try

                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", String.Format("Executing stored procedure Billing_TaxBandAccountsGet with parameters (@TaxBandId: {0}).", TaxBandId))

                returnCode = BillingDB.Billing_TaxBandAccountsGet(cn, _
                                                          TaxBandId, _
                                                          dataReader)

                If returnCode = 0 Then

                    While dataReader.Read

                        ' Arguments are positional, so ParentAccountId comes first and AccountId
                        ' second, and swapping them would still compile. The status column is
                        ' unboxed as Byte and then converted to AccountStatusEnum, so the enum's
                        ' numeric values have to match the stored bytes. Both dates are tick
                        ' counts read back as UTC.
                        account = New Account(CType(dataReader("ParentAccountId"), Int32), _
                                              CType(dataReader("AccountId"), Int32), _
                                              CType(dataReader("AccountName"), String), _
                                              CType(CType(dataReader("AccountStatus"), Byte), Core.Enumerators.AccountStatusEnum), _
                                              CType(dataReader("AccountRoleId"), Int32), _
                                              CType(dataReader("EmailAddress"), String), _
                                              CType(dataReader("CompanyName"), String), _
                                              CType(dataReader("AddressLine1"), String), _
                                              CType(dataReader("AddressLine2"), String), _
                                              CType(dataReader("AddressLine3"), String), _
                                              CType(dataReader("Town"), String), _
                                              CType(dataReader("CountyCode"), String), _
                                              CType(dataReader("CountryCode"), String), _
                                              CType(dataReader("Postcode"), String), _
                                              CType(dataReader("IsSignUp"), Boolean), _
                                              New DateTime(CType(dataReader("CreationDate"), Long), DateTimeKind.Utc), _
                                                New DateTime(CType(dataReader("LastModifiedDate"), Long), DateTimeKind.Utc))

                        ' Each row becomes its own Account object, added in the order the
                        ' procedure returns rows.
                        AccountsRef.Add(account)

                    End While

                    dataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", "The stored procedure Billing_TaxBandAccountsGet executed successfully.")

                    ' With zero matching accounts, this Success response is still set and
                    ' AccountsRef is left as passed.
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandAccountsGet")

                End If

            Catch oEx As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", "The stored procedure Billing_TaxBandAccountsGet failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandAccountsGet")

                For Each oError As SqlClient.SqlError In oEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccounts", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Accounts for Tax Band Id {0}): {1}", TaxBandId, oEx.StackTrace)

            Finally

                If Not dataReader Is Nothing Then
                    dataReader.Dispose()
                End If

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

            'return the result to the caller
            Return result

        End Function


        ''' <summary>
        ''' This method calls the Billing_TaxBandAdd or Billing_TaxBandUpdate stored procedures 
        ''' to save TaxBand data to the database.
        ''' </summary>
        ''' <param name="TaxBandRef">Output. The TaxBand object.</param>
        Friend Function Save(ByRef TaxBandRef As TaxBand) As Result

            ' Inserts a new band or updates an existing one depending on its flags. A band that is
            ' neither new nor dirty triggers no database call, and the Result comes back with no
            ' status set.
            Dim result As New Result
            Dim cn As New SqlClient.SqlConnection
            ' Holds only the parameter text written to the debug log. The procedure receives the
            ' values directly, not this string.
            Dim sb As New StringBuilder
            Dim taxBandId As Int32
            Dim returnValue As Int32
            Dim returnCode As Int32

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Tax Band data to the database.")

            'are we persisting a new tax band or updating an existing one?
            If TaxBandRef.IsNew Then

                cn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

                Try

                    'build up the parameters for the stored procedure in a StringBuilder object for logging
                    sb.AppendFormat("(@AccountId: {0}, @Name: {1}, ", TaxBandRef.AccountId, TaxBandRef.Name)
                    ' The creation date is sent as ticks, the same form that GetTaxBand reads
                    ' back. A CreationDateUTC whose Ticks is 10000000 appears as 10000000 in both
                    ' the log and the call.
                    sb.AppendFormat("@Percentage: {0}, @CreationDate: {1})", TaxBandRef.Percentage, TaxBandRef.CreationDateUTC.Ticks)

                    cn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TaxBandAdd with parameters {0}.", sb.ToString))

                    ' taxBandId is passed after the inputs and later stored in the Result, so the
                    ' wrapper must fill it by reference for the new id to reach the caller.
                    returnCode = BillingDB.Billing_TaxBandAdd(cn, _
                                                          TaxBandRef.AccountId, _
                                                          TaxBandRef.Name, _
                                                          TaxBandRef.Percentage, _
                                                          TaxBandRef.CreationDateUTC.Ticks, _
                                                          taxBandId, _
                                                          returnValue)


                    If returnCode = 0 Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxBandAdd executed successfully.")

                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandAdd")

                        'as the stored procedure was successful, set properties on Result and TaxBand object
                        result.SetInteger(taxBandId)
                        ' The new id reaches the caller only through result.SetInteger, because
                        ' TaxBandRef.TaxBandId is not assigned in this method. Clearing IsNew
                        ' sends any later Save of the same object down the update branch.
                        TaxBandRef.IsNew = False
                        ' The flags are cleared only when the return code is 0. A failure leaves
                        ' IsNew and IsDirty as they were, so the same object can be saved again.
                        TaxBandRef.IsDirty = False

                    End If

                Catch oEx As SqlClient.SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxBandAdd failed with the following exceptions...")

                    ' Uses the same Error status and code 3 as the read methods, with the insert
                    ' procedure's name attached.
                    result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandAdd")

                    For Each oError As SqlClient.SqlError In oEx.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Tax Band: {0}", oEx.StackTrace)

                Finally

                    ' Because no reader is involved in saving, the connection is the only resource
                    ' released here.
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If

                End Try

            Else

                'now check if the tax band is dirty
                If TaxBandRef.IsDirty Then

                    ' Only a dirty band opens a connection. The update sends the object's current
                    ' LastModifiedDateUTC, which this method does not refresh.
                    cn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

                    Try

                        'build up the parameters for the stored procedure in a StringBuilder object for logging
                        sb.AppendFormat("(@TaxBandId: {0}, @AccoundId: {1}, ", TaxBandRef.TaxBandId, TaxBandRef.AccountId)
                        sb.AppendFormat("@Name: {0} @Percentage: {1}, ", TaxBandRef.Name, TaxBandRef.Percentage)
                        ' The last-modified stamp is logged and sent as ticks, in the same form in
                        ' which the read methods decode it.
                        sb.AppendFormat("@LastModifiedDate: {0})", TaxBandRef.LastModifiedDateUTC.Ticks)

                        cn.Open()

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TaxBandUpdate with parameters {0}.", sb.ToString))

                        ' The account, name, percentage and last-modified ticks are all sent
                        ' together, whichever of them actually changed.
                        returnCode = BillingDB.Billing_TaxBandUpdate(cn, _
                                                                   TaxBandRef.TaxBandId, _
                                                                   TaxBandRef.AccountId, _
                                                                   TaxBandRef.Name, _
                                                                   TaxBandRef.Percentage, _
                                                                   TaxBandRef.LastModifiedDateUTC.Ticks, _
                                                                   returnValue)


                        If returnCode = 0 Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxBandUpdate executed successfully.")

                            result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandUpdate")

                            'as the stored procedure was successful, set properties on Result and TaxBand object
                            result.SetInteger(TaxBandRef.TaxBandId)
                            ' The Result carries the existing id, matching what the insert branch
                            ' returns. IsNew is set again even though it is already False on this
                            ' branch.
                            TaxBandRef.IsNew = False
                            ' Clearing IsDirty makes an immediate second Save of the unchanged
                            ' object a no-op with no database call.
                            TaxBandRef.IsDirty = False

                        End If

                    Catch oEx As SqlClient.SqlException

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxBandUpdate failed with the following exceptions...")

                        ' An update failure leaves IsDirty set, so the pending changes stay marked
                        ' on the object.
                        result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandUpdate")

                        For Each oError As SqlClient.SqlError In oEx.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                        Next

                        result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Tax Band: {0}", oEx.StackTrace)

                    Finally

                        ' The connection is released whether the update succeeded, returned
                        ' nonzero or threw.
                        If cn.State = ConnectionState.Open Then
                            cn.Close()
                            cn.Dispose()
                        End If

                    End Try

                End If

            End If

            'return the result to the caller
            Return result

        End Function

        ''' <summary>
        ''' This method calls the Billing_TaxBandDelete stored procedure 
        ''' to remove TaxBand data from the database.
        ''' </summary>
        ''' <param name="TaxBandRef">The associated TaxBand object.</param>
        Friend Function Delete(ByRef TaxBandRef As TaxBand) As Result
            ' Removes the row for TaxBandRef.TaxBandId. Only the id is read from the object, and
            ' its IsNew and IsDirty flags are left unchanged after the delete.
            Dim result As New Result
            Dim cn As New SqlClient.SqlConnection
            Dim returnValue As Int32
            Dim returnCode As Int32

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Tax Band from the database.")

            cn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            Try

                ' Opened inside Try so that a connection failure is reported through the same
                ' Error response as a failing delete.
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_TaxBandDelete with parameters (@TaxBandId: {0}).", TaxBandRef.TaxBandId))

                returnCode = BillingDB.Billing_TaxBandDelete(cn, _
                                                          TaxBandRef.TaxBandId, _
                                                          returnValue)

                ' A nonzero return code leaves the Result with no status set, as in the read
                ' methods.
                If returnCode = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TaxBandDelete executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandDelete")

                    ' On success the deleted id is returned in the Result, the same way Save
                    ' returns the id it stored.
                    result.SetInteger(TaxBandRef.TaxBandId)

                End If

            Catch oEx As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TaxBandDelete failed with the following exceptions...")

                ' Code 3 and the procedure name mark the failure, and the object is not touched.
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxBandDelete")

                For Each oError As SqlClient.SqlError In oEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Tax Band: {0}", oEx.StackTrace)

            Finally

                ' Closed only if opened, which matches the cleanup used by every other data method
                ' in this engine.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try


            'return the result to the caller
            Return result

        End Function

#End Region


    End Class

End Namespace
