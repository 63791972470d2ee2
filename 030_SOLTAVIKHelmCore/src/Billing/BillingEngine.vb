' Runs the recurring billing cycle, plus a few single-call billing database operations, through
' one shared instance that is created on first use. The parameterless ProcessRecurringTransactions
' turns on permission overrides, loads the fund-holder account and passes each of its customers to
' the per-account overload, collecting failures as child results. For each recurring transaction
' that is due, the per-account overload works out the fee, pro-rated to a monthly billing day when
' that is enabled. It then decides whether a promotion applies, adds a plan, extra-feature or
' plain debit to the matching open invoice, and moves the next recurrence date forward, before
' running auto billing and payment reminders for the account. The remaining Friend methods each
' open their own connection, call one BillingDB stored procedure wrapper and turn its return value
' or SqlException into a Response.Result.
#Region " Imports "

Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

Imports SOLTAVIK.Helm.Core.Billing.Data

#End Region

Namespace Billing
''' <summary>
''' Provides Billing Engine functionality.
''' </summary>
Public NotInheritable Class BillingEngine

    ''' <summary>
    ''' Passed as the class label to every Log.Debug and Log.Error call in this class, so log lines
    ''' can be filtered by it.
    ''' </summary>
    Private Const ClassName As String = "BillingEngine"

#Region " Properties "
   
#End Region

#Region " Methods "

    ''' <summary>
    ''' Holds a reference to the singleton instance
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _engine As BillingEngine = Nothing

    ''' <summary>
    ''' The constructor is private, so GetInstance is the only way to obtain an engine, and the
    ''' constructor is logged once per created object.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Returns BillingEngine singleton.
    ''' </summary>
    ''' <returns>Instance of BillingEngine</returns>
    ''' <remarks></remarks>
    Public Shared Function GetInstance() As BillingEngine
        ' The instance is built on the first call and kept in the shared field, so later calls
        ' return that same object.
        If (_engine Is Nothing) Then
            _engine = New BillingEngine
        End If
        Return _engine
    End Function

    ''' <summary>
    ''' Processes a Customer Account's 
    ''' </summary>
    ''' <param name="AccountObj"></param>
    ''' <returns></returns>
    ''' <remarks>Only an OPEN Invoice can have transactions added to it. This is why 
    ''' InvoicObj.AddDebit can FAIL to add a transaction - because there are no OPEN Invoices, and 
    ''' as such it is BILLED ie. When the SYSTEM is NEW!</remarks>
    Public Function ProcessRecurringTransactions(ByRef AccountObj As Account) As Response.Result

        ' Collects the overall outcome for this account; failed debits and failed open-invoice
        ' lookups are appended to it as children, and its status decides whether each item's
        ' database transaction is committed or rolled back.
        Dim ResultObj As New Response.Result
        Dim GenericResultObj As Response.Result = Nothing
        Dim SqlTran As SqlClient.SqlTransaction = Nothing
        Dim InvoiceObj As Invoice = Nothing
        ' Holds the end of a TimeSpan promotion's window; a promotion is used only while the
        ' current UTC time is at or before it.
        Dim NextPromoRecurrenceDateUTC As Date
        ' Counts the recurring transactions that were due in this run, whether or not their debit
        ' succeeded; it is logged as the number processed.
        Dim TransactionInterval As Integer = 0
        ' Counts only the due items whose database transaction was committed; a non-zero count is
        ' what triggers the renewal notification at the end.
        Dim ProcessedTransactionsCount As Integer = 0
        Dim Tax As Decimal
        ' Set once any due item ends with a Failure result, and never cleared, so a single failure
        ' turns the final response into BillingTransactionError.
        Dim HasErrors As Boolean = False
        Dim InvoiceCollectionObj As New InvoiceCollection
        ' Day of the month that pro-rated charges are aligned to; zero means no day is configured,
        ' and the account creation day is used instead.
        Dim ProRataDayOfMonth As Byte
        Dim BillingMakePaymentObj As BillingMakePayment = Nothing
        Dim UseProRata As Boolean
        Dim RecurringFee As Decimal
        Dim NextRecurrenceDateUTC As Date
        Dim PromotionCode As String
        Dim SavingFromPromotion As Decimal
        Dim CollectionFromPromo As Decimal
        Dim UsePromotion As Boolean
        Dim Promotion As Promotion
        ' Holds the pro-rata billing-day date, not a promotion date; when pro rata stays on it
        ' becomes the transaction's next recurrence date.
        Dim NextPromoRecurrenceDate As Date
        Dim PlanRecurringTransactionObj As PlanRecurringTransaction
        Dim PlanTransactionDebitObj As PlanTransactionDebit
        Dim PackageExtraFeatureObj As PackageExtraFeature
        Dim ExtraFeatureRecurringTransactionObj As ExtraFeatureRecurringTransaction
        Dim ExtraFeatureTransactionDebitObj As ExtraFeatureTransactionDebit
        Dim PackageId As Integer
        Dim Connection As SqlClient.SqlConnection

        Try
            ' Every recurring transaction on the account is visited; items that are not yet due
            ' are only logged.
            For Each RecurringTransactionObj As RecurringTransaction In AccountObj.Billing.RecurringTransactions

                ' Re-read for every transaction because the weekly and yearly cases below switch
                ' it off for that item only.
                UseProRata = AccountObj.Parent.Billing.IsProRataEnabled

                ' Re-read for every transaction because the zero fallback below overwrites it with
                ' the account creation day.
                ProRataDayOfMonth = AccountObj.Parent.Billing.ProRataDayOfMonth

                'We will always allow the engine 10 days before the Due Date to create the debit in the appropriate invoice
                'stops more than one debit being created in an invoice for the same recurring transaction
                If (Date.UtcNow.Date >= RecurringTransactionObj.NextRecurrenceDateUTC.Date.AddDays(-AccountObj.Parent.Billing.RecurringTransactionDaysBeforeDue)) Then
                    ' Reached only when today's UTC date is on or after the next recurrence date
                    ' minus the parent's RecurringTransactionDaysBeforeDue. For example, with 10
                    ' days and a recurrence on the 20th, the item becomes due from the 10th.
                    ' Advancing the next recurrence date after a successful debit keeps the same
                    ' item from being charged twice in that window.
                    TransactionInterval += 1

                    'the next recurrence date is a proper date as opposed to a date with no time part
                    'we will need this if someone set 15 August as the start date and the 14 of August as the 
                    'trigger date...in this example the next recurrence date would otherwise be 14 August

                    With RecurringTransactionObj
                        ' GetNextRecurrence is given the current next date, the recurrence count
                        ' and the recurrence type; its result is used as a tick count and marked
                        ' as UTC. The new date is applied only when pro rata is not used.
                        NextRecurrenceDateUTC = New Date(RecurringTransaction.GetNextRecurrence(.NextRecurrenceDateUTC, .Recurrence, .RecurrenceType), DateTimeKind.Utc)
                    End With

                    ' Only weekly and yearly recurrences opt out of pro rata here; every other
                    ' recurrence type keeps the parent's setting.
                    If UseProRata Then
                        Select Case RecurringTransactionObj.RecurrenceType
                            Case RecurringTransactionRecurrenceTypeEnum.Week
                                'the fee is charged weekly - need to always charge the weekly fee.
                                UseProRata = False
                            Case RecurringTransactionRecurrenceTypeEnum.Year
                                'the fee is charged annually - need to mainly charge often as informed by the user, 
                                'monthly, day of the month fee. Monthly fee and daily fee has already been charged prior to new year.
                                UseProRata = False
                        End Select
                    End If

                    ' With pro rata, the charge covers the days from the current recurrence date
                    ' up to the aligned billing day, rather than a full period.
                    If UseProRata Then

                        ' A zero billing day means none was configured, so the day of the
                        ' account's creation date is used; an account created on the 7th bills on
                        ' the 7th. The chosen day is then capped at the length of the recurrence
                        ' month, so a day of 31 becomes 30 in a 30-day month.
                        If ProRataDayOfMonth = 0 Then
                            ProRataDayOfMonth = CByte(AccountObj.CreationDateLocal.Day)
                        End If

                        'The billing day cannot be later than the last day of the month
                        Dim ProRataDay As Integer = Math.Min(CInt(ProRataDayOfMonth), Date.DaysInMonth(RecurringTransactionObj.NextRecurrenceDateLocal.Year, RecurringTransactionObj.NextRecurrenceDateLocal.Month))

                        'Fee is charged Monthly
                        If Date.Now.Day >= ProRataDayOfMonth Then
                            'The date for this month is yet to rool over
                            NextPromoRecurrenceDate = (New Date(RecurringTransactionObj.NextRecurrenceDateLocal.Year, RecurringTransactionObj.NextRecurrenceDateLocal.Month, ProRataDay)).Date.AddMonths(1)
                        Else
                            'The date for this month has rolled over
                            NextPromoRecurrenceDate = (New Date(RecurringTransactionObj.NextRecurrenceDateLocal.Year, RecurringTransactionObj.NextRecurrenceDateLocal.Month, ProRataDay)).Date
                        End If

                        'Calculate the number of Remaining Days of the month 
                        Dim DaysInMonth As Integer = (NextPromoRecurrenceDate.Date.Subtract(NextPromoRecurrenceDate.Date.AddMonths(-1))).Days
                        ' The aligned billing day falls in the recurrence month when today's day
                        ' number is before the billing day, and one month later otherwise.
                        ' DaysInMonth is the span from one month before that date up to it. For
                        ' example, with a billing day of 15, today the 10th and a recurrence date
                        ' of 3 March, the target is 15 March, the month span is the 28 days of
                        ' February, and DaysOfService is 12.
                        Dim DaysOfService As Integer = (NextPromoRecurrenceDate.Date.Subtract(RecurringTransactionObj.NextRecurrenceDateLocal.Date)).Days

                        ' Daily rate times days of service. Continuing the example, a monthly fee
                        ' of 28 gives 28 / 28 * 12 = 12, and a recurrence that already falls on
                        ' the billing day gives 0 days.
                        RecurringFee = (RecurringTransactionObj.RecurringFee / DaysInMonth) * DaysOfService

                        ' A zero result, for example when zero days of service are left, falls
                        ' back to charging the whole monthly fee.
                        If RecurringFee = 0D Then
                            'use the full monthly fee
                            RecurringFee = RecurringTransactionObj.RecurringFee
                        End If

                    Else
                        ' Without pro rata, the stored recurring fee is charged as it is for every
                        ' interval.
                        RecurringFee = RecurringTransactionObj.RecurringFee
                    End If

                    ' The account's tax band percentage is handed unchanged to whichever debit
                    ' method is called below.
                    Tax = AccountObj.Billing.Tax.TaxBand.Percentage

                    ' A new connection is opened for every due item, so each debit gets its own
                    ' database transaction.
                    Connection = New SqlClient.SqlConnection(HelmData.GetInstance.GetConnStr)
                    Connection.Open()
                    ' The transaction is named so that the rollback below can refer to it by the
                    ' same name.
                    SqlTran = Connection.BeginTransaction("RecurringTransaction")


                    ' Looks up an open invoice for the recurrence date plus the account's credit
                    ' days; for example, a recurrence on the 1st with 14 credit days looks for the
                    ' 15th. The invoice comes back through the last argument, and the True flag is
                    ' passed as given.
                    GenericResultObj = AccountObj.Billing.GetOpenInvoice(RecurringTransactionObj.NextRecurrenceDateUTC.AddDays(AccountObj.Billing.CreditDays), True, InvoiceObj)

                    ' The debit is attempted only when an open invoice was returned; otherwise the
                    ' lookup result is appended as a failure child.
                    If (GenericResultObj.Status = Response.ResponseStatus.Success) Then
                        ' Promotion values are reset for every item. This marker string stands for
                        ' "no promotion code" and is sent with the debit unless a promotion
                        ' applies below.
                        PromotionCode = "!$%NULL%$!"
                        CollectionFromPromo = 0D
                        SavingFromPromotion = 0D
                        UsePromotion = False
                        Promotion = Nothing

                        'Should we take the promotional code into account??
                        If (RecurringTransactionObj.PromotionCode.Length > 0) Then
                            Promotion = RecurringTransactionObj.RecurringPromotion
                            If (Promotion IsNot Nothing) Then
                                Select Case RecurringTransactionObj.PromotionDurationType
                                    Case PromotionDurationTypeEnum.LifeTimeOfCustomerAccount
                                        'The promo code is set here and the customer is permanently associated with the promo code,
                                        'priced based on the promo.

                                        If (Promotion.IsAvailableForUse(AccountObj.AccountId, False)) Then
                                            ' Lifetime promotions have no end date; the
                                            ' availability check for this account is the only
                                            ' test.
                                            UsePromotion = True
                                        End If

                                    ' The promotion window starts from the transaction's
                                    ' StartDateUTC, not from its next recurrence date, and is
                                    ' extended by PromotionDuration units of PromotionInterval.
                                    Case PromotionDurationTypeEnum.TimeSpan
                                        'Takes the NextRecurrenceDateUTC and adds in the Interval

                                        'Calculate the Max Date value
                                        NextPromoRecurrenceDateUTC = RecurringTransactionObj.StartDateUTC

                                        ' For example, a start of 1 January with a Month interval
                                        ' and a duration of 3 gives a window ending on 1 April; an
                                        ' interval value not listed here leaves the window at the
                                        ' start date.
                                        Select Case RecurringTransactionObj.PromotionInterval
                                            Case RecurringTransactionIntervalEnum.Day
                                                'Allowed Range is 1 to 1000 days
                                                NextPromoRecurrenceDateUTC = NextPromoRecurrenceDateUTC.AddDays(RecurringTransactionObj.PromotionDuration)

                                            ' Weeks are converted to days, so a duration of 2 adds
                                            ' 14 days.
                                            Case RecurringTransactionIntervalEnum.Week
                                                'Allowed Range is 1 to 1000 weeks
                                                NextPromoRecurrenceDateUTC = NextPromoRecurrenceDateUTC.AddDays(RecurringTransactionObj.PromotionDuration * 7)

                                            Case RecurringTransactionIntervalEnum.Month
                                                'Allowed Range is 1 to 1000 months
                                                NextPromoRecurrenceDateUTC = NextPromoRecurrenceDateUTC.AddMonths(RecurringTransactionObj.PromotionDuration)

                                            Case RecurringTransactionIntervalEnum.Year
                                                'Allowed Range is 1 to 1000 years
                                                NextPromoRecurrenceDateUTC = NextPromoRecurrenceDateUTC.AddYears(RecurringTransactionObj.PromotionDuration)

                                        End Select

                                        'test if within the correct Date Time
                                        'Promotion is still available within the specified duration
                                        'this test is to see if the ptr add date time has not past the current time
                                        If ((Date.UtcNow.Ticks <= NextPromoRecurrenceDateUTC.Ticks) AndAlso (Promotion.IsAvailableForUse(AccountObj.AccountId, False))) Then
                                            ' Both conditions must hold: the current UTC ticks are
                                            ' not past the window's end, and the promotion is
                                            ' still available for this account.
                                            UsePromotion = True
                                        End If

                                    ' Explicitly no promotion, so UsePromotion stays False.
                                    Case PromotionDurationTypeEnum.None
                                        'Do Nothing

                                End Select

                            End If
                        End If

                        ' Only a promotion that passed its checks replaces the marker code that is
                        ' sent with the debit.
                        If (UsePromotion) Then
                            PromotionCode = RecurringTransactionObj.PromotionCode
                        End If

                        ' GetType Is compares exact runtime types, so a class derived from
                        ' PlanRecurringTransaction or ExtraFeatureRecurringTransaction would fall
                        ' through to the plain debit branch.
                        If (RecurringTransactionObj.GetType Is GetType(PlanRecurringTransaction)) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Attempting to create Plan Transaction Debit from Recurring Transaction Id {0}.", RecurringTransactionObj.RecurringTransactionId))
                            ' The cast gives access to the plan id, package id and plan cost id
                            ' that AddPlanDebit needs.
                            PlanRecurringTransactionObj = DirectCast(RecurringTransactionObj, PlanRecurringTransaction)
                            PlanTransactionDebitObj = Nothing

                            ' The saving is the transaction's own DiscountAmount, used only while
                            ' the promotion applies; otherwise it stays at zero. AddPlanDebit then
                            ' adds the debit to the open invoice and returns the new debit through
                            ' the last argument, which was cleared first.
                            If UsePromotion Then
                                'there are no rules on what discount can be applied 
                                'to which Plan it is suppossed to be applied to 
                                'therefore the discount is calculated and applied
                                'to the plan for a recurring transaction
                                SavingFromPromotion = PlanRecurringTransactionObj.DiscountAmount
                            End If

                            'Create Calculated Discount
                            'PlanTransactionDebitObj is set to NOTHING above.
                            'This is to ensure that the Transaction Throws an Exception with a broken Database Spoc
                            GenericResultObj = InvoiceObj.AddPlanDebit(PlanRecurringTransactionObj.ParentPlanCost.PlanId, PlanRecurringTransactionObj.PackageId, "!$%NULL%$!", 0, Structures.VoidValue.VoidInteger, CostIntervalTypeEnum.None, Decimal.Zero, PlanRecurringTransactionObj.RecurringTransactionId, PlanRecurringTransactionObj.Description, RecurringFee, Tax, PlanRecurringTransactionObj.Quantity, PlanRecurringTransactionObj.ParentPlanCost.PlanCostId, PromotionCode, SavingFromPromotion, -777745684D, PlanTransactionDebitObj)

                            ' On success, the result's integer value is logged as the new debit
                            ' id.
                            If (GenericResultObj.Status = Response.ResponseStatus.Success) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Successfully created Plan Transaction Debit Id {0} from Recurring Transaction Id {1}.", GenericResultObj.GetInteger, RecurringTransactionObj.RecurringTransactionId))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Failed to create a Plan Transaction Debit Id from Recurring Transaction Id {0}.", RecurringTransactionObj.RecurringTransactionId))
                            End If

                        ElseIf (RecurringTransactionObj.GetType Is GetType(ExtraFeatureRecurringTransaction)) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Attempting to create Extra Feature Transaction Debit from Recurring Transaction Id {0}.", RecurringTransactionObj.RecurringTransactionId))

                            ExtraFeatureRecurringTransactionObj = DirectCast(RecurringTransactionObj, ExtraFeatureRecurringTransaction)
                            ' Cleared so that a failed GetExtraFeature lookup leaves no object
                            ' from an earlier item behind.
                            PackageExtraFeatureObj = Nothing
                            'Required a package Id for Package extra feature.
                            'Cannot assign PackageExtraFeatureId of value 0, to an ExtraFeatureRecurring Transaction - Extra Feature will behave like a 
                            'Plan tied to customer for life!.
                            GenericResultObj = PackageExtraFeatureEngine.GetInstance.GetExtraFeature(ExtraFeatureRecurringTransactionObj.PackageExtraFeatureId, PackageExtraFeatureObj)
                            ' The debit is added only after the package extra feature is found,
                            ' because its PackageId is needed by AddExtraFeatureDebit.
                            If (GenericResultObj.Status = Response.ResponseStatus.Success) Then
                                PackageId = PackageExtraFeatureObj.PackageId

                                ExtraFeatureTransactionDebitObj = Nothing

                                ' The discount rule matches the plan branch: DiscountAmount is
                                ' used only while the promotion applies.
                                If UsePromotion Then
                                    'there are no rules on what discount can be applied 
                                    'to which Plan it is suppossed to be applied to 
                                    'therefore the discount is calculated and applied
                                    'to the plan for a recurring transaction
                                    SavingFromPromotion = ExtraFeatureRecurringTransactionObj.DiscountAmount
                                End If

                                'Create Calculated Discount
                                GenericResultObj = InvoiceObj.AddExtraFeatureDebit(ExtraFeatureRecurringTransactionObj.ParentExtraFeatureCost.ExtraFeatureId,
                                ExtraFeatureRecurringTransactionObj.PackageExtraFeatureId,
                                Structures.VoidValue.VoidInteger, PackageId, Structures.VoidValue.VoidInteger, CostIntervalTypeEnum.None, Decimal.Zero,
                                ExtraFeatureRecurringTransactionObj.RecurringTransactionId, ExtraFeatureRecurringTransactionObj.Description, RecurringFee,
                                Tax, ExtraFeatureRecurringTransactionObj.Quantity, ExtraFeatureRecurringTransactionObj.ExtraFeatureCostId,
                               PromotionCode, SavingFromPromotion, -777745684D, ExtraFeatureTransactionDebitObj)
                            End If

                            ' This check covers both calls; when GetExtraFeature fails, its own
                            ' failed result is what gets logged and appended below.
                            If (GenericResultObj.Status = Response.ResponseStatus.Success) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Successfully created Extra Feature Transaction Debit Id {0} from Recurring Transaction Id {1}.", GenericResultObj.GetInteger, RecurringTransactionObj.RecurringTransactionId))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Failed to create Extra Feature Transaction Debit Id from Recurring Transaction Id {0}.", RecurringTransactionObj.RecurringTransactionId))
                            End If
                        Else
                            ' Recurring transactions that are neither plan nor extra-feature types
                            ' become a plain invoice debit.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Attempting to create Transaction Debit from Recurring Transaction Id {0}.", RecurringTransactionObj.RecurringTransactionId))
                            ' For a plain debit, CollectionFromPromo stays at the zero set
                            ' earlier.
                            If UsePromotion Then
                                SavingFromPromotion = RecurringTransactionObj.DiscountAmount
                            End If
                            'The Discount should be set by the user to be mutually exclusive (front)
                            GenericResultObj = InvoiceObj.AddDebit(RecurringTransactionObj.Description, RecurringFee, Tax,
                                                            RecurringTransactionObj.Quantity, PromotionCode, SavingFromPromotion, CollectionFromPromo, Structures.VoidValue.VoidInteger)

                            If (GenericResultObj.Status = Response.ResponseStatus.Success) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Successfully created Transaction Debit Id {0} from Recurring Transaction Id {1}.", GenericResultObj.GetInteger, RecurringTransactionObj.RecurringTransactionId))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Failed to create Transaction Debit Id from Recurring Transaction Id {0}.", RecurringTransactionObj.RecurringTransactionId))
                            End If
                        End If

                        ' Only a successful debit advances the schedule; a failed one leaves the
                        ' next recurrence date unchanged, so the item is tried again on the next
                        ' run.
                        If (GenericResultObj.Status = Response.ResponseStatus.Success) Then
                            ' Stamped with the actual processing time, not the scheduled
                            ' recurrence date.
                            RecurringTransactionObj.LastRecurrenceDateUTC = Date.UtcNow

                            ' The pro-rata billing-day date and the interval-based date were both
                            ' worked out earlier; which one is saved depends on whether pro rata
                            ' survived the weekly and yearly opt-out.
                            If UseProRata Then
                                'Recurring Transaction is billed monthly - ProRata is set to True
                                RecurringTransactionObj.NextRecurrenceDateUTC = NextPromoRecurrenceDate
                            Else
                                'Recurring Transaction is billed as per appropriate interval ie. weekly, monthly, yearly...
                                RecurringTransactionObj.NextRecurrenceDateUTC = NextRecurrenceDateUTC
                            End If

                            ' The Save result replaces the debit result, so a failed save is what
                            ' the HasErrors check below sees.
                            GenericResultObj = RecurringTransactionObj.Save()
                        Else
                            ' The failed debit result becomes a child of the account's overall
                            ' result.
                            ResultObj.AppendChild(GenericResultObj)
                        End If

                        ' The commit decision reads the overall ResultObj status, not the result
                        ' for this single item.
                        If (ResultObj.Status = Response.ResponseStatus.Success) Then
                            'NB:We always process all transactions
                            ProcessedTransactionsCount += 1
                            ' Committing counts the item as processed, and that count later
                            ' controls the renewal notification.
                            SqlTran.Commit()
                        Else
                            'Invoices will record transactions even though the transaction fails
                            SqlTran.Rollback("RecurringTransaction")
                        End If

                    Else
                        ' No open invoice was found for the date, so no debit is made and the
                        ' schedule is not advanced.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("A Transaction Debit cannot be created based on Recurring Transaction Id {0} as not Active Invoice could be found.", RecurringTransactionObj.RecurringTransactionId))
                        ResultObj.AppendChild(GenericResultObj)
                    End If

                    ' Whatever result came last for this item (open-invoice lookup, debit or save)
                    ' marks the run as failed, but the loop goes on to the next item.
                    If (GenericResultObj.Status = Response.ResponseStatus.Failure) Then
                        'D'OH!! Something went waay wrong here!!
                        HasErrors = True
                        'NB:We always process all transactions
                    End If
                Else
                    ' Items whose due window has not opened yet are only logged, with their next
                    ' recurrence date.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Recurring Transaction Id {0} will not be processed. The next Recurrence is at {1}.", RecurringTransactionObj.RecurringTransactionId, RecurringTransactionObj.NextRecurrenceDateUTC.ToString))
                End If

            Next

            ' The account's final status comes from HasErrors alone, and the counts are logged
            ' alongside it.
            If (HasErrors) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("{0} Recurring Transactions have been processed with errors ... Success Count {1}.", TransactionInterval, ProcessedTransactionsCount))
                ResultObj.SetResponse(Response.ResponseStatus.Failure, 21, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("{0} Recurring Transactions have been processed ... Success Count {1}.", TransactionInterval, ProcessedTransactionsCount))
                ' On an error-free run with at least one committed item, a RenewalInvoiceRaised
                ' notification is sent for the invoice that was fetched last in the loop.
                ResultObj.SetResponse(Response.ResponseStatus.Success, 18, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")

                'Send Notifications of anything that has occured to the Business Administrators
                If (ProcessedTransactionsCount > 0) Then
                    'Send a notification to the Business Administrators about the Renewal Invoice
                    InvoiceObj.SendNotification(Invoice.InvoiceNotificationType.RenewalInvoiceRaised)
                End If

            End If

            'Execute Auto Billing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", "Execute Auto Billing")
            ' Auto billing runs after the debit loop, whether or not the loop had errors, so new
            ' debits are already on their invoices.
            AccountObj.Billing.MakeAutoBillingPayment(False)

            'Process Payment Reminders
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", "Execute Payment Reminders")
            ' The InvoiceObj variable is reused as the loop variable, so from here on it refers to
            ' each outstanding invoice in turn.
            For Each InvoiceObj In AccountObj.Billing.OutstandingInvoices

                ' Only invoices that are not marked paid get a reminder, and none are sent while
                ' the account is suspended.
                If (Not InvoiceObj.IsPaid) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Attempting To Pay Unpaid Invoice {0} Due {1} ... ", InvoiceObj.InvoiceId, InvoiceObj.DueDateUTC))

                    If (AccountObj.Status <> AccountStatusEnum.Suspended) Then
                        GenericResultObj = InvoiceObj.SendPaymentReminder()
                    End If

                End If

            Next
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", "Payment Reminders Completed")

        Catch ex As Exception
            ' Any exception ends processing for this account, skipping its remaining items, auto
            ' billing and reminders, and replaces the response with a generic failure.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("The exception {0} occurred while attempting to process Recurring Transactions.", ex.Message))
            'ensure correct customer error message returned - No customer errors as this is being used for something else
            ResultObj.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The stack trace is placed in AdvancedErrors, while only the message is written to
            ' the log.
            ResultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to process Recurring Transactions: {0}.", ex.StackTrace)
        Finally
            ' Permission overrides are switched back off on every exit from this method, except
            ' while the control server is synchronising.
            If (Not CoreEngine.GetInstance().IsControlServerSynchronising) Then
                'Restore permission status
                CoreEngine.GetInstance.OverridePermissionChecks = False
            End If
        End Try

        ' The result carries per-item failures as children, plus the overall success or error
        ' status.
        Return ResultObj

    End Function

    ''' <summary>
    ''' Processes every customer of the fund-holder account, with permission checks overridden so
    ''' that all member accounts can be read. Each customer is passed to the per-account overload,
    ''' and any per-account failure is kept as a child of the returned result.
    ''' </summary>
    Public Function ProcessRecurringTransactions() As Response.Result

        Dim ResultObj As New Response.Result
        Dim GenericResultObj As Response.Result = Nothing
        Dim HasErrors As Boolean = False
        Dim FailedTransactionsCount As Integer = 0
        Dim TransactionInterval As Integer = 0
        ' Filled by GetAccount through its last argument; its customers are the accounts that get
        ' processed.
        Dim FundHolderAccountObj As Account = Nothing

        'Need to alter permissions levels so that all Member Accounts can be viewed
        'Note: User Permissions/Levels haven't been carried over as this is the processing of Recurring Transactions 
        'Note::Checks done in GetAccount. NO PERMISSION TESTS CALLED SO CAN PASS DEFAULT
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("Attempting to process Recurring Transactions due on {0}.", Date.UtcNow.ToString))

        ' The Finally block restores the permission flag even when an exception ends the loop
        ' early.
        Try
            'Override permission checks
            If (Not CoreEngine.GetInstance().IsControlServerSynchronising) Then
                SOLTAVIK.Helm.Core.CoreEngine.GetInstance().OverridePermissionChecks = True
            End If

            ' The account is requested with the void integer id. A failed lookup is returned as it
            ' is, and no customer is processed.
            ResultObj = Core.AccountEngine.GetInstance().GetAccount(Structures.VoidValue.VoidInteger, FundHolderAccountObj)

            If (ResultObj.Status = Response.ResponseStatus.Success) Then

                ' The True argument is passed to Customers as given; each returned account is
                ' processed in turn.
                For Each AccountObj As Account In FundHolderAccountObj.Customers(True)

                    ' Counts every account visited, and it is logged as the number of accounts
                    ' processed.
                    TransactionInterval += 1

                    ' Calls the per-account overload, which adds the debits, then runs auto
                    ' billing and reminders for that account.
                    GenericResultObj = ProcessRecurringTransactions(AccountObj)

                    ' A Failure from one account is stored as a child, and the loop still
                    ' continues with the next account.
                    If (GenericResultObj.Status = Response.ResponseStatus.Failure) Then
                        ResultObj.AppendChild(GenericResultObj)
                        HasErrors = True
                        'NB:We always process all transactions
                    Else
                        ' Incremented for each account whose result is not Failure, and it is
                        ' logged as the success count.
                        FailedTransactionsCount += 1
                    End If

                Next

                'log success or failure for recurringtransaction interval call  
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("{0} Accounts have been processed ... Success Count {1}.", TransactionInterval, FailedTransactionsCount))
                ' The response is set to BillingTransactionSuccess once the loop ends; per-account
                ' failures are carried by the children appended in the loop.
                ResultObj.SetResponse(Response.ResponseStatus.Success, 18, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")

            End If

        Catch ex As Exception
            ' An exception, including one from the customer enumeration, stops the remaining
            ' accounts and returns a generic failure with the stack trace in AdvancedErrors.
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessRecurringTransactions", String.Format("The exception {0} occurred while attempting to process Recurring Transactions.", ex.Message))
            'ensure correct customer error message returned - no customer errors as this is being used by NotificationEngine.
            ResultObj.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ResultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to process Recurring Transactions: {0}.", ex.StackTrace)
        Finally
            ' This clears the override that was set at the start, unless the control server is
            ' synchronising, when it was never set.
            If (Not CoreEngine.GetInstance().IsControlServerSynchronising) Then
                'Restore permission status
                SOLTAVIK.Helm.Core.CoreEngine.GetInstance().OverridePermissionChecks = False
            End If
        End Try

        Return ResultObj

    End Function

    ''' <summary>
    ''' Returns the balance of the account when the Invoices are due for payment.
    ''' </summary>
    ''' <param name="AccountId"></param>
    ''' <returns>Balance is a Decimal Value in Result.</returns>
    ''' <remarks></remarks>
    Friend Function GetAccountBalance(ByVal AccountId As Integer) As Response.Result

        ' The result keeps its default status unless the stored procedure returns 0 or a
        ' SqlException is caught.
        Dim ResultObj As New Response.Result
        Dim Value As Decimal
        Dim ReturnCode As Integer
        Dim ReturnValue As Integer
        Dim Connection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountBalance", "Attempting to retrieve Account Balance from the database.")

        ' Uses the billing data connection string, while recurring processing uses the HelmData
        ' one.
        Connection.ConnectionString = BillingData.GetInstance.GetConnStr

        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountBalance", String.Format("Executing stored procedure Billing_AccountBalanceGet with parameters (@AccountId: {0}).", AccountId))
            ' The balance and a return code come back through ByRef arguments; the return value
            ' decides success.
            ReturnValue = BillingDB.Billing_AccountBalanceGet(Connection, AccountId, Value, ReturnCode)

            ' Only a zero return value counts as success; any other value leaves ResultObj without
            ' a success status or a decimal value.
            If (ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountBalance", "The stored procedure Billing_AccountBalanceGet executed successfully.")
                ResultObj.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountBalanceGet")
                ' The balance is read from the result's decimal value.
                ResultObj.SetDecimal(Value)
            End If

        Catch ex As SqlClient.SqlException

            ' Only SqlException is caught here; other exceptions still pass through the Finally
            ' block and reach the caller.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountBalance", "The stored procedure Billing_AccountBalanceGet failed with the following exceptions...")
            ResultObj.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountBalanceGet")
            ' Each SQL error is logged with its procedure, number and message, because the result
            ' itself keeps only the stack trace.
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountBalance", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the balance for Account Id {0}): {1}", AccountId, ex.StackTrace)

        Finally

            ' The connection is closed and disposed only if it opened; if Open threw, nothing is
            ' disposed here.
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return ResultObj

    End Function

    ''' <summary>
    ''' Returns the available credit available to the account
    ''' </summary>
    ''' <param name="AccountId"></param>
    ''' <returns></returns>
    ''' <remarks>Available credit is a Decimal Value in Result.</remarks>
    Friend Function GetAvailableCredit(ByVal AccountId As Integer) As Response.Result

        ' Works the same way as the balance lookup, but calls the available-credit stored
        ' procedure for the account.
        Dim ResultObj As New Response.Result
        Dim Value As Decimal
        Dim ReturnCode As Integer
        Dim ReturnValue As Integer
        Dim Connection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAvailableCredit", "Attempting to retrieve Account Available Credit from the database.")

        Connection.ConnectionString = BillingData.GetInstance.GetConnStr

        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAvailableCredit", String.Format("Executing stored procedure Billing_AccountAvailableCreditGet with parameters (@AccountId: {0}).", AccountId))
            ReturnValue = BillingDB.Billing_AccountAvailableCreditGet(Connection, AccountId, Value, ReturnCode)

            ' A zero return value marks success and stores the available credit as the result's
            ' decimal value.
            If (ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAvailableCredit", "The stored procedure Billing_AccountAvailableCreditGet executed successfully.")
                ResultObj.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountAvailableCreditGet")
                ResultObj.SetDecimal(Value)
            End If

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAvailableCredit", "The stored procedure Billing_AccountAvailableCreditGet failed with the following exceptions...")
            ' A SqlException gives Failure code 3, tagged with this procedure's name.
            ResultObj.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountAvailableCreditGet")
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAvailableCredit", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the available credit for Account Id {0}): {1}", AccountId, ex.StackTrace)

        Finally

            ' The connection is released only if it reached the Open state.
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return ResultObj

    End Function

    ''' <summary>
    ''' Deletes an Account's Billing Settings from the database.
    ''' </summary>
    ''' <param name="AccountId">The Account Id.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DeleteAccount(ByVal AccountId As Integer) As Response.Result

        ' Deletes the account's billing settings; no value is returned, only a status.
        Dim ResultObj As New Response.Result
        Dim ReturnCode As Integer
        Dim ReturnValue As Integer
        Dim Connection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", "Attempting to delete an Account's Billing Settings from the database.")

        Connection.ConnectionString = BillingData.GetInstance.GetConnStr

        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", String.Format("Executing stored procedure Billing_AccountDelete with parameters (@AccountId: {0}).", AccountId))
            ' Only the account id is sent; the return code comes back through the ByRef argument
            ' and is not inspected.
            ReturnValue = BillingDB.Billing_AccountDelete(Connection, AccountId, ReturnCode)

            ' A non-zero return value leaves the result at its default status, with no failure
            ' set.
            If (ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", "The stored procedure Billing_AccountDelete executed successfully.")
                ResultObj.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountDelete")
            End If

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", "The stored procedure Billing_AccountDelete failed with the following exceptions...")
            ' The failure response names Billing_AccountDelete so the caller can tell which
            ' deletion failed.
            ResultObj.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountDelete")
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Account's Billing Settings: {0}", ex.StackTrace)

        Finally

            ' The open connection is closed and disposed here on both the success and the
            ' SqlException paths.
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return ResultObj

    End Function

    ''' <summary>
    ''' Deletes an Account's Billing Tax Settings from the database.
    ''' </summary>
    ''' <param name="AccountId">The Account Id.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DeleteTaxSettings(ByVal AccountId As Integer) As Response.Result

        ' Removes the account's tax settings only, separately from the billing settings deleted by
        ' DeleteAccount.
        Dim ResultObj As New Response.Result
        Dim ReturnCode As Integer
        Dim ReturnValue As Integer
        Dim Connection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTaxSettings", "Attempting to delete an Account's Tax Settings from the database.")

        Connection.ConnectionString = BillingData.GetInstance.GetConnStr

        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTaxSettings", String.Format("Executing stored procedure Billing_TaxSettingsDelete with parameters (@AccountId: {0}).", AccountId))
            ' The return value of the wrapper, not the ByRef return code, decides success.
            ReturnValue = BillingDB.Billing_TaxSettingsDelete(Connection, AccountId, ReturnCode)

            If (ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTaxSettings", "The stored procedure Billing_TaxSettingsDelete executed successfully.")
                ResultObj.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxSettingsDelete")
            End If

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTaxSettings", "The stored procedure Billing_TaxSettingsDelete failed with the following exceptions...")
            ' SQL failures map to Failure code 3, and the details go to the log and to
            ' AdvancedErrors.
            ResultObj.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_TaxSettingsDelete")
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteTaxSettings", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Account's Tax Settings: {0}", ex.StackTrace)

        Finally

            ' The connection is closed only when it is still open, on every path through the Try.
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return ResultObj

    End Function

    ''' <summary>
    ''' Deletes  Billing Extra Feature Settings from the database.
    ''' </summary>
    ''' <param name="ExtraFeatureId">The Extra Feature Id.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DeleteExtraFeature(ByVal ExtraFeatureId As Integer) As Response.Result

        ' Deletes billing settings keyed by extra feature id rather than by account id.
        Dim ResultObj As New Response.Result
        Dim ReturnCode As Integer
        Dim ReturnValue As Integer
        Dim Connection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteExtraFeature", "Attempting to delete an Extra Feature's Billing Settings from the database.")

        Connection.ConnectionString = BillingData.GetInstance.GetConnStr

        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteExtraFeature", String.Format("Executing stored procedure Billing_ExtraFeatureDelete with parameters (@ExtraFeatureId: {0}).", ExtraFeatureId))
            ' The extra feature id is the only input; success depends on a zero return value.
            ReturnValue = BillingDB.Billing_ExtraFeatureDelete(Connection, ExtraFeatureId, ReturnCode)

            If (ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteExtraFeature", "The stored procedure Billing_ExtraFeatureDelete executed successfully.")
                ResultObj.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureDelete")
            End If

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteExtraFeature", "The stored procedure Billing_ExtraFeatureDelete failed with the following exceptions...")
            ' The failure response records Billing_ExtraFeatureDelete as the procedure name.
            ResultObj.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_ExtraFeatureDelete")
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteExtraFeature", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Extra Feature's Billing Settings: {0}", ex.StackTrace)

        Finally

            ' The connection is closed and disposed once the delete attempt finishes.
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return ResultObj

    End Function

    ''' <summary>
    ''' Deletes  Billing Plan' Settings from the database.
    ''' </summary>
    ''' <param name="PlanId">The Plan's Id.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DeletePlan(ByVal PlanId As Integer) As Response.Result

        ' Deletes billing settings keyed by plan id, following the same connection and result
        ' pattern as the other deletions.
        Dim ResultObj As New Response.Result
        Dim ReturnCode As Integer
        Dim ReturnValue As Integer
        Dim Connection As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeletePlan", "Attempting to delete a Plan's Billing Settings from the database.")

        Connection.ConnectionString = BillingData.GetInstance.GetConnStr

        Try
            Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeletePlan", String.Format("Executing stored procedure Billing_PlanDelete with parameters (@PlanId: {0}).", PlanId))
            ' The plan id is the only input; success depends on a zero return value.
            ReturnValue = BillingDB.Billing_PlanDelete(Connection, PlanId, ReturnCode)

            If (ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeletePlan", "The stored procedure Billing_PlanDelete executed successfully.")
                ResultObj.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanDelete")
            End If

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeletePlan", "The stored procedure Billing_PlanDelete failed with the following exceptions...")
            ' The failure response records Billing_PlanDelete as the procedure name, and each SQL
            ' error is logged below.
            ResultObj.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_PlanDelete")
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeletePlan", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan's Billing Settings: {0}", ex.StackTrace)

        Finally

            ' The connection is closed and disposed when it is open, whichever path led here.
            If (Connection.State = ConnectionState.Open) Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return ResultObj

    End Function
 
#End Region

End Class
End Namespace
