' Creates, reads, saves and deletes extra-feature promotions in the billing database, handing
' every outcome back as a Result rather than throwing for SQL errors. Callers reach the single
' shared instance through GetInstance. Create builds a promotion in memory, flags it as new and
' hands it to the promotion's own Save. The engine's Save uses the object's IsNew and IsDirty
' flags to choose between the add and update stored procedures. Each database method opens its own
' connection, calls one BillingDB wrapper and maps its return value and any SqlException onto the
' Result, closing the connection in a Finally block.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Core.Enumerators
Imports System.Data.SqlClient
Imports System.Text

Namespace Billing
    ''' <summary>
    ''' Single shared engine with no per-call state; every database method builds and closes its own
    ''' connection, so calls do not depend on one another.
    ''' </summary>
    Friend NotInheritable Class ExtraFeaturePromotionEngine

#Region "Fields"
        ''' <summary>
        ''' Cached instance, filled on the first GetInstance call and reused after that.
        ''' </summary>
        Private Shared _engine As ExtraFeaturePromotionEngine
        Private Const ClassName As String = "ExtraFeaturePromotionEngine"
#End Region

#Region "Constructors"

        ''' <summary>
        ''' Private so that instances come only from GetInstance.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region "Getters/Setters"
        ''' <summary>
        ''' Lazily creates the engine on the first call and returns the same object on every later
        ''' call.
        ''' </summary>
        Friend Shared Function GetInstance() As ExtraFeaturePromotionEngine
            If _engine Is Nothing Then
                _engine = New ExtraFeaturePromotionEngine()
            End If
            Return _engine
        End Function

#End Region

#Region "Public Members"
        ''' <summary>
        ''' Builds a new promotion from the given values and persists it through the promotion's own
        ''' Save, returning that Result. The promotion is assigned to ExtraFeaturePromotionRef
        ''' before saving, so the caller gets the object even when the save fails.
        ''' </summary>
        Friend Function Create(ByVal PromotionCode As String, ByVal AccountId As Integer, ByVal ExtraFeatureId As Integer, ByVal Description As String, ByVal MoneyWorth As Decimal, ByVal PercentageWorth As Decimal, ByVal IsAvailableOnSetup As Boolean, ByVal IsAvailableOnRecurrence As Boolean, ByVal IsAvailable As Boolean, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal MinimumSpend As Decimal, ByVal MaximumUsagePerAccount As Integer, ByVal MaximumUsage As Integer, ByVal DurationType As Integer, ByVal Duration As Integer, ByVal Interval As Core.Enumerators.CostIntervalTypeEnum, ByRef ExtraFeaturePromotionRef As ExtraFeaturePromotion) As Result
            Dim result As Result = Nothing

            ' A single timestamp is used for both the creation and last-modified dates, so a new
            ' promotion starts with the two equal.
            Dim dtBlank As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Extra Feature Promotion.")

            Try
                ' The constructor takes ExtraFeatureId before AccountId, the reverse of this
                ' method's parameter order, so the arguments are swapped here on purpose. Keep
                ' this order if either signature changes.
                ExtraFeaturePromotionRef = New ExtraFeaturePromotion( _
                   PromotionCode, _
                   ExtraFeatureId, _
                   AccountId, _
                   Description, _
                   MoneyWorth, _
                   PercentageWorth, _
                   IsAvailableOnSetup, _
                   IsAvailableOnRecurrence, _
                   IsAvailable, _
                   AvailableStartDate, _
                   AvailableEndDate, _
                   MinimumSpend, _
                   MaximumUsagePerAccount, _
                   MaximumUsage, _
                   dtBlank, _
                   dtBlank, _
                   DurationType, _
                   Duration, _
                   Interval)

                ' Marking the object as new makes the save path take the add branch instead of the
                ' update branch.
                ExtraFeaturePromotionRef.IsNew = True

                result = ExtraFeaturePromotionRef.Save()

                ' The outcome is only logged here; the Result from Save is returned unchanged
                ' either way.
                If result.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Successfully created Extra Feature Promotion {0} for Extra Feature Id {1}.", _
                    ExtraFeaturePromotionRef.PromotionCode, ExtraFeaturePromotionRef.ExtraFeatureId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Failed to create Extra Feature Promotion {0} for Extra Feature Id {1}.", PromotionCode, _
                    ExtraFeatureId))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                       String.Format("The exception {0} occurred while attempting to create an Extra Feature Promotion.", _
                      ex.Message))

                ' A fresh Result replaces whatever Save may have returned, and it carries response
                ' code 1, which is used only on this generic exception path.
                result = New Result

                result.SetResponse(ResponseStatus.Failure, _
                  1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

                result.AdvancedErrors = String.Format( _
                 "The following exception occurred while attempting to create an Extra Feature Promotion: {0}.", _
                 ex.StackTrace)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Loads at most one promotion matched by code, account and extra feature into
        ''' ExtraFeaturePromotionRef. If the procedure returns no rows, the reference is left as the
        ''' caller passed it, yet the result is still Success. Only SqlException is caught; any
        ''' other exception propagates after the Finally block has released the reader and the
        ''' connection.
        ''' </summary>
        Friend Function GetPromotion(ByVal PromotionCode As String, ByVal AccountId As Integer, ByVal ExtraFeatureId As Integer, ByRef ExtraFeaturePromotionRef As ExtraFeaturePromotion) As Result
            Dim result As New Result

            Dim cn As New SqlConnection
            ' Starts as Nothing because the BillingDB wrapper fills it through its last argument;
            ' the Finally block checks for Nothing before disposing it.
            Dim rdr As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", _
                   "Attempting to retrieve an Extra Feature Promotion from the database.")

            ' Connection details come from the shared BillingData instance each time, so each call
            ' uses its own connection.
            cn.ConnectionString = BillingData.GetInstance().GetConnStr

            Try
                cn.Open()

                ' Only the promotion code goes into the log, although the account and
                ' extra-feature ids are also passed to the procedure.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", _
                     String.Format("Executing stored procedure Billing_ExtraFeaturePromotionGet with parameters " & _
                     "(@PromotionCode: {0}).", _
                     PromotionCode))

                Dim ret As Integer = BillingDB.Billing_ExtraFeaturePromotionGet( _
                     cn, PromotionCode, AccountId, ExtraFeatureId, rdr)

                ' Success is set only when the wrapper returns 0. For any other value, no
                ' SetResponse call is made and the fresh Result is returned as constructed.
                If ret = 0 Then
                    ' A single Read means that if the procedure returns several rows, only the
                    ' first is used.
                    If rdr.Read Then
                        ' Columns are passed as Object values with no null checks, so the
                        ' conversion to the constructor's parameter types happens at run time; a
                        ' database null in any column would fail there. IsEnabled feeds the
                        ' constructor position that Create fills from IsAvailable.
                        ExtraFeaturePromotionRef = New ExtraFeaturePromotion( _
                         rdr("PromotionCode"), _
                         rdr("ExtraFeatureId"), _
                         rdr("AccountId"), _
                         rdr("Description"), _
                         rdr("MoneyWorth"), _
                         rdr("PercentageWorth"), _
                         rdr("IsAvailableOnSetup"), _
                         rdr("IsAvailableOnRecurrence"), _
                         rdr("IsEnabled"), _
                         rdr("AvailableStartDate"), _
                         rdr("AvailableEndDate"), _
                         rdr("MinimumSpend"), _
                         rdr("MaximumUsagePerAccount"), _
                         rdr("MaximumUsage"), _
                         New Date(rdr("CreationDate"), DateTimeKind.Utc), _
                         New Date(rdr("LastModifiedDate"), DateTimeKind.Utc), _
                        rdr("DurationType"), _
                        rdr("Duration"), _
                        CType(rdr("Interval"), Core.Enumerators.CostIntervalTypeEnum))
                    End If

                    rdr.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", _
                     "The stored procedure Billing_ExtraFeaturePromotionGet executed successfully.")

                    ' Response code 2 marks success in every method of this engine, and the
                    ' procedure name is passed as extra detail.
                    result.SetResponse(ResponseStatus.Success, 2, _
                     "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                     "storedprocedurename=Billing_ExtraFeaturePromotionGet")
                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", _
                 "The stored procedure Billing_ExtraFeaturePromotionGet failed with the following exceptions...")

                ' Response code 3 marks a SqlException failure in every database method here.
                result.SetResponse(ResponseStatus.Failure, 3, _
                 "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                 "storedprocedurename=Billing_ExtraFeaturePromotionGet")

                ' Each SqlError is logged separately, because one SqlException can carry several
                ' server messages.
                For Each oError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotion", _
                     String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                     oError.Procedure, oError.Number, oError.Message))
                Next

                ' AdvancedErrors holds the stack trace, not the SQL messages; those only reach the
                ' log above.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to " & _
                 "retrieve Extra Feature Promotion: {0}: {1}", _
                 PromotionCode, ex.StackTrace)

            Finally
                ' The reader is disposed even when it was already closed in the Try block, and it
                ' stays Nothing if the procedure call threw before assigning it.
                If Not rdr Is Nothing Then
                    rdr.Dispose()
                End If

                ' Close and Dispose run only if the connection is still open, so a connection that
                ' failed to open is not explicitly disposed here.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Appends every promotion returned for the extra feature and account to the caller's
        ''' collection, which must already exist. Existing items are kept, so calling twice with the
        ''' same collection adds the rows twice. An empty result set still returns Success with
        ''' nothing added.
        ''' </summary>
        Friend Function GetPromotions(ByVal ExtraFeatureId As Integer, ByVal AccountId As Integer, ByRef ExtraFeaturePromotionsRef As ExtraFeaturePromotionCollection) As Result
            Dim result As New Result

            Dim cn As New SqlConnection
            Dim rdr As IDataReader = Nothing
            Dim oExtraFeaturePromotion As ExtraFeaturePromotion = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", _
                   "Attempting to retrieve Extra Feature Promotions from the database.")

            cn.ConnectionString = BillingData.GetInstance().GetConnStr

            Try
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", _
                     String.Format("Executing stored procedure Billing_ExtraFeaturePromotionsGet with parameters " & _
                     "(@ExtraFeatureId: {0}, @AccountId: {1}).", _
                     ExtraFeatureId, AccountId))

                Dim ret As Integer = BillingDB.Billing_ExtraFeaturePromotionsGet( _
                         cn, ExtraFeatureId, AccountId, rdr)

                ' As in GetPromotion, a nonzero return leaves the Result without any response set.
                If ret = 0 Then
                    'we need to loop for each promotion now
                    While rdr.Read
                        ' Each row becomes a new object built exactly as in GetPromotion; a
                        ' conversion error on one row stops the loop, and rows already added stay
                        ' in the collection.
                        oExtraFeaturePromotion = New ExtraFeaturePromotion( _
                         rdr("PromotionCode"), _
                         rdr("ExtraFeatureId"), _
                         rdr("AccountId"), _
                         rdr("Description"), _
                         rdr("MoneyWorth"), _
                         rdr("PercentageWorth"), _
                         rdr("IsAvailableOnSetup"), _
                         rdr("IsAvailableOnRecurrence"), _
                         rdr("IsEnabled"), _
                         rdr("AvailableStartDate"), _
                         rdr("AvailableEndDate"), _
                         rdr("MinimumSpend"), _
                         rdr("MaximumUsagePerAccount"), _
                         rdr("MaximumUsage"), _
                         New Date(rdr("CreationDate"), DateTimeKind.Utc), _
                         New Date(rdr("LastModifiedDate"), DateTimeKind.Utc), _
                        rdr("DurationType"), _
                        rdr("Duration"), _
                        CType(rdr("Interval"), Core.Enumerators.CostIntervalTypeEnum))

                        ' A null collection passed in would throw here, and that is not a
                        ' SqlException, so it propagates out of the method.
                        ExtraFeaturePromotionsRef.Add(oExtraFeaturePromotion)
                    End While

                    rdr.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", _
                     "The stored procedure Billing_ExtraFeaturePromotionsGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, _
                     "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                     "storedprocedurename=Billing_ExtraFeaturePromotionsGet")
                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", _
                 "The stored procedure Billing_ExtraFeaturePromotionsGet failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Failure, 3, _
                 "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                 "storedprocedurename=Billing_ExtraFeaturePromotionsGet")

                For Each oError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPromotions", _
                     String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                     oError.Procedure, oError.Number, oError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to " & _
                 "retrieve Promotions for Extra Feature Id: {0}: {1}", _
                 ExtraFeatureId, ex.StackTrace)

            Finally
                If Not rdr Is Nothing Then
                    rdr.Dispose()
                End If

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Persists a promotion by insert when IsNew is set, otherwise by update when IsDirty is
        ''' set. If neither flag is set, nothing is sent and a Result with no response set is
        ''' returned. IsNew is checked first, so an object flagged as both is inserted.
        ''' </summary>
        Friend Function Save(ByRef ExtraFeatureRef As ExtraFeaturePromotion) As Result
            Dim result As New Result

            Dim cn As New SqlConnection
            ' Receives the row count from both the add and the update wrappers; the value is never
            ' checked, so success depends only on the return code.
            Dim nRowsInserted As Integer
            ' Text for the log line only, listing the parameters that are actually sent.
            Dim sb As New StringBuilder

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
             ClassName, "Save", _
             "Attempting to save Extra Feature Promotion data to the database.")

            ' Only the code, account id, extra feature id and the two availability flags are sent
            ' to the add procedure. Worth, dates, limits, duration and interval are not passed by
            ' this call.
            If ExtraFeatureRef.IsNew Then
                cn.ConnectionString = BillingData.GetInstance().GetConnStr

                Try
                    sb.AppendFormat("(@PromotionCode: {0}, @AccountId: {1}, ", ExtraFeatureRef.PromotionCode, ExtraFeatureRef.AccountId)
                    sb.AppendFormat("@ExtraFeatureId: {0}, @IsAvailableOnSetup: {1}, ", ExtraFeatureRef.ExtraFeatureId, ExtraFeatureRef.IsAvailableOnSetup)
                    sb.AppendFormat("@IsAvailableOnRecurrence: {0})", ExtraFeatureRef.IsAvailableOnRecurrence)

                    cn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                     String.Format("Executing stored procedure Billing_ExtraFeaturePromotionAdd with parameters {0}.", sb.ToString))

                    Dim ret As Integer = BillingDB.Billing_ExtraFeaturePromotionAdd( _
                     cn, _
                     ExtraFeatureRef.PromotionCode, _
                     ExtraFeatureRef.AccountId, _
                     ExtraFeatureRef.ExtraFeatureId, _
                     ExtraFeatureRef.IsAvailableOnSetup, _
                     ExtraFeatureRef.IsAvailableOnRecurrence, _
                     nRowsInserted)

                    If ret = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure Billing_ExtraFeaturePromotionAdd executed successfully.")

                        result.SetResponse(ResponseStatus.Success, _
                        2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=Billing_ExtraFeaturePromotionAdd")

                        ' Both flags are cleared only on a zero return code. On a nonzero code or
                        ' a SQL error they stay set, so a later Save tries the same operation
                        ' again.
                        ExtraFeatureRef.IsNew = False
                        ExtraFeatureRef.IsDirty = False
                    End If

                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure Billing_ExtraFeaturePromotionAdd failed with the following exceptions...")

                    result.SetResponse(ResponseStatus.Failure, _
                    3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                       "Generic", _
                       "storedprocedurename=Billing_ExtraFeaturePromotionAdd")

                    For Each oError As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                         String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                         oError.Procedure, oError.Number, oError.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add an " & _
                      "Extra Feature Promotion: {0}", ex.StackTrace)

                Finally
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try

            ElseIf ExtraFeatureRef.IsDirty Then
                cn.ConnectionString = BillingData.GetInstance().GetConnStr

                Try
                    sb.AppendFormat("(@PromotionCode: {0}, @AccountId: {1}, ", ExtraFeatureRef.PromotionCode, ExtraFeatureRef.AccountId)
                    sb.AppendFormat("@ExtraFeatureId: {0}, @IsAvailableOnSetup: {1}, ", ExtraFeatureRef.ExtraFeatureId, ExtraFeatureRef.IsAvailableOnSetup)
                    sb.AppendFormat("@IsAvailableOnRecurrence: {0})", ExtraFeatureRef.IsAvailableOnRecurrence)

                    cn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                     String.Format("Executing stored procedure Billing_PromotionUpdate with parameters {0}.", sb.ToString))

                    Dim ret As Integer = BillingDB.Billing_ExtraFeaturePromotionUpdate( _
                      cn, _
                      ExtraFeatureRef.PromotionCode, _
                     ExtraFeatureRef.AccountId, _
                     ExtraFeatureRef.ExtraFeatureId, _
                     ExtraFeatureRef.IsAvailableOnSetup, _
                     ExtraFeatureRef.IsAvailableOnRecurrence, _
                     nRowsInserted)

                    If ret = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                         "The stored procedure Billing_ExtraFeaturePromotionUpdate executed successfully.")

                        result.SetResponse(ResponseStatus.Success, _
                         2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                         "Generic", _
                         "storedprocedurename=Billing_ExtraFeaturePromotionUpdate")

                        ' Clearing IsNew here has no effect, since this branch runs only when it
                        ' is already False, but it keeps both branches leaving the object in the
                        ' same clean state.
                        ExtraFeatureRef.IsNew = False
                        ExtraFeatureRef.IsDirty = False
                    End If

                Catch ex As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                     "The stored procedure Billing_ExtraFeaturePromotionUpdate failed with the following exceptions...")

                    result.SetResponse(ResponseStatus.Failure, _
                     3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                     "Generic", _
                     "storedprocedurename=Billing_ExtraFeaturePromotionUpdate")

                    For Each oError As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                         String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                         oError.Procedure, oError.Number, oError.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update an " & _
                     "Extra Feature Promotion: {0}", ex.StackTrace)

                Finally
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try
            End If

            Return result
        End Function

        ''' <summary>
        ''' Deletes the row identified by the object's promotion code, account id and extra feature
        ''' id. The in-memory object is not changed or flagged afterwards.
        ''' </summary>
        Friend Function Delete(ByRef ExtraFeaturePromotionRef As ExtraFeaturePromotion) As Result
            Dim result As New Result

            Dim cn As New SqlConnection
            ' Filled by the wrapper but never read, so a delete that matches no row still reports
            ' Success when the return code is 0.
            Dim nRowsAffected As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an " & _
             "Extra Feature Promotion from the database.")

            cn.ConnectionString = BillingData.GetInstance().GetConnStr

            Try
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                 String.Format("Executing stored procedure Billing_ExtraFeaturePromotionDelete with parameters " & _
                 "(@PromotionCode: {0}, @AccountId: {1}, @ExtraFeatureId: {2}).", _
                 ExtraFeaturePromotionRef.PromotionCode, ExtraFeaturePromotionRef.AccountId, ExtraFeaturePromotionRef.ExtraFeatureId))

                Dim ret As Integer = BillingDB.Billing_ExtraFeaturePromotionDelete( _
                 cn, ExtraFeaturePromotionRef.PromotionCode, ExtraFeaturePromotionRef.AccountId, ExtraFeaturePromotionRef.ExtraFeatureId, nRowsAffected)

                ' A nonzero return code leaves the Result without any response set, the same as in
                ' the other database methods.
                If ret = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                     "The stored procedure Billing_ExtraFeaturePromotionDelete executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, _
                     "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                     "storedprocedurename=Billing_ExtraFeaturePromotionDelete")
                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                 "The stored procedure Billing_ExtraFeaturePromotionDelete failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Failure, 3, _
                 "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                 "storedprocedurename=Billing_ExtraFeaturePromotionDelete")

                For Each oError As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                     String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                     oError.Procedure, oError.Number, oError.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to " & _
                 "delete an Extra Feature Promotion: {0}", ex.StackTrace)

            Finally
                ' Runs whether or not the procedure threw, so the connection opened above is
                ' released on every path that opened it.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try

            Return result
        End Function

#End Region

    End Class

End Namespace
