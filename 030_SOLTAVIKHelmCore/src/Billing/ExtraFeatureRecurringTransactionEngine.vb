' Stores and loads extra-feature recurring transactions for billing through stored procedures in
' BillingDB, and reports each outcome in a Result rather than throwing. Create builds a new
' ExtraFeatureRecurringTransaction from the caller's values and an optional Promotion, then hands
' it to the object's own Save. Save inserts only objects flagged IsNew. The two Get methods
' rebuild objects from reader rows, and Delete removes one by id. Each data method opens its own
' SqlConnection from BillingData's connection string, treats a stored procedure return of 0 as
' success, and closes the connection in Finally. Dates cross the database boundary as Long tick
' counts and come back as UTC Date values.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing
    Friend NotInheritable Class ExtraFeatureRecurringTransactionEngine
        ''' <summary>
        ''' Passed as the class tag in every log call below, so log entries from all methods can be
        ''' filtered together.
        ''' </summary>
        Private Const ClassName As String = "ExtraFeatureRecurringTransactionEngine"

#Region "Constructors"

        ''' <summary>
        ''' Shared constructor: the runtime runs it once, before the first use of any shared member,
        ''' so this debug entry appears once per application domain, not once per call.
        ''' </summary>
        Shared Sub New()
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region "Data Access Methods"

#Region "Create"

        ''' <summary>
        ''' Gives the new object to the caller through ExtraFeatureRecurringTransactionRef even when
        ''' the save fails, because the reference is assigned before Save is called. Failure is
        ''' reported only through the returned Result.
        ''' </summary>
        Friend Shared Function Create( _
                ByVal PackageExtraFeatureId As Int32, _
                ByVal ExtraFeatureCostId As Int32, _
                ByVal AccountId As Int32, _
                ByVal Description As String, _
                ByVal StartDate As Date, _
                ByVal Recurrence As Integer, _
                ByVal RecurrenceType As Core.Enumerators.RecurringTransactionIntervalEnum, _
                ByVal RecurringFee As Decimal, _
                ByVal NextRecurrence As Date, _
                ByVal LastRecurrence As Long, _
                ByRef PromotionRef As Promotion, _
                ByVal Quantity As Integer, _
                ByRef ExtraFeatureRecurringTransactionRef As ExtraFeatureRecurringTransaction) _
            As Result

            ' Taken once so that the creation date and the last-modified date given to the
            ' constructor are the same value for a new record.
            Dim currentDate As Date = Date.UtcNow
            Dim errorResult As Result = Nothing
            ' These are the defaults when PromotionRef is Nothing: this literal code, DurationType
            ' 0 and Interval None. Duration, MoneyWorth and PercentageWorth stay at the zero
            ' default of their types.
            Dim PromotionCode As String = "!$%NULL%$!"
            Dim Duration As Int32
            Dim DurationType As Int32 = 0
            Dim Interval As Core.Enumerators.CostIntervalTypeEnum = Helm.Core.Enumerators.CostIntervalTypeEnum.None
            Dim MoneyWorth As Decimal
            Dim PercentageWorth As Decimal

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Extra Feature Recurring Transaction.")

            ' Copies the promotion's terms onto the transaction so they are stored with it.
            ' PromotionRef is ByRef but is only read here.
            If Not PromotionRef Is Nothing Then
                PromotionCode = PromotionRef.PromotionCode
                DurationType = PromotionRef.DurationType
                Duration = PromotionRef.Duration
                Interval = PromotionRef.Interval
                MoneyWorth = PromotionRef.MoneyWorth
                PercentageWorth = PromotionRef.PercentageWorth
            End If

            ' Any exception, including one from the constructor or from Save, is caught below and
            ' turned into an Error result with code 1. Create therefore reports failures through
            ' its Result, not by throwing.
            Try
                'RecurringTransactionId makes no sense in a create, this is from a legacy setup/merge earlier on it appears
                ExtraFeatureRecurringTransactionRef = New ExtraFeatureRecurringTransaction( _
                    -1, _
                    PackageExtraFeatureId, _
                    ExtraFeatureCostId, _
                    AccountId, _
                    Description, _
                    StartDate, _
                    Recurrence, _
                    RecurrenceType, _
                    RecurringFee, _
                    NextRecurrence, _
                    LastRecurrence, _
                    PromotionCode, _
                    Quantity, _
                    currentDate, _
                    currentDate, DurationType, Duration, Interval, MoneyWorth, PercentageWorth)

                ' The object's own Save decides the outcome. Its Result is returned unchanged to
                ' the caller, whether it reports success or failure.
                errorResult = ExtraFeatureRecurringTransactionRef.Save()

                ' The success message reads RecurringTransactionId from the object after Save has
                ' returned, not the -1 given to the constructor.
                If errorResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Extra Feature Recurring Transaction Id {0} for Account Id {1}.", ExtraFeatureRecurringTransactionRef.RecurringTransactionId, ExtraFeatureRecurringTransactionRef.AccountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Extra Feature Recurring Transaction for Account Id {0}.", AccountId))
                End If
            Catch ex As Exception
                ' Only the exception message is logged; the stack trace goes into AdvancedErrors
                ' below.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create an Extra Feature Recurring Transaction.", ex.Message))
                errorResult = New Result()
                ' Code 1 marks an unexpected exception in Create. The data methods below use 2 for
                ' success and 3 for a SqlException, with the same identifier string and category.
                errorResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                errorResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Extra Feature Recurring Transaction: {0}.", ex.StackTrace)
            End Try

            Return errorResult
        End Function

#End Region

#Region "Gets"

        ''' <summary>
        ''' Loads one transaction by id into the ByRef argument. If the procedure returns 0 but
        ''' gives no row, the argument keeps whatever the caller passed and the result still reports
        ''' success, so callers must check the reference as well as the status. A non-zero return
        ''' leaves the Result as constructed, with no SetResponse call.
        ''' </summary>
        Friend Shared Function GetRecurringTransaction( _
                ByVal RecurringTransactionId As Int32, _
                ByRef ExtraFeatureRecurringTransactionRef As ExtraFeatureRecurringTransaction) As Result
            Dim result As New Result
            Dim cn As New SqlConnection
            ' Starts as Nothing so that Finally can tell whether the procedure returned a reader
            ' to dispose.
            Dim dr As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", "Attempting to retrieve an Extra Feature Recurring Transaction from the database.")
            ' Read outside the Try, so a failure while getting the connection string reaches the
            ' caller uncaught.
            cn.ConnectionString = Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
            Try
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", String.Format("Executing stored procedure Billing_ExtraFeatureRecurringTransactionGet with parameters (@RecurringTransactionId: {0}).", RecurringTransactionId))
                ' The procedure's return code selects the branch, and only 0 is handled. The
                ' reader comes back through the dr argument.
                Select Case BillingDB.Billing_ExtraFeatureRecurringTransactionGet(cn, RecurringTransactionId, dr)
                    Case 0
                        ' Only the first row is used; any further rows are ignored.
                        If dr.Read Then
                            ' Each column is cast directly. A DBNull in any column raises
                            ' InvalidCastException, which is not a SqlException, so it leaves this
                            ' method after Finally has run.
                            Dim RecurringTransactionId_Get As Int32 = CType(dr("RecurringTransactionId"), Int32)
                            Dim PackageExtraFeatureId_Get As Int32 = CType(dr("PackageExtraFeatureId"), Int32)
                            Dim ExtraFeatureCostId_Get As Int32 = CType(dr("ExtraFeatureCostId"), Int32)
                            Dim AccountId_Get As Int32 = CType(dr("AccountId"), Int32)
                            Dim Description_Get As String = CType(dr("Description"), String)
                            ' StartDate is stored as ticks, where 10,000,000 ticks are one second.
                            ' For example, a stored value that is 864000000000 larger gives a date
                            ' exactly one day later. Kind is set to Utc.
                            Dim StartDate_Get As Date = New Date(CType(dr("StartDate"), Long), DateTimeKind.Utc)
                            ' Holds the same UTC value as StartDate_Get; no conversion to local
                            ' time takes place.
                            Dim StartDateLocalTime_Get As Date = StartDate_Get
                            Dim Recurrence_Get As Integer = CType(dr("Recurrence"), Int32)
                            ' Read as a Byte and cast to RecurringTransactionIntervalEnum when the
                            ' object is built, so the stored value must fit in 0 to 255.
                            Dim RecurrenceType_Get As Byte = CType(dr("RecurrenceType"), Byte)
                            Dim RecurringFee_Get As Decimal = CType(dr("RecurringFee"), Decimal)
                            Dim NextRecurrence_Get As Date = New Date(CType(dr("NextRecurrence"), Long), DateTimeKind.Utc)
                            Dim NextRecurrenceLocalTime_Get As Date = NextRecurrence_Get
                            ' Kept as a raw Int64, not converted to a Date, matching the Long that
                            ' Create accepts for LastRecurrence.
                            Dim LastRecurrence_Get As Int64 = CType(dr("LastRecurrence"), Int64)
                            Dim PromotionCode_Get As String = CType(dr("PromotionCode"), String)
                            Dim Quantity_Get As Int32 = CType(dr("Quantity"), Int32)
                            ' CreationDate and LastModifiedDate use the same tick-to-UTC
                            ' conversion as StartDate.
                            Dim CreationDate_Get As New Date(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                            Dim CreationDateLocalTime_Get As Date = CreationDate_Get
                            Dim LastModifiedDate_Get As Date = New Date(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)
                            ' The promotion columns use CInt and CDec, which also throw on DBNull.
                            ' Rows for transactions without a promotion must therefore still hold
                            ' values in these columns.
                            Dim DurationType As Int32 = CInt(dr.Item("PromotionDurationType"))
                            Dim Duration As Int32 = CInt(dr.Item("PromotionDuration"))
                            ' Read as a byte and then cast to the enum. A stored 2, for example,
                            ' becomes the CostIntervalTypeEnum member whose value is 2.
                            Dim Interval As Core.Enumerators.CostIntervalTypeEnum = CType(CByte(dr.Item("PromotionInterval")), Core.Enumerators.CostIntervalTypeEnum)
                            Dim MoneyWorth As Decimal = CDec(dr.Item("PromotionMoneyWorth"))
                            Dim PercentageWorth As Decimal = CDec(dr.Item("PromotionPercentageWorth"))

                            'Create the ExtraFeatureRecurringTransactionRef
                            ExtraFeatureRecurringTransactionRef = New ExtraFeatureRecurringTransaction( _
                                RecurringTransactionId_Get, _
                                PackageExtraFeatureId_Get, _
                                ExtraFeatureCostId_Get, _
                                AccountId_Get, _
                                Description_Get, _
                                StartDateLocalTime_Get, _
                                Recurrence_Get, _
                                CType(RecurrenceType_Get, Core.Enumerators.RecurringTransactionIntervalEnum), _
                                RecurringFee_Get, _
                                NextRecurrenceLocalTime_Get, _
                                LastRecurrence_Get, _
                                PromotionCode_Get, _
                                Quantity_Get, _
                                CreationDateLocalTime_Get, _
                                LastModifiedDate_Get, DurationType, Duration, Interval, MoneyWorth, PercentageWorth)
                        End If
                        ' The reader is closed before success is logged; Finally also disposes it.
                        dr.Close()
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", "The stored procedure Billing_ExtraFeatureRecurringTransactionGet executed successfully.")
                        ' Success code 2 carries the procedure name as extra data, the same form
                        ' used by the error path.
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionGet")
                End Select
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", "The stored procedure Billing_ExtraFeatureRecurringTransactionGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionGet")
                ' Each SqlError is logged on its own, because one SqlException can carry several
                ' errors from the server.
                For Each singleErr As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransaction", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", singleErr.Procedure, singleErr.Number, singleErr.Message))
                Next singleErr
                ' AdvancedErrors gets the requested id and the stack trace, while the log holds
                ' the per-error messages.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Extra Feature Recurring Transaction Id: {0}: {1}", RecurringTransactionId, ex.StackTrace)
            Finally
                ' Disposes the reader only if the procedure returned one.
                If Not dr Is Nothing Then dr.Dispose()
                ' The connection is closed and disposed only if it reached the Open state.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Appends every row for AccountId to the caller's collection. The collection must already
        ''' exist, since Add is called on it, and any items already in it are kept. Zero rows still
        ''' give success and leave the collection unchanged.
        ''' </summary>
        Friend Shared Function GetRecurringTransactions( _
                ByVal AccountId As Int32, _
                ByRef ExtraFeatureRecurringTransactionsRef As ExtraFeatureRecurringTransactionCollection) As Result
            ' Stays as constructed, with no SetResponse call, if the procedure returns anything
            ' other than 0.
            Dim result As New Result
            Dim cn As New SqlConnection
            Dim dr As IDataReader = Nothing
            ' Holds each row's object before it is added; every pass assigns a new instance, so
            ' items added earlier are not overwritten.
            Dim ExtraFeatureRecurringTransactionTmp As ExtraFeatureRecurringTransaction = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "Attempting to retrieve Extra Feature Recurring Transactions from the database.")
            ' Read outside the Try, like in GetRecurringTransaction, so a failure here reaches the
            ' caller uncaught.
            cn.ConnectionString = Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
            Try
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", String.Format("Executing stored procedure Billing_ExtraFeatureRecurringTransactionsGet with parameters (@AccountId: {0}).", AccountId))
                Select Case BillingDB.Billing_ExtraFeatureRecurringTransactionsGet(cn, AccountId, dr)
                    Case 0
                        ' Reads until the reader is exhausted; the order of the items follows the
                        ' rows the procedure returns.
                        While (dr.Read)
                            Dim RecurringTransactionId_Get As Int32 = CType(dr("RecurringTransactionId"), Int32)
                            Dim PackageExtraFeatureId_Get As Int32 = CType(dr("PackageExtraFeatureId"), Int32)
                            Dim ExtraFeatureCostId_Get As Int32 = CType(dr("ExtraFeatureCostId"), Int32)
                            Dim AccountId_Get As Int32 = CType(dr("AccountId"), Int32)
                            Dim Description_Get As String = CType(dr("Description"), String)
                            ' Same tick-to-UTC conversion as in GetRecurringTransaction. As there,
                            ' the LocalTime variables hold the UTC value unchanged.
                            Dim StartDate_Get As Date = New Date(CType(dr("StartDate"), Long), DateTimeKind.Utc)
                            Dim StartDateLocalTime_Get As Date = StartDate_Get
                            Dim Recurrence_Get As Integer = CType(dr("Recurrence"), Int32)
                            Dim RecurrenceType_Get As Byte = CType(dr("RecurrenceType"), Byte)
                            Dim RecurringFee_Get As Decimal = CType(dr("RecurringFee"), Decimal)
                            Dim NextRecurrence_Get As Date = New Date(CType(dr("NextRecurrence"), Long), DateTimeKind.Utc)
                            Dim NextRecurrenceLocalTime_Get As Date = NextRecurrence_Get
                            Dim LastRecurrence_Get As Int64 = CType(dr("LastRecurrence"), Int64)
                            Dim PromotionCode_Get As String = CType(dr("PromotionCode"), String)
                            Dim Quantity_Get As Int32 = CType(dr("Quantity"), Int32)
                            Dim CreationDate_Get As New Date(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                            Dim CreationDateLocalTime_Get As Date = CreationDate_Get
                            Dim LastModifiedDate_Get As Date = New Date(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)
                            Dim DurationType As Int32 = CInt(dr.Item("PromotionDurationType"))
                            Dim Duration As Int32 = CInt(dr.Item("PromotionDuration"))
                            ' A column value outside the byte range makes CByte throw, which this
                            ' method's SqlException handler does not catch.
                            Dim Interval As Core.Enumerators.CostIntervalTypeEnum = CType(CByte(dr.Item("PromotionInterval")), Core.Enumerators.CostIntervalTypeEnum)
                            Dim MoneyWorth As Decimal = CDec(dr.Item("PromotionMoneyWorth"))
                            Dim PercentageWorth As Decimal = CDec(dr.Item("PromotionPercentageWorth"))

                            ExtraFeatureRecurringTransactionTmp = New ExtraFeatureRecurringTransaction( _
                                RecurringTransactionId_Get, _
                                PackageExtraFeatureId_Get, _
                                ExtraFeatureCostId_Get, _
                                AccountId_Get, _
                                Description_Get, _
                                StartDateLocalTime_Get, _
                                Recurrence_Get, _
                                CType(RecurrenceType_Get, Core.Enumerators.RecurringTransactionIntervalEnum), _
                                RecurringFee_Get, _
                                NextRecurrenceLocalTime_Get, _
                                LastRecurrence_Get, _
                                PromotionCode_Get, _
                                Quantity_Get, _
                                CreationDateLocalTime_Get, _
                                LastModifiedDate_Get, DurationType, Duration, Interval, MoneyWorth, PercentageWorth)

                            ' If the same id comes back twice, both objects are added; this loop
                            ' does not check for duplicates.
                            ExtraFeatureRecurringTransactionsRef.Add(ExtraFeatureRecurringTransactionTmp)
                        End While
                        ' Closed before success is recorded; Finally disposes it again.
                        dr.Close()

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "The stored procedure Billing_ExtraFeatureRecurringTransactionsGet executed successfully.")
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionsGet")
                End Select
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", "The stored procedure Billing_ExtraFeatureRecurringTransactionsGet failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionsGet")
                For Each singleErr As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRecurringTransactions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", singleErr.Procedure, singleErr.Number, singleErr.Message))
                Next singleErr
                ' Includes AccountId so the failing request can be identified from AdvancedErrors
                ' alone.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Extra Feature Recurring Transactions for Account Id: {0}: {1}", AccountId, ex.StackTrace)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
            Return result
        End Function

#End Region

#Region "Save"

        ''' <summary>
        ''' Inserts a transaction only when IsNew is set. For an object that is not new, nothing is
        ''' written and the Result is returned as constructed, with no SetResponse call. Only
        ''' RecurringTransactionId, PackageExtraFeatureId and ExtraFeatureCostId are passed to the
        ''' procedure.
        ''' </summary>
        Friend Shared Function Save(ByRef ExtraFeatureRecurringTransactionRef As ExtraFeatureRecurringTransaction) As Result
            Dim result As New Result
            Dim cn As New SqlConnection
            ' Builds a parameter summary that is used only in the debug log message.
            Dim sql As New StringBuilder
            Dim identity As Int32

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Extra Feature Recurring Transaction data to the database.")

            If ExtraFeatureRecurringTransactionRef.IsNew Then
                ' Set inside the If, so no connection is prepared for an object that is not new.
                cn.ConnectionString = Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
                Try
                    ' For id -1, package 5 and cost 7, the finished text reads
                    ' (@RecurringTransactionId: -1, @PackageExtraFeatureId: 5,
                    ' @ExtraFeatureCostId: 7).
                    sql.AppendFormat("(@RecurringTransactionId: {0}, @PackageExtraFeatureId: {1}, ", _
                                     ExtraFeatureRecurringTransactionRef.RecurringTransactionId, _
                                     ExtraFeatureRecurringTransactionRef.PackageExtraFeatureId)
                    sql.AppendFormat("@ExtraFeatureCostId: {0})", _
                                     ExtraFeatureRecurringTransactionRef.ExtraFeatureCostId)
                    ' Opened after the log text is built, so a formatting problem never leaves an
                    ' open connection behind.
                    cn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_ExtraFeatureRecurringTransactionAdd with parameters {0}.", sql.ToString))
                    Select Case BillingDB.Billing_ExtraFeatureRecurringTransactionAdd(cn, _
                                ExtraFeatureRecurringTransactionRef.RecurringTransactionId, _
                                ExtraFeatureRecurringTransactionRef.PackageExtraFeatureId, _
                                ExtraFeatureRecurringTransactionRef.ExtraFeatureCostId, _
                                identity)
                        ' Only a return of 0 updates the object's flags. On any other return the
                        ' object stays new and dirty, and a later Save will try the insert again.
                        Case 0
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureRecurringTransactionAdd executed successfully.")
                            result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionAdd")
                            ' The result's integer is the object's RecurringTransactionId as it
                            ' stands after the procedure call.
                            result.SetInteger(ExtraFeatureRecurringTransactionRef.RecurringTransactionId)
                            ' Clearing IsNew makes a repeated Save on the same object do nothing.
                            ' Clearing IsDirty marks the object as matching the stored row.
                            ExtraFeatureRecurringTransactionRef.IsNew = False
                            ExtraFeatureRecurringTransactionRef.IsDirty = False
                    End Select
                Catch ex As SqlException
                    ' A SqlException leaves IsNew and IsDirty unchanged, so the caller can retry
                    ' with the same object.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_ExtraFeatureRecurringTransactionAdd failed with the following exceptions...")
                    result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionAdd")
                    For Each singleErr As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", singleErr.Procedure, singleErr.Number, singleErr.Message))
                    Next singleErr
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add an Extra Feature Recurring Transaction: {0}", ex.StackTrace)
                Finally
                    ' Closes and disposes only a connection that reached Open, as in the Get
                    ' methods.
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If
                End Try
            End If
            Return result
        End Function

#End Region

#Region "Deletes"

        ''' <summary>
        ''' Removes the row by the object's RecurringTransactionId. The object itself is not
        ''' changed, so its IsNew and IsDirty flags keep their values. A non-zero return leaves the
        ''' Result as constructed, with no SetResponse call.
        ''' </summary>
        Friend Shared Function Delete(ByRef ExtraFeatureRecurringTransactionRef As ExtraFeatureRecurringTransaction) As Result
            Dim result As New Result
            Dim cn As New SqlConnection

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Extra Feature Recurring Transaction from the database.")
            ' Read outside the Try, so a failure here reaches the caller uncaught.
            cn.ConnectionString = Helm.Core.Billing.Data.BillingData.GetInstance.GetConnStr
            Try
                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_ExtraFeatureRecurringTransactionDelete with parameters (@RecurringTransactionId: {0}).", ExtraFeatureRecurringTransactionRef.RecurringTransactionId))
                ' Only the id identifies the row to delete; the third argument is Nothing.
                Select Case BillingDB.Billing_ExtraFeatureRecurringTransactionDelete(cn, ExtraFeatureRecurringTransactionRef.RecurringTransactionId, Nothing)
                    Case 0
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_ExtraFeatureRecurringTransactionDelete executed successfully.")
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionDelete")
                End Select
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_ExtraFeatureRecurringTransactionDelete failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureRecurringTransactionDelete")
                For Each singleErr As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", singleErr.Procedure, singleErr.Number, singleErr.Message))
                Next singleErr
                ' Unlike the Get methods, the id is not included here; it appears only in the
                ' earlier debug log entry.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Extra Feature Recurring Transaction: {0}", ex.StackTrace)
            Finally
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
            ' Success carries no value: SetInteger is not called, unlike in Save.
            Return result
        End Function

#End Region

#End Region

    End Class
End Namespace
