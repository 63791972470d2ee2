' Performs the database work for billing settings by calling stored procedures through BillingDB,
' opening a fresh SqlConnection for each call with the connection string from Data.BillingData.
' Create builds a BillingSetting, flags it as new and hands it to BillingSetting.Save, which calls
' back into Save here. GetSetting loads one row into a new object, and Delete removes the row
' matching AccountId and Name. Each data method returns Success when the procedure returns zero,
' or Failure when a SqlException occurs, with every SQL error logged; any other return value
' leaves the Result unset. Dates cross the database boundary as UTC tick counts.
Imports System.Text
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' The data and creation members are Shared, so callers use them without an instance.
    ''' </summary>
    Friend NotInheritable Class BillingSettingEngine

        ' Private Instance
        Private Shared _engine As BillingSettingEngine

        ' Class Name
        Private Const ClassName As String = "BillingSettingEngine"

#Region " Constructors "

        ' Private constructor for singleton pattern
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
                "Creating a new object instance.")
        End Sub

#End Region

#Region " Methods "

#Region " Helper Methods "


#End Region

#Region " Instantiation "

        ''' <summary>
        ''' The new object is assigned to BillingSettingRef before Save runs, so the caller gets it
        ''' back even when Save fails. In that case it is still marked IsNew and a later Save would
        ''' again take the Add path.
        ''' </summary>
        Friend Shared Function Create(ByVal AccountId As Integer, _
                                      ByVal Name As String, _
                                      ByVal Value As String, _
                                      ByRef BillingSettingRef As BillingSetting) As SOLTAVIK.Helm.Response.Result

            ' Declare and instantiate a Result object
            Dim result As SOLTAVIK.Helm.Response.Result = Nothing
            ' Captured once so both dates start equal; BillingSetting.Save then overwrites
            ' LastModifiedDateUTC just before the write.
            Dim now As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                "Attempting to create a Billing Setting.")

            Try

                ' Create a new instance of the BillingSetting object
                BillingSettingRef = New BillingSetting(AccountId, _
                                                       Name, _
                                                       Value, _
                                                       now, _
                                                       now)

                ' Set the Billing Setting to IsNew = True
                BillingSettingRef.IsNew = True

                ' Persist the Billing Setting to the database
                result = BillingSettingRef.Save()

                ' Only the log message differs between outcomes; the Result from Save is returned
                ' as it is.
                If result.Status = ResponseStatus.Success Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                        String.Format("Successfully created Billing Setting {0} for Account Id {1}.", Name, AccountId))

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                        String.Format("Failed to create Billing Setting {0} for Account Id {1}.", Name, AccountId))

                End If

            Catch ex As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("The exception {0} occurred while attempting to create a Billing Setting.", ex.Message))

                ' A new Result is needed because result is still Nothing when the exception came
                ' before Save returned.
                result = New Result
                result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Billing Setting: {0}.", ex.StackTrace)

            End Try

            Return result

        End Function


#End Region

#Region " Data Access "

        ''' <summary>
        ''' BillingSettingRef is replaced only when the procedure returns zero and yields a row.
        ''' With no row it is left as the caller passed it while the result still reports Success,
        ''' so a Success status alone does not show that a setting was found.
        ''' </summary>
        Friend Shared Function GetSetting(ByVal AccountId As Integer, ByVal Name As String, ByRef BillingSettingRef As BillingSetting) As SOLTAVIK.Helm.Response.Result

            Dim result As New SOLTAVIK.Helm.Response.Result
            Dim connection As New System.Data.SqlClient.SqlConnection
            Dim reader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetSetting", _
                "Attempting to retrieve a Billing Setting from the database.")

            With connection

                ' Get the connection string
                .ConnectionString = Data.BillingData.GetInstance.GetConnStr

                Try

                    .Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetSetting", _
                        String.Format("Executing stored procedure Billing_SettingGet with parameters (@AccountId: {0}, @Name: {1}).", AccountId, Name))

                    ' Call the stored procedure
                    Dim retVal As Integer = BillingDB.Billing_SettingGet(connection, AccountId, Name, reader)

                    ' A nonzero return value sets no response, leaving the caller with the Result
                    ' as newly constructed.
                    If retVal = 0 Then
                        If reader.Read() Then

                            ' The dates come back as Long ticks, the same form Save writes with
                            ' .Ticks, and are rebuilt with DateTimeKind.Utc so they round-trip. A
                            ' DBNull in any column makes the CInt, CStr or CLng conversion throw;
                            ' only SqlException is caught, so that exception leaves this method
                            ' after the Finally cleanup.
                            BillingSettingRef = New BillingSetting(CInt(reader("AccountId")), _
                                                CStr(reader("Name")), _
                                                  CStr(reader("Value")), _
                                                  New DateTime(CLng(reader("CreationDate")), System.DateTimeKind.Utc), _
                                                  New DateTime(CLng(reader("LastModifiedDate")), System.DateTimeKind.Utc))

                            reader.Close()

                        End If

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetSetting", _
                            "The stored procedure Billing_SettingGet executed successfully.")

                        ' Create success result
                        result.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic", "storedprocedurename=Billing_SettingGet")
                    End If

                Catch ex As SqlClient.SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetSetting", _
                        "The stored procedure Billing_SettingGet failed with the following exceptions...")

                    ' Create error result
                    result.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic", "storedprocedurename=Billing_SettingGet")

                    ' Loop through the exceptions returned
                    Dim myError As SqlClient.SqlError
                    ' Every SqlError in the collection is logged, not only the first, since one
                    ' SqlException can carry several server messages.
                    For Each myError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetSetting", _
                            String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
                    Next

                    ' Add the final exception details to the result
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Billing Setting: {0}", ex.StackTrace)

                Finally

                    ' The reader is disposed whether or not a row was read; the earlier Close runs
                    ' only when a row was found.
                    If reader IsNot Nothing Then reader.Dispose()
                    If .State = System.Data.ConnectionState.Open Then
                        .Close()
                        .Dispose()
                    End If

                End Try

            End With

            Return result

        End Function

        ''' <summary>
        ''' IsNew selects Billing_SettingAdd, which writes the CreationDateUTC ticks. Otherwise
        ''' Billing_SettingUpdate runs only when IsDirty, writing the LastModifiedDateUTC ticks.
        ''' When neither flag is set nothing executes and the Result comes back unset;
        ''' BillingSetting.Save does not call in that state.
        ''' </summary>
        Friend Shared Function Save(ByRef BillingSettingRef As BillingSetting) As SOLTAVIK.Helm.Response.Result

            Dim result As New SOLTAVIK.Helm.Response.Result
            Dim connection As New System.Data.SqlClient.SqlConnection
            ' Built only to show the parameter values in the debug log; the procedure receives the
            ' values directly.
            Dim parameters As New StringBuilder

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                "Attempting to save Billing Setting data to the database.")

            If BillingSettingRef.IsNew Then

                ' ADD

                ' Get the connection string
                connection.ConnectionString = Data.BillingData.GetInstance.GetConnStr

                ' Only SqlException is caught. Anything else propagates after the Finally runs,
                ' and BillingSetting.Save turns it into a Generic failure.
                Try

                    parameters.AppendFormat("(@AccountId: {0}, @Name: {1}, ", BillingSettingRef.AccountId, _
                                                                                BillingSettingRef.Name)
                    parameters.AppendFormat("@Value: {0}, @CreationDate: {1}))", BillingSettingRef.Value, _
                                                                                 BillingSettingRef.CreationDateUTC.Ticks)
                    connection.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Executing stored procedure Billing_SettingAdd with parameters {0}.", parameters.ToString))

                    ' Ticks keep full DateTime precision as a 64-bit number, which GetSetting
                    ' turns back into a UTC DateTime.
                    Dim retVal As Integer = BillingDB.Billing_SettingAdd(connection, _
                                                                          BillingSettingRef.AccountId, _
                                                                          BillingSettingRef.Name, _
                                                                          BillingSettingRef.Value, _
                                                                          BillingSettingRef.CreationDateUTC.Ticks, _
                                                                          Nothing)

                    If retVal = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            "The stored procedure Billing_SettingAdd executed successfully.")

                        ' Create success result
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_SettingAdd")

                        ' Persisted data updated to DB
                        BillingSettingRef.IsNew = False
                        ' Clearing both flags after success lets a later BillingSetting.Save skip
                        ' the database when nothing has changed. On failure they stay set, so a
                        ' retry runs the same branch.
                        BillingSettingRef.IsDirty = False

                    End If

                Catch ex As SqlClient.SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure Billing_SettingAdd failed with the following exceptions...")

                    ' Create error result
                    result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_SettingAdd")

                    ' Loop through the exceptions returned
                    Dim myError As SqlClient.SqlError
                    For Each myError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
                    Next

                    ' Add the final exception details to the result
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Billing Setting: {0}", ex.StackTrace)

                Finally

                    If connection.State = System.Data.ConnectionState.Open Then
                        connection.Close()
                        connection.Dispose()
                    End If

                End Try

            Else

                ' UPDATE
                If BillingSettingRef.IsDirty Then

                    ' Get the connection string
                    connection.ConnectionString = Data.BillingData.GetInstance.GetConnStr

                    Try

                        parameters.AppendFormat("(@AccountId: {0}, @Name: {1}, ", BillingSettingRef.AccountId, _
                                                                                    BillingSettingRef.Name)
                        parameters.AppendFormat("@Value : {0}, @LastModifiedDate: {1})", BillingSettingRef.Value, _
                                                                                         BillingSettingRef.LastModifiedDateUTC.Ticks)
                        connection.Open()

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("Executing stored procedure Billing_SettingUpdate with parameters {0}.", parameters.ToString))

                        ' Sends the same identifying pair and Value as the Add branch, with
                        ' LastModifiedDateUTC ticks in place of the creation ticks.
                        Dim retVal As Integer = BillingDB.Billing_SettingUpdate(connection, _
                                                                              BillingSettingRef.AccountId, _
                                                                              BillingSettingRef.Name, _
                                                                              BillingSettingRef.Value, _
                                                                              BillingSettingRef.LastModifiedDateUTC.Ticks, _
                                                                              Nothing)

                        If retVal = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                "The stored procedure Billing_SettingUpdate executed successfully.")

                            ' Create success result
                            result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_SettingUpdate")

                            ' Persisted data updated to DB
                            BillingSettingRef.IsNew = False
                            ' As in the Add branch, resetting the flags only on success keeps a
                            ' failed update pending for the next Save.
                            BillingSettingRef.IsDirty = False

                        End If

                    Catch ex As SqlClient.SqlException

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            "The stored procedure Billing_SettingUpdate failed with the following exceptions...")

                        ' Create error result
                        result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_SettingUpdate")

                        ' Loop through the exceptions returned
                        Dim myError As SqlClient.SqlError
                        For Each myError In ex.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
                        Next

                        ' Add the final exception details to the result
                        result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Billing Setting: {0}", ex.StackTrace)

                    Finally

                        If connection.State = System.Data.ConnectionState.Open Then
                            connection.Close()
                            connection.Dispose()
                        End If

                    End Try

                End If

            End If

            Return result

        End Function

        ''' <summary>
        ''' Only AccountId and Name are sent, so those two alone select the row; the object's Value
        ''' and dates play no part. Setting IsDeleted is left to BillingSetting.Delete.
        ''' </summary>
        Friend Shared Function Delete(ByRef BillingSettingRef As BillingSetting) As SOLTAVIK.Helm.Response.Result

            Dim result As New SOLTAVIK.Helm.Response.Result
            Dim connection As New System.Data.SqlClient.SqlConnection

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                "Attempting to delete a Billing Setting from the database.")

            ' Get the connection string
            connection.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            Try

                connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Executing stored procedure Billing_SettingDelete with parameters (@AccountId: {0}, @Name: {1}).", BillingSettingRef.AccountId, BillingSettingRef.Name))

                Dim retVal As Integer = BillingDB.Billing_SettingDelete(connection, _
                                                                        BillingSettingRef.AccountId, _
                                                                        BillingSettingRef.Name, _
                                                                        Nothing)

                ' This Success status is what BillingSetting.Delete waits for before it sets
                ' IsDeleted.
                If retVal = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        "The stored procedure Billing_SettingDelete executed successfully.")

                    ' Create success result
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_SettingDelete")

                End If

            Catch ex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    "The stored procedure Billing_SettingDelete failed with the following exceptions...")

                ' Create error result
                result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_SettingDelete")

                ' Loop through the exceptions returned
                Dim myError As SqlClient.SqlError
                For Each myError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
                Next

                ' Add the final exception details to the result
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Billing Setting: {0}", ex.StackTrace)

            Finally

                If connection.State = System.Data.ConnectionState.Open Then
                    connection.Close()
                    connection.Dispose()
                End If

            End Try

            Return result

        End Function

#End Region

#End Region

    End Class

End Namespace
