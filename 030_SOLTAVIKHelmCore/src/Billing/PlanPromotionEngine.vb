' Wraps database access for plan promotions behind one shared engine instance that callers reach
' through GetInstance. Create builds a PlanPromotion that uses the current UTC time as both its
' creation and last-modified stamps, flags it as new and asks it to save itself. Save then picks
' the add or update stored procedure from the object's IsNew and IsDirty flags. GetPromotion and
' GetPromotions run read procedures and rebuild objects column by column from the returned reader,
' while Delete removes a record by code, account and plan. Each database method opens its own
' connection from the billing data connection string, takes a zero return from the BillingDB call
' as success, and turns a SqlException into a failed Result.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text

Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response

Namespace Billing
    ''' <summary>
    ''' An engine class that handles all database interaction for Plan Promotions. This is an inner-only class.
    ''' </summary>
    Friend NotInheritable Class PlanPromotionEngine
        ''' <summary>
        ''' Created on the first GetInstance call and then returned by all later GetInstance calls.
        ''' </summary>
        Private Shared _engine As PlanPromotionEngine
        ''' <summary>
        ''' Passed as the class argument of every log call in this engine.
        ''' </summary>
        Private Const ClassName As String = "PlanPromotionEngine"

        ' Singleton - private constructor.
        Private Sub New()
            ' Runs only when GetInstance finds no existing instance, so this entry is logged when
            ' the shared object is first built.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                  ClassName, _
                                  "Constructor", _
                                  "Creating a new object instance.")

        End Sub

        ''' <summary>
        ''' Returns a static instance of the PlanPromotionEngine object
        ''' </summary>
        ''' <returns>PlanPromotionEngine</returns>
        Friend Shared Function GetInstance() As PlanPromotionEngine
            ' The instance is built on the first call only and later calls return the same object.
            ' The engine keeps no instance fields, so the shared object carries no per-call state.
            If _engine Is Nothing Then
                _engine = New PlanPromotionEngine
            End If
            return _engine
        End Function

        ''' <summary>
        ''' Create a new Plan Promotion object.
        ''' </summary>
        ''' <param name="PromotionCode">The promotion code associated with the promotion.</param>
        ''' <param name="AccountId">The AccountId associated with the promotion.</param>
        ''' <param name="PlanId">The PlanId associated with the promotion.</param>
        ''' <param name="Description">The description for the promotion.</param>
        ''' <param name="MoneyWorth">The monetary worth.</param>
        ''' <param name="PercentageWorth">The percentage worth.</param>
        ''' <param name="IsAvailableOnSetup">Flag - if true the promotion is available during setup.</param>
        ''' <param name="IsAvailableOnRecurrence">Flag - if true the promotion is available during recurrence.</param>
        ''' <param name="IsAvailable">Flag - if true the promotion is marked as available.</param>
        ''' <param name="AvailableStartDate">The date on which the promotion is available.</param>
        ''' <param name="AvailableEndDate">The date on which the promotion ceases being available.</param>
        ''' <param name="MinimumSpend">The minimum cost of the initial purchase.</param>
        ''' <param name="MaximumUsagePerAccount">The number of times an Account may use this promotion.</param>
        ''' <param name="MaximumUsage">The number of times this promotion may be used.</param>
        ''' <param name="DurationType">The duration type.</param>
        ''' <param name="Duration">The number of intervals or months for which a recurring charge will be credited.</param>
        ''' <param name="Interval">The interval or billing period.</param>
        ''' <param name="PlanPromotionRef">A reference to a PlanPromotion object. This will hold the new object if the method is successful.</param>
        ''' <returns>Result</returns>
        Friend Function Create(byVal PromotionCode As String, _
                               ByVal AccountId As Integer, _
                               ByVal PlanId As Integer, _
                               ByVal Description As String, _
                               ByVal MoneyWorth As Decimal, _
                               ByVal PercentageWorth As Decimal, _
                               ByVal IsAvailableOnSetup As Boolean, _
                               ByVal IsAvailableOnRecurrence As Boolean, _
                               ByVal IsAvailable As Boolean, _
                               ByVal AvailableStartDate As Long, _
                               ByVal AvailableEndDate As Long, _
                               ByVal MinimumSpend As Decimal, _
                               ByVal MaximumUsagePerAccount As Integer, _
                               ByVal MaximumUsage As Integer, _
                               ByVal DurationType As Integer, _
                               ByVal Duration As Integer, _
                               ByVal Interval As CostIntervalTypeEnum, _
                               byref PlanPromotionRef As PlanPromotion) As Result

            ' Stays Nothing until Save returns or the catch block builds a failure Result, so both
            ' paths assign it before the return.
            Dim tmpResult As Result = Nothing
            ' Read once so that the creation and last-modified stamps passed to the constructor
            ' are identical. It is in UTC to match the DateTimeKind.Utc values built when records
            ' are read back.
            Dim CreationDate As DateTime = DateTime.UtcNow

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                  ClassName, _
                                  "Create", _
                                  "Attempting to create a Plan Promotion.")
            Try
                ' Both date stamps receive CreationDate. The argument order, with IsAvailable
                ' ninth and the start and end values as raw Long, matches the order GetPromotion
                ' uses when it rebuilds objects from columns.
                PlanPromotionRef = New PlanPromotion(PromotionCode, AccountId, PlanId, Description, MoneyWorth, PercentageWorth, IsAvailableOnSetup, IsAvailableOnRecurrence, IsAvailable, AvailableStartDate, AvailableEndDate, MinimumSpend, MaximumUsagePerAccount, MaximumUsage, CreationDate, CreationDate, DurationType, Duration, Interval)
                ' The engine's Save takes the Billing_PlanPromotionAdd branch only when IsNew is
                ' True, so this flag must be set before a freshly built object is saved.
                PlanPromotionRef.IsNew = True

                ' If everything checks out save the data.
                tmpResult = PlanPromotionRef.Save

                ' Only the logging differs between branches. tmpResult is returned unchanged
                ' either way, so the caller sees Save's own status and codes.
                If tmpResult.Status = ResponseStatus.Success Then
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "Create", _
                                          String.Format("Successfully created Plan Promotion {0} for Plan Id {1}.", _
                                                        PlanPromotionRef.PromotionCode, _
                                                        PlanPromotionRef.PlanId))
                Else
                    ' Logs the input arguments rather than the object's properties; both hold the
                    ' same values at this point.
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "Create", _
                                          String.Format("Failed to create Plan Promotion {0} for Plan Id {1}.", _
                                                        PromotionCode, _
                                                        PlanId))
                End If

            Catch ex As Exception
                ' Catches any exception, including one from the PlanPromotion constructor or from
                ' its Save, so failures in the Try block reach the caller as a failed Result. If
                ' Save threw, PlanPromotionRef already holds the unsaved new object.
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "Create", _
                                      String.Format("The exception {0} occurred while attempting to create a Plan Promotion.", _
                                                    ex.Message))

                ' A fresh Result replaces anything Save returned. Code 1 separates this path from
                ' codes 2 and 3, which the database methods use for success and SQL failure.
                tmpResult = New Result
                tmpResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' AdvancedErrors receives the stack trace, while the exception message goes only
                ' to the log above.
                tmpResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Promotion: {0}.", ex.StackTrace)
            End Try

            Return tmpResult
        End Function

        ''' <summary>
        ''' Returns a Plan Promotion from the database.
        ''' </summary>
        ''' <param name="PromotionCode">The promotion code of the Plan Promotion to retrieve.</param>
        ''' <param name="PlanId">The PlanId of the Plan Promotion to retrieve.</param>
        ''' <param name="AccountId">The AccountId of the Plan Promotion to retrieve.</param>
        ''' <param name="PlanPromotionRef">A reference to a PlanPromotion object in which to store the results of the query.</param>
        ''' <returns>Result</returns>
        Friend Function GetPromotion(byVal PromotionCode As String, _
                                     ByVal PlanId As Integer, _
                                     ByVal AccountId As Integer, _
                                     byref PlanPromotionRef As PlanPromotion) As Result

            ' Starts with no response set. It receives a status only when the BillingDB call
            ' returns zero or a SqlException is caught, so any other return value comes back as
            ' this untouched Result.
            Dim tmpResult As New Result
            Dim Conn As New SqlClient.SqlConnection
            ' Starts as Nothing so the Finally block can tell whether the BillingDB call ever
            ' handed back a reader.
            Dim Reader As IDataReader = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                  ClassName, _
                                  "GetPromotion", _
                                  "Attempting to retrieve a Plan Promotion from the database.")
            ' The connection string is fetched before the Try, so an exception raised here is
            ' outside the SqlException handler.
            Conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            ' Query the database using the existing Billing_PlanPromotionGet stored procedure.
            Try
                ' Open sits inside the Try, so a connection failure raised as SqlException becomes
                ' a failed Result. The Finally then finds the connection not open and skips
                ' closing it.
                Conn.Open()
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "GetPromotion", _
                                      String.Format("Executing stored procedure Billing_PlanPromotionGet with parameters (@PromotionCode: {0}, @PlanId: {1}, @AccountId: {2}).", _
                                                    PromotionCode, _
                                                    PlanId, _
                                                    AccountId))
                ' Reader is filled by this call and read below. The return value is used as a
                ' status, with zero taken as success.
                Dim RowsAffected As Integer = BillingDB.Billing_PlanPromotionGet(Conn, PromotionCode, PlanId, AccountId, Reader)

                ' A non-zero return skips reading entirely and leaves both PlanPromotionRef and
                ' tmpResult unchanged.
                If RowsAffected = 0 Then
                    ' Should be one record.
                    If Reader.Read Then

                        ' Dates come back as tick counts. For example, a stored 864000000000
                        ' becomes one day after DateTime.MinValue, tagged as UTC to match the
                        ' UtcNow stamps that Create passes in.
                        Dim CreationDate As New DateTime(CType(Reader("CreationDate"), Long), DateTimeKind.Utc)
                        Dim LastModifiedDate As New DateTime(CType(Reader("LastModifiedDate"), Long), DateTimeKind.Utc)

                        ' Each column goes through CType, so a NULL column arrives as DBNull and
                        ' raises InvalidCastException. That exception is not caught by the
                        ' SqlException handler, but the Finally still disposes the reader and
                        ' connection. The IsEnabled column fills the IsAvailable position, and
                        ' only the first row is read.
                        PlanPromotionRef = New PlanPromotion(CType(Reader("PromotionCode"), String), _
                                                            CType(Reader("AccountId"), Integer), _
                                                            CType(Reader("PlanId"), Integer), _
                                                            CType(Reader("Description"), String), _
                                                            CType(Reader("MoneyWorth"), Decimal), _
                                                            CType(Reader("PercentageWorth"), Decimal), _
                                                            CType(Reader("IsAvailableOnSetup"), Boolean), _
                                                            CType(Reader("IsAvailableOnRecurrence"), Boolean), _
                                                            CType(Reader("IsEnabled"), Boolean), _
                                                            CType(Reader("AvailableStartDate"), Long), _
                                                            CType(Reader("AvailableEndDate"), Long), _
                                                            CType(Reader("MinimumSpend"), Decimal), _
                                                            CType(Reader("MaximumUsagePerAccount"), Integer), _
                                                            CType(Reader("MaximumUsage"), Integer), _
                                                            CreationDate, _
                                                            LastModifiedDate, _
                                                            CType(Reader("DurationType"), Integer), _
                                                            CType(Reader("Duration"), Integer), _
                                                            CType(Reader("Interval"), CostIntervalTypeEnum))
                    End If
                    ' Closed here on the success path. When Read finds no row, PlanPromotionRef
                    ' still holds whatever the caller passed in, so a caller must compare it with
                    ' its own starting value to detect a miss.
                    Reader.Close()

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "GetPromotion", _
                                          "The stored procedure Billing_PlanPromotionGet executed successfully.")

                    ' We retrieved the Plan Promotion, do not set as error if one was not retrieved. This needs to be handled elsewhere.
                    tmpResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionGet")
                End If

            Catch SqlEx As SqlClient.SqlException
                ' Only SqlException is handled here. The result is marked failed with code 3
                ' before each SQL error is logged.
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "GetPromotion", _
                                      "The stored procedure Billing_PlanPromotionGet failed with the following exceptions...")
                tmpResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionGet")

                ' One SqlException can carry several errors. Each is logged with its procedure
                ' name and number, so a multi-error failure is not reduced to its first message.
                For Each err As SqlClient.SqlError In SqlEx.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "GetPromotion", _
                                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                        err.Procedure, _
                                                        err.Number, _
                                                        err.Message))
                Next

                ' Includes the promotion code so the failed lookup can be identified from
                ' AdvancedErrors alone.
                tmpResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Plan Promotion: {0}: {1}", PromotionCode, SqlEx.StackTrace)
            Finally
                ' Close DB objects and connections.
                If Reader IsNot Nothing Then Reader.Dispose()

                ' The connection is closed only when it reached the Open state; if Open itself
                ' failed, there is nothing to close.
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                    Conn.Dispose()
                End If
            End Try

            Return tmpResult
        End Function

        ''' <summary>
        ''' Returns a collection of PlanPromotions associated with AccountId or in AccountId's absence the PlanId.
        ''' </summary>
        ''' <param name="PlanId">The PlanId for which to retrieve Promotions.</param>
        ''' <param name="AccountId">The AccountId for which to retrieve Promotions.</param>
        ''' <param name="PlanPromotionsRef">A reference to a PlanPromotionCollection object in which to store the results of the query.</param>
        ''' <returns>Result</returns>
        Friend Function GetPromotions(ByVal PlanId As Integer, _
                                      ByVal AccountId As Integer, _
                                      byref PlanPromotionsRef As PlanPromotionCollection) As Result

            Dim tmpResult As New Result
            Dim Conn As New SqlClient.SqlConnection
            Dim Reader As IDataReader = Nothing
            ' Each row assigns a new object here before it is added, so the entries in the
            ' collection are distinct instances.
            Dim tmpPlanPromotion As PlanPromotion = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                  ClassName, _
                                  "GetPromotions", _
                                  "Attempting to retrieve Plan Promotions from the database.")

            Conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            ' Query the database using the existing Billing_PlanPromotionsGet stored procedure.
            Try
                ' Opened inside the Try so that a connection failure raised as SqlException is
                ' reported like a procedure failure.
                Conn.Open()
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "GetPromotions", _
                                      String.Format("Executing stored procedure Billing_PlanPromotionsGet with parameters (@PlanId: {0}, @AccountId: {1}).", _
                                                    PlanId, _
                                                    AccountId))
                ' Rows for the given plan and account come back through Reader. Which rows match
                ' that pair is decided inside the stored procedure.
                Dim RowsAffected As Integer = BillingDB.Billing_PlanPromotionsGet(Conn, PlanId, AccountId, Reader)

                ' Zero is taken as success, as in GetPromotion. Any other return leaves the
                ' collection untouched and tmpResult with no response set.
                If RowsAffected = 0 Then
                    ' Every row is converted with the same column handling as GetPromotion:
                    ' IsEnabled fills the IsAvailable slot and tick counts become UTC dates.
                    While Reader.Read

                        Dim CreationDate As New DateTime(CType(Reader("CreationDate"), Long), DateTimeKind.Utc)
                        Dim LastModifiedDate As New DateTime(CType(Reader("LastModifiedDate"), Long), DateTimeKind.Utc)

                        tmpPlanPromotion = New PlanPromotion(CType(Reader("PromotionCode"), String), _
                                                       CType(Reader("AccountId"), Integer), _
                                                       CType(Reader("PlanId"), Integer), _
                                                       CType(Reader("Description"), String), _
                                                       CType(Reader("MoneyWorth"), Decimal), _
                                                       CType(Reader("PercentageWorth"), Decimal), _
                                                       CType(Reader("IsAvailableOnSetup"), Boolean), _
                                                       CType(Reader("IsAvailableOnRecurrence"), Boolean), _
                                                       CType(Reader("IsEnabled"), Boolean), _
                                                       CType(Reader("AvailableStartDate"), Long), _
                                                       CType(Reader("AvailableEndDate"), Long), _
                                                       CType(Reader("MinimumSpend"), Decimal), _
                                                       CType(Reader("MaximumUsagePerAccount"), Integer), _
                                                       CType(Reader("MaximumUsage"), Integer), _
                                                       CreationDate, _
                                                       LastModifiedDate, _
                                                       CType(Reader("DurationType"), Integer), _
                                                       CType(Reader("Duration"), Integer), _
                                                       CType(Reader("Interval"), CostIntervalTypeEnum))

                        ' Rows are appended to the caller's collection, which must already exist.
                        ' It is not cleared first, so two calls with the same collection add each
                        ' promotion twice.
                        PlanPromotionsRef.Add(tmpPlanPromotion)
                    End While
                    ' Closed before success is logged. The Finally disposes it again, which covers
                    ' the paths where an exception skipped this line.
                    Reader.Close()

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "GetPromotions", _
                                          "The stored procedure Billing_PlanPromotionsGet executed successfully.")

                    ' We retrieved the Plan Promotions, do not set as error if none were retrieved. This needs to be handled elsewhere.
                    tmpResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionsGet")
                End If

            Catch SqlEx As SqlClient.SqlException
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "GetPromotions", _
                                      "The stored procedure Billing_PlanPromotionsGet failed with the following exceptions...")
                ' Failure code 3 and the procedure name are set before the individual SQL errors
                ' are logged.
                tmpResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionsGet")

                For Each err As SqlClient.SqlError In SqlEx.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "GetPromotions", _
                                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                        err.Procedure, _
                                                        err.Number, _
                                                        err.Message))
                Next

                ' Identifies the failed query by PlanId only, although AccountId was also passed
                ' to the procedure.
                tmpResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Promotions for Plan Id: {0}: {1}", PlanId, SqlEx.StackTrace)
            Finally
                ' Close DB objects and connections.
                If Reader IsNot Nothing Then Reader.Dispose()

                ' Same cleanup as GetPromotion: the reader is disposed whenever one was returned,
                ' and the connection is closed only if it reached Open.
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                    Conn.Dispose()
                End If
            End Try

            Return tmpResult
        End Function

        ''' <summary>
        ''' Saves an existing or newly created Plan Promotion to the database.
        ''' </summary>
        ''' <param name="PlanPromotionRef">A reference to a PlanPromotion object to be saved to the databse.</param>
        ''' <returns>Result</returns>
        Friend Function Save(ByRef PlanPromotionRef As PlanPromotion) As Result
            ' Returned untouched when the object is neither new nor dirty. A clean object
            ' therefore causes no database call and yields a Result with no response set.
            Dim tmpResult As New Result
            Dim Conn As New SqlClient.SqlConnection
            ' Builds a readable parameter list for the debug log only; it is not passed to the
            ' database call.
            Dim sp As New StringBuilder
            Dim spId As Integer

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                  ClassName, _
                                  "Save", _
                                  "Attempting to save Plan Promotion data to the database.")

            ' IsNew is checked before IsDirty, so an object that is both new and dirty is added
            ' rather than updated.
            If PlanPromotionRef.IsNew Then
                Conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

                Try
                    ' Execute stored procedure Billing_PlanPromotionAdd
                    sp.AppendFormat("(@PromotionCode: {0}, @AccountId: {1}, ", _
                                    PlanPromotionRef.PromotionCode, _
                                    PlanPromotionRef.AccountId)
                    sp.AppendFormat("@PlanId: {0}, @IsAvailableOnSetup: {1}, ", _
                                    PlanPromotionRef.PlanId, _
                                    PlanPromotionRef.IsAvailableOnSetup)
                    sp.AppendFormat("@IsAvailableOnRecurrence: {0})", _
                                    PlanPromotionRef.IsAvailableOnRecurrence)

                    Conn.Open()
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "Save", _
                                          String.Format("Executing stored procedure Billing_PlanPromotionAdd with parameters {0}.", _
                                                        sp.ToString))
                    ' Sends the promotion code, account, plan and the two availability flags, the
                    ' same values written to the log text above.
                    Dim RowsAffected As Integer = BillingDB.Billing_PlanPromotionAdd(Conn, _
                                                                                     PlanPromotionRef.PromotionCode, _
                                                                                     PlanPromotionRef.AccountId, _
                                                                                     PlanPromotionRef.PlanId, _
                                                                                     PlanPromotionRef.IsAvailableOnSetup, _
                                                                                     PlanPromotionRef.IsAvailableOnRecurrence, _
                                                                                     spId)

                    ' Only a zero return counts as success and clears the flags. Any other value
                    ' leaves IsNew True, so a later Save tries the add procedure again.
                    If RowsAffected = 0 Then
                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                              ClassName, _
                                              "Save", _
                                              "The stored procedure Billing_PlanPromotionAdd executed successfully.")

                        tmpResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionAdd")

                        ' Since the PlanPromotionAdd procedure executed successfully...
                        PlanPromotionRef.IsNew = False
                        ' Clearing IsDirty as well as IsNew means an immediate second Save makes
                        ' no database call.
                        PlanPromotionRef.IsDirty = False
                    End If

                Catch SqlEx As SqlClient.SqlException
                    ' On failure both flags keep their values, so the same object can be saved
                    ' again.
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "Save", _
                                          "The stored procedure Billing_PlanPromotionAdd failed with the following exceptions...")
                    tmpResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionAdd")

                    For Each err As SqlClient.SqlError In SqlEx.Errors
                        Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                              ClassName, _
                                              "Save", _
                                              String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                            err.Procedure, _
                                                            err.Number, _
                                                            err.Message))
                    Next

                    tmpResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan Promotion: {0}", SqlEx.StackTrace)
                Finally
                    ' Close DB objects and connections.
                    If Conn.State = ConnectionState.Open Then
                        Conn.Close()
                        Conn.Dispose()
                    End If
                End Try
            ElseIf PlanPromotionRef.IsDirty Then

                ' Update branch: reached only for objects that are already stored (IsNew False)
                ' and marked dirty.
                Conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

                Try
                    ' Execute stored procedure Billing_PlanPromotionUpdate
                    sp.AppendFormat("(@PromotionCode: {0}, @AccountId: {1}, ", _
                                    PlanPromotionRef.PromotionCode, _
                                    PlanPromotionRef.AccountId)
                    sp.AppendFormat("@PlanId: {0}, @IsAvailableOnSetup: {1}, ", _
                                    PlanPromotionRef.PlanId, _
                                    PlanPromotionRef.IsAvailableOnSetup)
                    sp.AppendFormat("@IsAvailableOnRecurrence: {0})", _
                                    PlanPromotionRef.IsAvailableOnRecurrence)

                    Conn.Open()
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "Save", _
                                          String.Format("Executing stored procedure Billing_PlanPromotionUpdate with parameters {0}.", _
                                                        sp.ToString))
                    ' Takes the same arguments as the add call: code, account and plan, with the
                    ' two availability flags.
                    Dim RowsAffected As Integer = BillingDB.Billing_PlanPromotionUpdate(Conn, _
                                                                                        PlanPromotionRef.PromotionCode, _
                                                                                        PlanPromotionRef.AccountId, _
                                                                                        PlanPromotionRef.PlanId, _
                                                                                        PlanPromotionRef.IsAvailableOnSetup, _
                                                                                        PlanPromotionRef.IsAvailableOnRecurrence, _
                                                                                        spId)
                    ' A zero return clears the dirty flag. IsNew is already False on this branch,
                    ' so resetting it has no effect.
                    If RowsAffected = 0 Then
                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                              ClassName, _
                                              "Save", _
                                              "The stored procedure Billing_PlanPromotionUpdate executed successfully.")

                        tmpResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionUpdate")

                        ' Since the PlanPromotionUpdate procedure executed successfully...
                        PlanPromotionRef.IsNew = False
                        PlanPromotionRef.IsDirty = False
                    End If

                Catch SqlEx As SqlClient.SqlException
                    ' Same failure handling as the add branch, but with this procedure's name, so
                    ' the log and result show which path failed.
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "Save", _
                                          "The stored procedure Billing_PlanPromotionUpdate failed with the following exceptions...")
                    tmpResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionUpdate")

                    For Each err As SqlClient.SqlError In SqlEx.Errors
                        Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                              ClassName, _
                                              "Save", _
                                              String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                            err.Procedure, _
                                                            err.Number, _
                                                            err.Message))
                    Next

                    tmpResult.AdvancedErrors = String.Format("An exception occurred while attempting to update a Plan Promotion: {0}", SqlEx.StackTrace)
                Finally
                    ' Close DB objects and connections.
                    If Conn.State = ConnectionState.Open Then
                        Conn.Close()
                        Conn.Dispose()
                    End If
                End Try
            End If

            ' Holds either the procedure outcome or, for a clean object, the unset Result from the
            ' top of the method.
            Return tmpResult
        End Function

        ''' <summary>
        ''' Deletes an existing Plan Promotion from the database.
        ''' </summary>
        ''' <param name="PlanPromotionRef">A reference to a PlanPromotion object to be deleted from the databse.</param>
        ''' <returns>Result</returns>
        Friend Function Delete(ByRef PlanPromotionRef As PlanPromotion) As Result

            Dim tmpResult As New Result
            Dim Conn As New SqlClient.SqlConnection
            Dim spId As Integer

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                  ClassName, _
                                  "Delete", _
                                  "Attempting to delete a Plan Promotion from the database.")
            Conn.ConnectionString = Data.BillingData.GetInstance.GetConnStr

            ' Delete the promotion using the existing Billing_PlanPromotionDelete stored procedure.
            Try
                ' Unlike Save, Delete does not check IsNew or IsDirty, so deleting an object that
                ' was never stored still calls the procedure.
                Conn.Open()
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "Delete", _
                                      String.Format("Executing stored procedure Billing_PlanPromotionDelete with parameters (@PromotionCode: {0}, @AccountId: {1}, @PlanId: {2}).", _
                                                    PlanPromotionRef.PromotionCode, _
                                                    PlanPromotionRef.AccountId, _
                                                    PlanPromotionRef.PlanId))
                ' The record is identified by promotion code, account and plan, the same three
                ' values GetPromotion uses as its lookup key.
                Dim RowsAffected As Integer = BillingDB.Billing_PlanPromotionDelete(Conn, _
                                                                                    PlanPromotionRef.PromotionCode, _
                                                                                    PlanPromotionRef.AccountId, _
                                                                                    PlanPromotionRef.PlanId, _
                                                                                    spId)

                ' Zero is taken as success. The object's IsNew and IsDirty flags are not changed
                ' either way, so a later Save of a clean, deleted object makes no database call.
                If RowsAffected = 0 Then
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "Delete", _
                      "The stored procedure Billing_PlanPromotionDelete executed successfully.")

                    tmpResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionDelete")
                End If

            Catch SqlEx As SqlClient.SqlException
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "Delete", _
                                      "The stored procedure Billing_PlanPromotionDelete failed with the following exceptions...")
                ' Failure code 3 matches the SQL failure code used by the other methods.
                tmpResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanPromotionDelete")

                For Each err As SqlClient.SqlError In SqlEx.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                          ClassName, _
                                          "Delete", _
                                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                        err.Procedure, _
                                                        err.Number, _
                                                        err.Message))
                Next

                ' The stack trace goes to AdvancedErrors; the individual SQL errors appear only in
                ' the log.
                tmpResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan Promotion: {0}", SqlEx.StackTrace)
            Finally
                ' Close DB objects and connections.
                If Conn.State = ConnectionState.Open Then
                    ' Closed only when Open succeeded, as in the other methods.
                    Conn.Close()
                    Conn.Dispose()
                End If
            End Try

            Return tmpResult
        End Function
    End Class
End Namespace
