' Manages tax rules for the billing database: creating them, reading one by id or all for an
' account, looking one up by county or country, saving inserts or updates, and deleting. Callers
' reach a single shared engine through GetInstance, because the constructor is private. Create
' builds a new TaxRule with id -1 and defers persistence to the rule's own Save. Every database
' method follows one pattern: open a connection from BillingData's connection string, call one
' BillingDB procedure wrapper, map reader rows into TaxRule objects, record the outcome on a
' Result, and close everything in Finally. Rules are handed back through ByRef parameters, while
' the Result carries the status and, for writes, an integer id.
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Billing.Enumerators

Namespace Billing

    ''' <summary>
    ''' Non-inheritable singleton with no instance fields, so every call works only on its arguments
    ''' and a fresh connection.
    ''' </summary>
    Friend NotInheritable Class TaxRuleEngine

        ''' <summary>
        ''' Holds the one shared engine, created lazily by GetInstance on its first call.
        ''' </summary>
        Private Shared _engine As TaxRuleEngine

        ''' <summary>
        ''' Private, so code outside the class can get an engine only through GetInstance.
        ''' </summary>
        Private Sub New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        End Sub

        ''' <summary>
        ''' Returns the cached engine, building it on the first call and returning that same object
        ''' on every later call.
        ''' </summary>
        Friend Shared Function GetInstance() As TaxRuleEngine

            If _engine Is Nothing Then
                _engine = New TaxRuleEngine()
            End If

            Return _engine

        End Function

        ''' <summary>
        ''' Source name passed to every Log call in this class, so its entries can be told apart
        ''' from other classes'.
        ''' </summary>
        Private Const ClassName As String = "TaxRuleEngine"

        ''' <summary>
        ''' Builds an unsaved rule and asks it to save itself, handing the rule back through
        ''' TaxRuleRef even when saving fails. Any exception, not only SQL ones, is caught and
        ''' becomes a failure Result, so callers check the Result's Status rather than catching.
        ''' </summary>
        Friend Function Create(ByVal AccountId As Integer, ByVal Name As String, ByVal HasTaxCode As TaxCodeRequiredEnum, ByVal TaxBandId As Integer, ByVal TaxRuleType As TaxRuleTypeEnum, ByVal CountryCode As String, ByRef TaxRuleRef As TaxRule) As Result

            Dim oRes As Result = Nothing
            ' One UTC timestamp is taken so the creation and last-modified dates start out
            ' identical.
            Dim dtNow As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Tax Rule.")

            Try
                ' The id -1 marks a rule that has no database row yet; the database assigns the
                ' real id on insert.
                TaxRuleRef = New TaxRule(-1, AccountId, Name, HasTaxCode, TaxBandId, TaxRuleType, CountryCode, dtNow, dtNow)
                oRes = TaxRuleRef.Save()

                ' Save does its own detailed failure logging, so only a short outcome line is
                ' written here.
                If oRes.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Tax Rule Id {0} for Account Id {1}.", TaxRuleRef.TaxRuleId, AccountId))
                Else
                    ' Logged & handled in save
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Tax Rule for Account Id {0}.", AccountId))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Tax Rule.", ex.Message))
                ' Any Result from Save is discarded and replaced, because an exception may come
                ' before Save returns or from inside it.
                oRes = New Result
                oRes.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' AdvancedErrors receives the stack trace, while the message goes only to the log.
                oRes.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Tax Rule: {0}.", ex.StackTrace)
            End Try

            Return oRes

        End Function

        ''' <summary>
        ''' Loads one rule by id into TaxRuleRef. If no row matches, TaxRuleRef keeps whatever the
        ''' caller passed in, yet the Result still reports success, so callers must test TaxRuleRef
        ''' itself. Only SqlException is caught; other exceptions reach the caller after Finally has
        ''' run.
        ''' </summary>
        Friend Function GetTaxRule(ByVal TaxRuleId As Integer, ByRef TaxRuleRef As TaxRule) As Result

            Dim iResult As Integer
            Dim oRes As New Result
            Dim oConn As New SqlConnection
            Dim oDataReader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRule", "Attempting to retrieve a Tax Rule from the database.")

            ' The connection string is set before the Try, so a failure while fetching it is not
            ' caught here.
            oConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                oConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRule", String.Format("Executing stored procedure Billing_TaxRuleGet with parameters (@TaxRuleId: {0}).", TaxRuleId))
                ' The wrapper fills oDataReader through its ByRef argument; the reader is only
                ' used when the return code is 0.
                iResult = BillingDB.Billing_TaxRuleGet(oConn, TaxRuleId, oDataReader)

                If iResult = 0 Then
                    ' Only the first row is read; if the procedure returned more, the extra rows
                    ' are ignored.
                    If oDataReader.Read() Then
                        ' Dates are stored as Int64 tick counts and rebuilt as UTC DateTimes; for
                        ' example, 864,000,000,000 ticks is exactly one day after
                        ' DateTime.MinValue. The column CountryOrCounty fills the constructor slot
                        ' that Create fills with TaxRuleType.
                        TaxRuleRef = New TaxRule(CInt(oDataReader.Item("TaxRuleId")), CInt(oDataReader.Item("AccountId")), CStr(oDataReader.Item("Name")), CByte(oDataReader.Item("HasTaxCode")), CInt(oDataReader.Item("TaxBandId")), CByte(oDataReader.Item("CountryOrCounty")), CStr(oDataReader.Item("CountryCode")), New DateTime(CLng(oDataReader.Item("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(oDataReader.Item("LastModifiedDate")), DateTimeKind.Utc))
                    End If

                    ' The reader is closed as soon as it has been read, before the success
                    ' logging, so the Finally disposal only releases it.
                    oDataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRule", "The stored procedure Billing_TaxRuleGet executed successfully.")
                    oRes.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleGet")
                End If
            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRule", "The stored procedure Billing_TaxRuleGet failed with the following exceptions...")
                oRes.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleGet")

                ' An SqlException can hold several server errors, and each is logged with its
                ' procedure, number and message.
                For Each oError As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRule", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))

                Next

                oRes.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rule Id {0}): {1}", TaxRuleId, ex.StackTrace)

            Finally
                ' A null reader means the wrapper threw before it could assign one.
                If Not oDataReader Is Nothing Then oDataReader.Dispose()

                ' Close and Dispose run only when the connection reached the Open state.
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End Try

            Return oRes

        End Function

        ''' <summary>
        ''' Adds every rule of an account to TaxRulesRef, which the caller must supply already
        ''' built, since this method only calls Add on it. An account with no rules leaves the
        ''' collection unchanged and still reports success.
        ''' </summary>
        Friend Function GetTaxRules(ByVal AccountId As Integer, ByRef TaxRulesRef As TaxRuleCollection) As Result

            Dim iResult As Integer
            Dim oRes As New Result
            Dim oConn As New SqlConnection
            Dim oDataReader As IDataReader = Nothing

            ' Reused for each row; every iteration assigns a new TaxRule, so entries in the
            ' collection never share an object.
            Dim oTaxRule As TaxRule = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRules", "Attempting to retrieve Tax Rules from the database.")

            oConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                oConn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRules", String.Format("Executing stored procedure Billing_TaxRulesGet with parameters (@AccountId: {0}).", AccountId))
                iResult = BillingDB.Billing_TaxRulesGet(oConn, AccountId, oDataReader)

                If iResult = 0 Then

                    ' Rows are added in the order the procedure returns them.
                    While oDataReader.Read()
                        oTaxRule = New TaxRule(CInt(oDataReader.Item("TaxRuleId")), CInt(oDataReader.Item("AccountId")), CStr(oDataReader.Item("Name")), CByte(oDataReader.Item("HasTaxCode")), CInt(oDataReader.Item("TaxBandId")), CByte(oDataReader.Item("CountryOrCounty")), CStr(oDataReader.Item("CountryCode")), New DateTime(CLng(oDataReader.Item("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(oDataReader.Item("LastModifiedDate")), DateTimeKind.Utc))
                        ' Rules added before a mid-loop SqlException stay in the collection, so
                        ' after a failure it may hold a partial list.
                        TaxRulesRef.Add(oTaxRule)
                    End While

                    oDataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRules", "The stored procedure Billing_TaxRulesGet executed successfully.")
                    oRes.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRulesGet")
                End If
            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRules", "The stored procedure Billing_TaxRulesGet failed with the following exceptions...")
                oRes.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRulesGet")

                For Each oError As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRules", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))

                Next

                oRes.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rules for Account Id {0}): {1}", AccountId, ex.StackTrace)

            Finally

                If Not oDataReader Is Nothing Then oDataReader.Dispose()

                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End Try

            Return oRes

        End Function

        ''' <summary>
        ''' Persists a rule by insert or update, according to its IsNew and IsDirty flags. When the
        ''' rule is neither new nor dirty, no connection is opened and the Result is returned
        ''' without any response set. On success both flags are cleared, so a second Save of an
        ''' unchanged rule does no database work.
        ''' </summary>
        Friend Function Save(ByRef TaxRuleRef As TaxRule) As Result

            Dim iResult, iTaxRuleId, iReturnCode As Integer
            Dim oRes As New Result
            Dim oConn As New SqlConnection()
            Dim sNUll As String = "!$%NULL%$!"
            ' Collects the parameter text for the debug log; only one branch runs per call, so it
            ' always starts empty.
            Dim oStrBuild As New System.Text.StringBuilder()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Tax Rule data to the database.")

            If TaxRuleRef.IsNew Then

                oConn.ConnectionString = BillingData.GetInstance().GetConnStr()

                Try
                    'Build up params for logging in case of failure
                    oStrBuild.AppendFormat("(@AccountId: {0}, @Name: {1}, ", TaxRuleRef.AccountId, TaxRuleRef.Name)
                    ' The log line covers only some of the arguments sent; TaxRuleType and
                    ' CountryCode are passed to the procedure but not logged.
                    oStrBuild.AppendFormat("@HasTaxCode: {0}, @TaxBandId: {1}, ", TaxRuleRef.HasTaxCode, TaxRuleRef.TaxBandId)
                    ' Ticks are logged so that the logged value matches what is sent to the
                    ' database.
                    oStrBuild.AppendFormat("@CreationDate: {0})", TaxRuleRef.CreationDateUTC.Ticks)

                    oConn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TaxRuleAdd with parameters {0}.", oStrBuild.ToString()))
                    ' The enum values are narrowed with CByte for the procedure's byte parameters;
                    ' an enum value above 255 would raise an OverflowException, which is not an
                    ' SqlException and so is not caught here. The new id comes back through the
                    ' ByRef iTaxRuleId.
                    iResult = BillingDB.Billing_TaxRuleAdd(oConn, TaxRuleRef.AccountId, TaxRuleRef.Name, CByte(TaxRuleRef.HasTaxCode), TaxRuleRef.TaxBandId, CByte(TaxRuleRef.TaxRuleType), TaxRuleRef.CountryCode, TaxRuleRef.CreationDateUTC.Ticks, iTaxRuleId, iReturnCode)

                    If iResult = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleAdd executed successfully.")
                        oRes.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleAdd")
                        ' The database-assigned id is given to the caller through the Result's
                        ' integer value.
                        oRes.SetInteger(iTaxRuleId)
                        ' Clearing both flags makes later Save calls take the update path, and
                        ' only after further changes.
                        TaxRuleRef.IsNew = False
                        TaxRuleRef.IsDirty = False
                    End If
                Catch ex As SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleAdd failed with the following exceptions...")
                    oRes.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleAdd")

                    For Each oError As SqlError In ex.Errors

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))

                    Next

                    oRes.AdvancedErrors = String.Format("An exception occurred while attempting to add a Tax Rule: {0}", ex.StackTrace)

                Finally

                    If oConn.State = ConnectionState.Open Then
                        oConn.Close()
                        oConn.Dispose()
                    End If

                End Try
            Else
                ' A rule that is not new is written only when something has marked it dirty.
                If TaxRuleRef.IsDirty Then

                    oConn.ConnectionString = BillingData.GetInstance().GetConnStr()


                    Try
                        'Build up params for logging in case of failure
                        oStrBuild.AppendFormat("(@TaxRuleId: {0}, @AccountId: {1}, ", TaxRuleRef.TaxRuleId, TaxRuleRef.AccountId)
                        oStrBuild.AppendFormat("@Name: {0}, ", TaxRuleRef.Name)
                        oStrBuild.AppendFormat("@HasTaxCode: {0}, ", TaxRuleRef.HasTaxCode)
                        ' The value logged under @CreationDate is the LastModifiedDateUTC tick
                        ' count, which is the timestamp the update procedure receives.
                        oStrBuild.AppendFormat("@TaxBandId: {0}, @CreationDate: {1})", TaxRuleRef.TaxBandId, TaxRuleRef.LastModifiedDateUTC.Ticks)

                        oConn.Open()

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_TaxRuleUpdate with parameters {0}.", oStrBuild.ToString()))
                        ' The update sends LastModifiedDateUTC and never CreationDateUTC, so
                        ' whatever sets the modification time must do so before Save is called.
                        iResult = BillingDB.Billing_TaxRuleUpdate(oConn, TaxRuleRef.TaxRuleId, TaxRuleRef.AccountId, TaxRuleRef.Name, CByte(TaxRuleRef.HasTaxCode), TaxRuleRef.TaxBandId, CByte(TaxRuleRef.TaxRuleType), TaxRuleRef.CountryCode, TaxRuleRef.LastModifiedDateUTC.Ticks, iReturnCode)

                        If iResult = 0 Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleUpdate executed successfully.")
                            oRes.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleUpdate")
                            ' The Result's integer holds the existing id, so callers of both
                            ' branches can read an id the same way.
                            oRes.SetInteger(TaxRuleRef.TaxRuleId)
                            TaxRuleRef.IsNew = False
                            TaxRuleRef.IsDirty = False
                        End If
                    Catch ex As SqlException

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_TaxRuleUpdate failed with the following exceptions...")
                        oRes.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleUpdate")

                        For Each oError As SqlError In ex.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))
                        Next

                        oRes.AdvancedErrors = String.Format("An exception occurred while attempting to update a Tax Rule: {0}, {1}", ex.Message, ex.StackTrace)

                    Finally

                        If oConn.State = ConnectionState.Open Then
                            oConn.Close()
                            oConn.Dispose()
                        End If
                    End Try
                End If
            End If

            Return oRes

        End Function

        ''' <summary>
        ''' Deletes the database row for the rule's id. The TaxRule object passed in is not changed,
        ''' so it keeps its id and flags, and a deleted id is reported back through the Result's
        ''' integer.
        ''' </summary>
        Friend Function Delete(ByRef TaxRuleRef As TaxRule) As Result

            Dim iResult, iReturnCode As Integer
            Dim oRes As New Result
            Dim oConn As New SqlConnection

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Tax Rule from the database.")

            oConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                oConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_TaxRuleDelete with parameters (@TaxRuleId: {0}).", TaxRuleRef.TaxRuleId))
                ' Only TaxRuleId is sent to the procedure; every other field of the rule is
                ' ignored here.
                iResult = BillingDB.Billing_TaxRuleDelete(oConn, TaxRuleRef.TaxRuleId, iReturnCode)

                If iResult = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TaxRuleDelete executed successfully.")
                    oRes.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleDelete")
                    ' The deleted id is echoed back through the Result's integer, as Save does
                    ' with its id.
                    oRes.SetInteger(TaxRuleRef.TaxRuleId)
                End If
            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_TaxRuleDelete failed with the following exceptions...")
                oRes.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleDelete")

                For Each oError As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))

                Next

                oRes.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Tax Rule: {0} - {1}", ex.Message, ex.StackTrace)

            Finally

                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End Try

            Return oRes

        End Function

        ''' <summary>
        ''' Finds the account's rule that applies to a county within a country, filling TaxRuleRef
        ''' from the first row. When nothing matches, TaxRuleRef is left as passed in and the Result
        ''' still reports success. Its log text and failure details use the name Billing_TaxRuleGet
        ''' even though the wrapper called is Billing_TaxRuleForCountyGet.
        ''' </summary>
        Friend Function GetTaxRuleForCounty(ByVal AccountId As Integer, ByVal CountyCode As String, ByVal CountryCode As String, ByRef TaxRuleRef As TaxRule) As Result

            Dim iResult As Integer
            Dim oRes As New Result
            Dim oConn As New SqlConnection
            Dim oDataReader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCounty", "Attempting to retrieve a Tax Rule from the database.")

            oConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                oConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCounty", String.Format("Executing stored procedure Billing_TaxRuleGet with parameters (@AccountId {0}, @CountyCode: {1}, @CountryCode: {2}).", AccountId, CountyCode, CountryCode))
                ' The county and the country code are both passed, so the same county code can
                ' resolve differently under different countries.
                iResult = BillingDB.Billing_TaxRuleForCountyGet(oConn, AccountId, CountyCode, CountryCode, oDataReader)

                If iResult = 0 Then
                    ' Only the first matching row is used, so if several rules match, whichever
                    ' the procedure returns first wins.
                    If oDataReader.Read() Then
                        TaxRuleRef = New TaxRule(CInt(oDataReader.Item("TaxRuleId")), CInt(oDataReader.Item("AccountId")), CStr(oDataReader.Item("Name")), CByte(oDataReader.Item("HasTaxCode")), CInt(oDataReader.Item("TaxBandId")), CByte(oDataReader.Item("CountryOrCounty")), CStr(oDataReader.Item("CountryCode")), New DateTime(CLng(oDataReader.Item("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(oDataReader.Item("LastModifiedDate")), DateTimeKind.Utc))
                    End If

                    oDataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCounty", "The stored procedure Billing_TaxRuleGet executed successfully.")
                    oRes.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleGet")
                End If
            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCounty", "The stored procedure Billing_TaxRuleGet failed with the following exceptions...")
                oRes.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleGet")

                For Each oError As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCounty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))

                Next

                ' Unlike GetTaxRule, the failure details include the exception message as well as
                ' the stack trace.
                oRes.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rule For County {0}): {1}, {2}", CountyCode, ex.Message, ex.StackTrace)

            Finally
                If Not oDataReader Is Nothing Then oDataReader.Dispose()

                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End Try

            Return oRes

        End Function

        ''' <summary>
        ''' Finds the account's rule for a country alone, with the same first-row,
        ''' leave-unchanged-on-no-match behaviour as the county lookup. A caller that wants a county
        ''' rule with a country fallback must call the two methods itself, since neither calls the
        ''' other.
        ''' </summary>
        Friend Function GetTaxRuleForCountry(ByVal AccountId As Integer, ByVal CountryCode As String, ByRef TaxRuleRef As TaxRule) As Result

            Dim iResult As Integer
            Dim oRes As New Result
            Dim oConn As New SqlConnection
            Dim oDataReader As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCountry", "Attempting to retrieve a Tax Rule from the database.")

            oConn.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                oConn.Open()

                ' The country code is logged under the label @CountyCode, so read this log line as
                ' carrying the country code.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCountry", String.Format("Executing stored procedure Billing_TaxRuleGet with parameters (@AccountId {0}, @CountyCode: {1}).", AccountId, CountryCode))
                iResult = BillingDB.Billing_TaxRuleForCountryGet(oConn, AccountId, CountryCode, oDataReader)

                If iResult = 0 Then
                    ' An empty result leaves TaxRuleRef untouched, and the Result still reports
                    ' success.
                    If oDataReader.Read() Then
                        TaxRuleRef = New TaxRule(CInt(oDataReader.Item("TaxRuleId")), CInt(oDataReader.Item("AccountId")), CStr(oDataReader.Item("Name")), CByte(oDataReader.Item("HasTaxCode")), CInt(oDataReader.Item("TaxBandId")), CByte(oDataReader.Item("CountryOrCounty")), CStr(oDataReader.Item("CountryCode")), New DateTime(CLng(oDataReader.Item("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(oDataReader.Item("LastModifiedDate")), DateTimeKind.Utc))
                    End If

                    oDataReader.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCountry", "The stored procedure Billing_TaxRuleGet executed successfully.")
                    oRes.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleGet")
                End If
            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCountry", "The stored procedure Billing_TaxRuleGet failed with the following exceptions...")
                oRes.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxRuleGet")

                For Each oError As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetTaxRuleForCountry", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oError.Procedure, oError.Number, oError.Message))

                Next

                oRes.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Tax Rule For Country {0}): {1}, {2}", CountryCode, ex.Message, ex.StackTrace)

            Finally

                ' The reader is disposed here as well as closed in the Try, so it is released even
                ' when Read throws.
                If Not oDataReader Is Nothing Then oDataReader.Dispose()

                ' A connection that never opened is neither closed nor disposed in this block.
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                    oConn.Dispose()
                End If
            End Try

            Return oRes

        End Function

    End Class

End Namespace
