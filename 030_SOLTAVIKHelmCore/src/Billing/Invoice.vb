Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Imports SOLTAVIK.Base.Enumerators

Namespace Billing

    ''' <summary>
    ''' An invoice owns its debits and vouchers, which it loads lazily. It derives its gross total
    ''' from the debits and drives debit completion, payment, promotions, reminders and
    ''' notifications against its parent account.
    ''' </summary>
    Public NotInheritable Class Invoice
        Inherits OrderBase

#Region "Class Constants"
        ''' <summary>
        ''' ClassName is the log class name and also the action name looked up for raised-invoice
        ''' notifications. Renaming it changes which notification templates are found.
        ''' </summary>
        Private Const ClassName As String = "Invoice"
#End Region

#Region "Enumerators"

        Public Enum EnumPaymentReminderType As Byte
            InitialReminder = 1
            SubsequentReminder = 2
            AccountSuspended = 3
        End Enum

        Public Enum InvoiceNotificationType As Byte
            PurchaseInvoiceRaised = 0
            PurchaseInvoicePaid = 1
            RenewalInvoiceRaised = 2
            RenewalInvoicePaid = 3
        End Enum

#End Region ' Enumerators

#Region "Class Level Variables"
        ' Create the class level Fields.
        Private _invoiceId As Integer
        Private _invoiceReferenceNumber As Integer
        Private _dueDate As DateTime
        Private _promotionAccountId As Integer
        Private _isPaid As Boolean
        Private _LastPaymentReminderDate As DateTime
        Private _vouchers As VoucherCollection = Nothing
        Private _debits As TransactionDebitCollection = Nothing

#End Region 'Class Level Variables

#Region "Constructors"

        ''' <summary>
        ''' Creates a new Invoice instance.
        ''' </summary>
        Friend Sub New(ByVal InvoiceId As Integer, ByVal AccountId As Integer, ByVal InvoiceReferenceNumber As Integer, ByVal InvoiceReferenceText As String, ByVal DueDate As DateTime, ByVal NetAmount As Decimal, ByVal TaxAmount As Decimal, ByVal DiscountAmount As Decimal, ByVal GrossAmount As Decimal, ByVal DiscountPercentage As Decimal, ByVal PromotionCode As String, ByVal PromotionAccountId As Integer, ByVal PromotionAmount As Decimal, ByVal PromotionPercentage As Decimal, ByVal TaxApplies As Boolean, ByVal TaxBandName As String, ByVal TaxRate As Decimal, ByVal IsPaid As Boolean, ByVal LastPaymentReminderDate As DateTime, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            ' The base receives p_NullFee as its fee. The gross amount passed here is recomputed
            ' from the debits whenever GrossAmount is read.
            MyBase.New(AccountId, GrossAmount, p_NullFee, DiscountAmount, DiscountPercentage, PromotionPercentage, PromotionAmount, PromotionCode, TaxBandName, TaxRate, TaxAmount, CreationDate, LastModifiedDate)

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "Constructor", "Creating a new object instance.")

            ' Set the class level Fields.
            _invoiceId = InvoiceId
            _invoiceReferenceNumber = InvoiceReferenceNumber
            _dueDate = DueDate
            _promotionAccountId = PromotionAccountId
            _isPaid = IsPaid
            _LastPaymentReminderDate = LastPaymentReminderDate
            Me.TaxApplies = TaxApplies

            ' Set the New flag.
            IsNew = (_invoiceId = -1)
        End Sub

#End Region ' Constructors

#Region "Properties"

        Public ReadOnly Property PendingPayment() As HelmDataObject
            Get
                Dim pp As HelmDataObject = Nothing
                ' The search order is deferred payments, then unauthorised credits, then
                ' form-based gateway transactions, and the first match wins. PaymentPending and
                ' PaymentPendingMethod repeat this order and must be kept in step with it.
                For Each loopDeferredPayment As DeferredPayment In ParentAccount.Billing.DeferredPayments
                    If loopDeferredPayment.Invoices.Contains(Key) Then
                        pp = loopDeferredPayment
                        Exit For
                    End If
                Next

                If pp Is Nothing Then
                    For Each loopTransactionCredit As TransactionCredit In ParentAccount.Billing.Credits
                        ' Authorised credits are skipped, so only a credit still awaiting
                        ' authorisation counts as pending.
                        If Not loopTransactionCredit.IsAuthorised AndAlso loopTransactionCredit.Invoices.Contains(Key) Then
                            pp = loopTransactionCredit
                            Exit For
                        End If
                    Next
                End If

                If pp Is Nothing Then
                    For Each loopFormTransaction As FormBasedPaymentGatewayTransaction In ParentAccount.Billing.FormBasedPaymentGatewayTransactions
                        If loopFormTransaction.Invoices.Contains(Key) Then
                            pp = loopFormTransaction
                            Exit For
                        End If
                    Next
                End If

                ' Returns Nothing when no payment source lists this invoice's Key.
                Return pp
            End Get
        End Property

        ''' <summary>
        ''' True when any of the three payment sources lists this invoice, using the same rules as
        ''' PendingPayment.
        ''' </summary>
        Public Overrides ReadOnly Property PaymentPending() As Boolean
            Get
                Dim p As Boolean = False
                For Each loopDeferredPayment As DeferredPayment In ParentAccount.Billing.DeferredPayments
                    If loopDeferredPayment.Invoices.Contains(Key) Then
                        p = True
                        Exit For
                    End If
                Next

                If Not p Then
                    For Each loopTransactionCredit As TransactionCredit In ParentAccount.Billing.Credits
                        If Not loopTransactionCredit.IsAuthorised AndAlso loopTransactionCredit.Invoices.Contains(Key) Then
                            p = True
                            Exit For
                        End If
                    Next
                End If

                If Not p Then
                    For Each loopFormTransaction As FormBasedPaymentGatewayTransaction In ParentAccount.Billing.FormBasedPaymentGatewayTransactions
                        If loopFormTransaction.Invoices.Contains(Key) Then
                            p = True
                            Exit For
                        End If
                    Next
                End If

                Return p
            End Get
        End Property

        ''' <summary>
        ''' Returns the payment type description, the credit's PaymentSource, or the gateway
        ''' transaction description, depending on which source matched first. Returns String.Empty
        ''' when none matched.
        ''' </summary>
        Public Overrides ReadOnly Property PaymentPendingMethod() As String
            Get
                Dim p As Boolean
                Dim paymentMethod As String = String.Empty

                p = False
                For Each loopDeferredPayment As DeferredPayment In ParentAccount.Billing.DeferredPayments
                    If loopDeferredPayment.Invoices.Contains(Key) Then
                        paymentMethod = loopDeferredPayment.PaymentType.Description
                        p = True
                        Exit For
                    End If
                Next

                If Not p Then
                    For Each loopTransactionCredit As TransactionCredit In ParentAccount.Billing.Credits
                        If Not loopTransactionCredit.IsAuthorised AndAlso loopTransactionCredit.Invoices.Contains(Key) Then
                            paymentMethod = loopTransactionCredit.PaymentSource
                            p = True
                            Exit For
                        End If
                    Next
                End If

                If Not p Then
                    For Each loopFormTransaction As FormBasedPaymentGatewayTransaction In ParentAccount.Billing.FormBasedPaymentGatewayTransactions
                        If loopFormTransaction.Invoices.Contains(Key) Then
                            paymentMethod = loopFormTransaction.TransactionDescription
                            p = True
                            Exit For
                        End If
                    Next
                End If

                Return paymentMethod
            End Get
        End Property

        Public ReadOnly Property DebitTotal() As Decimal
            Get
                DebitTotal = 0

                For Each c As TransactionDebit In Debits
                    ' DebitTotal uses net amounts times quantity, without promotion amounts. For
                    ' example, 10.00 x 3 plus 5.00 x 1 gives 35.00.
                    DebitTotal += c.NetAmount * c.Quantity
                Next

            End Get
        End Property

        ''' <summary>
        ''' Returns the Invoice Id.
        ''' </summary>
        Public ReadOnly Property InvoiceId() As Integer
            Get
                ' Return the Contents of the Property
                Return _invoiceId
            End Get
        End Property

        ''' <summary>
        ''' Returns the Account Id.
        ''' </summary>
        Public Shadows ReadOnly Property AccountId() As Integer
            Get
                ' Return the Contents of the Property
                Return p_accountId
            End Get
        End Property

        ''' <summary>
        ''' Gets the Invoice Payment Reference.
        ''' </summary>
        Public ReadOnly Property InvoiceReference() As String
            Get
                ' Create a locale Variable.
                Dim fResult As String

                ' Check that the Reference is formattable with the Invoice number.
                If ReferenceText.Contains("{0}") Then
                    ' Any "{0}" in the account's reference text is filled with the reference
                    ' number. For example, "INV-{0}" with 42 gives "INV-42". Other brace pairs in
                    ' the text are also read by String.Format, which throws on malformed ones.
                    fResult = String.Format(ReferenceText, _invoiceReferenceNumber)
                    ' Otherwise, return just the Invoice number.
                Else
                    ' Text without a "{0}" placeholder is ignored, and the bare number is
                    ' returned.
                    fResult = _invoiceReferenceNumber.ToString
                End If

                ' Return the Contents of the Property
                Return fResult
            End Get
        End Property

        ''' <summary>
        ''' Gets the Invoice Reference Text.
        ''' </summary>
        Friend ReadOnly Property ReferenceText() As String
            Get
                ' Return the Contents of the Property
                Return ParentAccount.Parent.Billing.InvoiceReferenceText
            End Get
        End Property

        ''' <summary>
        ''' Gets or Sets the Reference Number.
        ''' </summary>
        Friend Property ReferenceNumber() As Integer
            Get
                ' Return the Contents of the Property
                Return _invoiceReferenceNumber
            End Get
            Set(ByVal Value As Integer)
                ' Check whether the Value is being changed.
                If Not (Value = _invoiceReferenceNumber) Then
                    ' Change the Value Property.
                    _invoiceReferenceNumber = Value

                    ' Set the Flag to indicate that the data has been modified.
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the Due Date.
        ''' </summary>
        Public Property DueDateUTC() As DateTime
            Get
                ' Return the Contents of the Property
                Return _dueDate
            End Get
            Set(ByVal Value As DateTime)
                ' Check whether the Value is being changed.
                If Not (Value = _dueDate) Then
                    ' Set the Flag to indicate that the data has been modified.
                    IsDirty = True

                    ' Change the Value Property.
                    _dueDate = Value
                End If
            End Set
        End Property

        Public ReadOnly Property DueDateLocal() As DateTime
            Get
                ' The stored due date is treated as UTC. An Unspecified DateTime is also converted
                ' as if it were UTC.
                Return _dueDate.ToLocalTime
            End Get
        End Property

        ''' <summary>
        ''' Gets the Invoice Gross Amount.
        ''' </summary>
        Public Overrides ReadOnly Property GrossAmount() As Decimal
            Get
                ' Reset the Gross total.
                p_grossAmount = 0

                ' Loop through each Debit, totalling the Gross amount for each total.
                For Each nDebit As TransactionDebit In Debits
                    ' Gross is the unit gross times quantity per debit, and the promotion amount
                    ' is added once per debit, not per unit. For example, 10.00 x 3 plus -5.00
                    ' gives 25.00.
                    p_grossAmount += (nDebit.GrossAmount * nDebit.Quantity)
                    p_grossAmount += nDebit.PromotionAmount
                Next

                ' Round the Total against the currency specified.
                Return Decimal.Round(p_grossAmount, Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Promotion Account Id.
        ''' </summary>
        Friend ReadOnly Property PromotionAccountId() As Integer
            Get
                ' Return the Contents of the Property
                Return _promotionAccountId
            End Get
        End Property

        ''' <summary>
        ''' Gets the Invoice Vouchers.
        ''' </summary>
        Public ReadOnly Property Vouchers() As VoucherCollection
            Get
                ' Vouchers load from InvoiceEngine on the first read. Later reads call Clean on
                ' the cached collection instead of reloading it.
                If _vouchers Is Nothing Then
                    ' Instantiate the Collection object.
                    _vouchers = New VoucherCollection

                    ' Populate the collection.
                    InvoiceEngine.GetInstance.GetVouchers(_invoiceId, _vouchers)
                Else
                    _vouchers.Clean()
                End If

                ' Return the Contents of the Property
                Return _vouchers
            End Get
        End Property

        ''' <summary>
        ''' Gets or Sets whether the Invoice is Paid.
        ''' </summary>
        Public Property IsPaid() As Boolean
            Get
                Return _isPaid
            End Get
            Set(ByVal Value As Boolean)
                ' Check whether the Value is being changed.
                If Not (Value = _isPaid) Then
                    ' Change the Value Property.
                    _isPaid = Value

                    ' Set the Flag to indicate that the data has been modified.
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or Sets Last Payment Reminder Date of the Invoice.
        ''' </summary>
        Public Property LastPaymentReminderDate() As DateTime
            Get
                ' Return the Contents of the Property
                Return _LastPaymentReminderDate
            End Get
            Set(ByVal Value As DateTime)
                ' Check whether the Value is being changed.
                If Not _LastPaymentReminderDate.CompareTo(Value) = 0 Then
                    ' Set the Flag to indicate that the data has been modified.
                    IsDirty = True

                    ' Change the Value Property.
                    _LastPaymentReminderDate = Value
                End If
            End Set
        End Property


        Public ReadOnly Property IsPayable() As Boolean
            Get
                ' Credit equal to NetAmount counts as payable. For example, 50.00 credit against
                ' 50.00 net gives True.
                Return (ParentAccount.Billing.AvailableCredit >= NetAmount)
            End Get
        End Property

        Public Overrides ReadOnly Property CustomTags() As SOLTAVIK.Base.TagTextValueCollection
            Get
                ' The invoice tags are added only while p_customTags is Nothing, on the first
                ' read. Values such as today, duedate and totalcost keep what they held at that
                ' read.
                If p_customTags Is Nothing Then
                    MyBase.CustomTags.Add(New Base.TagTextValue("invoiceref", Me.InvoiceReference))
                    ' NetAmount is formatted with the current culture's decimal separator. For
                    ' example, 12.5 gives "12.50".
                    MyBase.CustomTags.Add(New Base.TagTextValue("totalcost", NetAmount.ToString("0.00")))
                    MyBase.CustomTags.Add(New Base.TagTextValue("itemdescription", Me.InvoiceReference))
                    MyBase.CustomTags.Add(New Base.TagTextValue("today", Base.Utility.FormatDisplayDate(DateTime.Now.Date)))
                    MyBase.CustomTags.Add(New Base.TagTextValue("duedate", Base.Utility.FormatDisplayDate(Me.DueDateLocal)))
                End If

                Return MyBase.CustomTags
            End Get
        End Property

        ''' <summary>
        ''' Gets the Debit Collection.
        ''' </summary>
        Public ReadOnly Property Debits() As TransactionDebitCollection
            Get
                ' Set the active flag if required.
                If _debits Is Nothing Then
                    ' Instantiate the Collection object.
                    _debits = New TransactionDebitCollection

                    ' Populate the collection.
                    InvoiceEngine.GetInstance.GetDebits(Me, _debits)
                Else
                    ' Later reads call Clean on the cached collection and do not reload it. Pay
                    ' and SetComplete set _debits to Nothing to force a reload.
                    _debits.Clean()
                End If

                ' Return the Contents of the Property
                Return _debits
            End Get
        End Property

        ''' <summary>
        ''' Gets the Invoice Action Percentage.
        ''' </summary>
        Public ReadOnly Property ActionedPercentage() As Decimal
            Get
                ' Create a local Variable.
                Dim rPercentage As Decimal = 100

                ' Declare a locale Integer for storing action information.
                Dim aCount As Integer = 0

                ' Check that Debits have been added.
                If Debits.Count = 0 Then
                    ' No Debits have been added, so the Invoice counts as fully actioned.
                    Return rPercentage
                Else
                    ' Loop through the Debits and tally each Complete Debit.
                    For Each nDebit As TransactionDebit In Debits
                        ' Only Complete counts as actioned. ToComplete and Incomplete debits both
                        ' lower the percentage.
                        If nDebit.Status = TransactionDebitStatusEnum.Complete Then
                            ' Increment the Debit tally.
                            aCount += 1
                        End If
                    Next

                    ' Calcualte the Action Percentage.
                    Return Decimal.Round(CDec(aCount / Debits.Count * 100), 2)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the Formatted Gross Amount, followed by the Currency Symbol.
        ''' </summary>
        Public ReadOnly Property FormattedGrossAmount() As String
            Get
                ' Create a Gross Amount string, appending the Currency Symbol.
                Return ParentAccount.Billing.FormatCurrency(GrossAmount, BillingSettingsEnum.CurrencySymbol)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Formatted Tax Amount, followed by the Currency Symbol.
        ''' </summary>
        Public ReadOnly Property FormattedTaxAmount() As String
            Get
                ' Create a Tax Amount string, appending the Currency Symbol.
                Return ParentAccount.Billing.FormatCurrency(TaxAmount, BillingSettingsEnum.CurrencySymbol)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Formatted Net Amount, followed by the Currency Symbol.
        ''' </summary>
        Public ReadOnly Property FormattedNetAmount() As String
            Get
                ' Create a Net Amount string, appending the Currency Symbol.
                Return ParentAccount.Billing.FormatCurrency(NetAmount, BillingSettingsEnum.CurrencySymbol)
            End Get
        End Property

        ''' <summary>
        ''' When no promotion code is set, the getter ends without a Return and Visual Basic yields
        ''' the default False.
        ''' </summary>
        Public ReadOnly Property HasPromotion() As Boolean
            Get
                ' Check that a promotion code has been set.
                If Not PromotionCode = p_NullPromotionCode AndAlso PromotionCode.Length > 0 Then
                    Return True
                End If
            End Get
        End Property

        ' Create a Formatted Text ready for Viewing.
        Public ReadOnly Property FormattedPromotion() As String
            Get
                ' Create a Promotion string if applied.
                Dim fPromotion As String = ""

                ' Check that a promotion code has been set.
                If Not PromotionCode = p_NullPromotionCode AndAlso PromotionCode.Length > 0 Then
                    ' Create a promotion display string.
                    If PromotionPercentage > 0D Then
                        ' With "#.##", 15 gives "15" and 12.50 gives "12.5". Only percentages
                        ' above zero are shown.
                        fPromotion = PromotionCode & " (" & PromotionPercentage.ToString("#.##") & "%)"
                    Else
                        fPromotion = PromotionCode
                    End If

                    ' Format the promotion string.
                    fPromotion = String.Format(Base.TranslationEngine.GetInstance.Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Promotion", 7), fPromotion)
                End If

                ' Return the Promotion string.
                Return fPromotion
            End Get

        End Property

        ''' <summary>
        ''' Gets the Formatted Promotion Amount, followed by the Currency Symbol.
        ''' </summary>
        Public ReadOnly Property FormattedPromotionAmount() As String
            Get
                ' Create a Promotion Amount string, appending the Currency Symbol.
                Return ParentAccount.Billing.FormatCurrency(PromotionAmount, BillingSettingsEnum.CurrencySymbol)
            End Get
        End Property

        ''' <summary>
        ''' The Key is the invoice id as text, and the payment collections match on it. An unsaved
        ''' invoice has the Key "-1" until Save assigns the id.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                ' Return the Invoice Id.
                Return _invoiceId.ToString
            End Get
        End Property
#End Region ' Properties

#Region "Methods"
        ''' <summary>
        ''' Pays the Invoice with any available funds.
        ''' </summary>
        Public Function Pay() As Result
            ' Pay() is a purchase payment that requires available credit to cover the net amount.
            Return Pay(False)
        End Function

        ''' <summary>
        ''' Pays the Invoice with specified funds.
        ''' </summary>
        Public Function Pay(ByVal IsRenewal As Boolean) As Result
            ' This overload always requires funds. Only the Friend overload can complete an
            ' invoice without them.
            Return Pay(IsRenewal, True)
        End Function

        ''' <summary>
        ''' Pays the Invoice with specified funds.
        ''' </summary>
        Friend Function Pay(ByVal IsRenewal As Boolean, ByVal FundsRequired As Boolean) As Result
            ' Create a new Result object.
            Dim fResult As New Result

            ' Declare and instatiate a Response Object.
            Dim mResult As Result = Nothing

            ' Declare a flag to indicate whether all actions on all debits were successful.
            Dim mSuccess As Boolean = True

            Dim itv As New Base.TagTextValueCollection

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "Pay", String.Format("Attempting to pay the Invoice Id {0}.", _invoiceId))

            ' Ensure this Invoice can be paid.
            If FundsRequired AndAlso Not IsPayable Then
                ' Log result.
                Log.Debug(MODULE_NAME, ClassName, "Pay", String.Format("Unable to pay Invoice Id {0} as there is insufficient available credit.", _invoiceId))

                ' Set the Response.
                fResult.SetResponse(ResponseStatus.Failure, 20, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
            Else
                ' Force an update of the Debit data.
                _debits = Nothing

                ' Perform all required Transaction Debit Actions.
                For Each dDebit As TransactionDebit In Debits
                    ' Ensure the Transaction Debit work has not already been completed.
                    If dDebit.Status <> TransactionDebitStatusEnum.Complete Then
                        ' Complete the Debit Action(s).

                        mResult = dDebit.Complete

                        ' Check whether the Debit Action(s) completed successfully.
                        If mResult.Status = ResponseStatus.Failure Then
                            ' The Debit Action(s) did not complete successfully, so the Invoice will not be updated.


                            ' Log result.
                            Log.Debug(MODULE_NAME, ClassName, "Pay", String.Format("Failed to perform required actions against Transaction Debit Id {0} for Invoice Id {1}.", dDebit.DebitId, _invoiceId))

                            fResult.AppendChild(mResult)
                            ' Set the Success flag to false.
                            mSuccess = False
                            ' Processing stops at the first failed debit. Later debits are not
                            ' attempted, and the failure is appended before leaving.
                            Exit For
                        End If
                    End If
                Next

                ' Check that all actions were successful and that funds are available if required.
                If mSuccess AndAlso FundsRequired Then
                    ' Log action.
                    Log.Debug(MODULE_NAME, ClassName, "Pay", String.Format("All Transaction Debit Actions are complete. Attempting to pay the Invoice Id {0}.", _invoiceId))

                    ' Set the Invoice as Paid.
                    _isPaid = True

                    ' Set the Dirty flag.
                    IsDirty = True

                    ' Save the Invoice.
                    mResult = Save()

                    ' Check that the Invoice saved successfully.
                    If mResult.Status = ResponseStatus.Success Then

                        ' Send Invoice Paid Email Alert
                        If IsRenewal Then
                            ' Paid notifications go out only after the save succeeded. Their
                            ' result is kept in mResult but does not change the success response
                            ' set below.
                            mResult = SendNotification(InvoiceNotificationType.RenewalInvoicePaid)
                        Else
                            mResult = SendNotification(InvoiceNotificationType.PurchaseInvoicePaid)
                        End If


                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "Pay", String.Format("Successfully paid Invoice Id {0}.", _invoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Success, 13, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
                    Else
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "Pay", String.Format("Failed to update Invoice Id {0}.", _invoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Failure, 19, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                        ' Append the Response to the Result.
                        fResult.AppendChild(mResult)
                    End If
                Else
                    ' Without FundsRequired, debits are completed but the invoice is neither
                    ' marked paid nor saved here.
                    If mSuccess AndAlso Not FundsRequired Then
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "Pay", String.Format("Successfully manually completed Invoice Id {0}.", _invoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Success, 13, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
                    Else
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "Pay", String.Format("Failed to pay Invoice Id {0}.", _invoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Failure, 19, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                    End If
                End If
            End If

            ' Return the result.
            Return fResult
        End Function


        ''' <summary>
        ''' Mark the Invoice as Complete.
        ''' </summary>
        ''' <returns>False if Invoice failed to complete.</returns>
        Public Function SetComplete(ByVal CreditDays As Integer) As Result

            ' Create a new Result object.
            Dim fResult As New Result

            ' Declare and instatiate a Response Object.
            Dim mResult As Result = Nothing

            ' Declare a flag to indicate whether all actions on all debits were successful.
            Dim mSuccess As Boolean = True

            ' Declare a flag to indicate whether Invoice has not been saved successfully
            Dim updateSuccess As Boolean = True

            Dim itv As New Base.TagTextValueCollection

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "SetComplete", String.Format("Attempting to SetComplete Invoice Id {0}.", _invoiceId))

            ' Force an update of the Debit data.
            _debits = Nothing

            ' Perform all required Transaction Debit Actions.
            For Each dDebit As TransactionDebit In Debits
                ' Ensure the Transaction Debit work has not already been completed.
                If dDebit.Status <> TransactionDebitStatusEnum.Complete Then
                    ' Complete the Debit Action(s).
                    mResult = dDebit.Complete

                    ' Check whether the Debit Action(s) completed successfully.
                    If mResult.Status = ResponseStatus.Failure Then
                        ' The Debit Action(s) did not complete successfully, so the Invoice will not be updated.


                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "SetComplete", String.Format("Failed to perform required actions against Transaction Debit Id {0} for Invoice Id {1}.", dDebit.DebitId, _invoiceId))

                        fResult.AppendChild(mResult)
                        ' Set the Success flag to false.
                        mSuccess = False
                        Exit For
                    End If
                End If
            Next

            ' The due date is reset to midnight UTC today plus CreditDays, and only when every
            ' debit completed. For example, CreditDays 14 gives a due date fourteen days from
            ' today's UTC date. CreditDays 0 makes it due today.
            If mSuccess Then
                ' Set the Due Date.
                DueDateUTC = System.DateTime.UtcNow.Date.AddDays(CreditDays)

                ' Set the Dirty flag.
                IsDirty = True

                ' Save Invoice
                mResult = Save()

                ' Only a failed save turns updateSuccess False, and the save's result is attached
                ' as a child.
                If mResult.Status = ResponseStatus.Failure Then
                    updateSuccess = False
                    fResult.AppendChild(mResult)
                End If

            End If

            If mSuccess AndAlso updateSuccess Then
                ' Log result.
                Log.Debug(MODULE_NAME, ClassName, "SetComplete", String.Format("All Transaction Debit Actions are complete for Invoice Id {0}.", _invoiceId))

                ' Set the Response.
                fResult.SetResponse(ResponseStatus.Success, 13, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
            Else
                ' Log result.
                Log.Debug(MODULE_NAME, ClassName, "SetComplete", String.Format("Failed to SetComplete Invoice Id {0}.", _invoiceId))

                ' Set the Response.
                fResult.SetResponse(ResponseStatus.Failure, 19, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
            End If

            ' Return the result.
            Return fResult
        End Function

        ''' <summary>
        ''' Assigns a Voucher to the Invoice.
        ''' </summary>
        Public Function SetVoucher(ByVal VoucherCode As String) As Result

            ' Create a new Result object.
            Dim fResult As New Result

            ' Declare and instatiate a Response Object.
            Dim mResult As Result = Nothing

            ' Declare a variable for storing the Voucher object.
            Dim myVoucher As Voucher = Nothing

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "SetVoucher", String.Format("Attempting to set the Voucher Code {0} for Invoice Id {1}.", VoucherCode, _invoiceId))

            Try
                ' Check whether the Voucher Code specified exists.
                myVoucher = ParentAccount.Parent.Billing.Voucher(VoucherCode)

                ' A code unknown to the parent account's billing fails with code 14, before any
                ' assignment is tried.
                If myVoucher Is Nothing Then
                    ' Log result.
                    Log.Debug(MODULE_NAME, ClassName, "SetVoucher", String.Format("The Voucher Code {0} specified does not exist for the Parent Account Id {1}.", VoucherCode, ParentAccount.Parent.AccountId))

                    ' Set the Response.
                    fResult.SetResponse(ResponseStatus.Failure, 14, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("vouchercode={0}", VoucherCode))
                Else
                    ' Check that the Voucher is not assigned to another Invoice.
                    If myVoucher.AssignedInvoiceId = p_NullAccountId Then
                        ' Assign the Voucher to this Invoice.
                        mResult = myVoucher.SetInvoice(_invoiceId)

                        ' Check the Result code.
                        If mResult.Status = ResponseStatus.Success Then
                            ' Push the Voucher On to the collection.
                            Me.Vouchers.Add(myVoucher)
                        End If
                        If mResult.Status = ResponseStatus.Success Then
                            ' Log result.
                            Log.Debug(MODULE_NAME, ClassName, "SetVoucher", String.Format("The Voucher Code {0} has been successfully assigned to Invoice Id: {1}.", VoucherCode, _invoiceId))

                            ' Set the Response.
                            fResult.SetResponse(ResponseStatus.Success, 9, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess", String.Format("vouchercode={0}", VoucherCode))
                        Else
                            ' Log result.
                            Log.Debug(MODULE_NAME, ClassName, "SetVoucher", String.Format("Failed to assign Voucher Code {0} to Invoice Id: {1}.", VoucherCode, _invoiceId))

                            ' Set the Response.
                            fResult.SetResponse(ResponseStatus.Failure, 16, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("vouchercode={0}", VoucherCode))

                            ' Append the Response to the Result.
                            fResult.AppendChild(mResult)
                        End If
                    Else
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "SetVoucher", String.Format("The Voucher Code {0} specified is already in use by Invoice Id {1}.", VoucherCode, myVoucher.AssignedInvoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Failure, 15, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("vouchercode={0}", VoucherCode))
                    End If
                End If

            Catch ex As Exception
                ' Log the exception.
                Log.Error(MODULE_NAME, ClassName, "SetVoucher", String.Format("An Exception occurred while setting the Voucher for Invoice Id {0}: {1}.", _invoiceId, ex.Message))

                ' Set the Response.
                fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                ' Set the Advanced Errors.
                fResult.AdvancedErrors = String.Format("An Exception occurred while setting the Voucher for Invoice Id {0}: {1}.", _invoiceId, ex.StackTrace)
            End Try

            ' Return the result.
            Return fResult
        End Function

        ''' <summary>
        ''' Removes the specified Voucher from the Invoice.
        ''' </summary>
        Public Function RemoveVoucher(ByVal VoucherCode As String) As Result

            ' Create a new Result object.
            Dim fResult As New Result

            ' Declare and instatiate a Response Object.
            Dim mResult As Result = Nothing

            ' Declare a variable for storing the Voucher object.
            Dim myVoucher As Voucher = Nothing

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "RemoveVoucher", String.Format("Attempting to remove the Voucher Code {0} from Invoice Id {1}.", VoucherCode, _invoiceId))

            Try
                ' Check whether the Voucher Code specified has a Voucher.
                myVoucher = Vouchers.Entry(VoucherCode, ParentAccount.Parent.AccountId)

                If myVoucher Is Nothing Then
                    ' Log result.
                    Log.Debug(MODULE_NAME, ClassName, "RemoveVoucher", String.Format("The Voucher Code {0} is not assigned to Invoice Id {1}.", VoucherCode, _invoiceId))

                    ' Set the Response.
                    fResult.SetResponse(ResponseStatus.Failure, 17, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("vouchercode={0}", VoucherCode))
                Else
                    ' Remove the Voucher from this Invoice.
                    mResult = myVoucher.SetInvoice(p_NullAccountId)

                    ' Check the Result code.
                    If mResult.Status = ResponseStatus.Success Then
                        ' The voucher leaves the cached list only after the release was stored.
                        Vouchers.Remove(myVoucher)
                    End If

                    ' Check the Result code.
                    If mResult.Status = ResponseStatus.Success Then
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "RemoveVoucher", String.Format("The Voucher Code {0} has been successfully removed from Invoice Id: {1}.", VoucherCode, _invoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Success, 10, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess", String.Format("vouchercode={0}", VoucherCode))
                    Else
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "RemoveVoucher", String.Format("Failed to remove Voucher Code {0} from Invoice Id: {1}.", VoucherCode, _invoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Failure, 18, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("vouchercode={0}", VoucherCode))

                        ' Append the Response to the Result.
                        fResult.AppendChild(mResult)
                    End If
                End If

            Catch ex As Exception
                ' Log the exception.
                Log.Error(MODULE_NAME, ClassName, "RemoveVoucher", String.Format("An Exception occurred while removing the Voucher Code {0} from Invoice Id {1}: {2}.", VoucherCode, _invoiceId, ex.Message))

                ' Set the Response.
                fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                ' Set the Advanced Errors.
                fResult.AdvancedErrors = String.Format("An Exception occurred while removing the VoucherCode {0} from Invoice Id {1}: {2}.", VoucherCode, _invoiceId, ex.StackTrace)
            End Try

            ' Return the result.
            Return fResult
        End Function

        ''' <summary>
        ''' Assigns a Promotion to the Invoice.
        ''' </summary>
        Public Function SetPromotion(ByVal PromotionCode As String) As Result

            ' Create a new Result object.
            Dim fResult As New Result

            ' Declare and instatiate a Response Object.
            Dim mResult As Result = Nothing

            ' Declare a variable for storing the Promotion object.
            Dim myPromotion As Promotion = Nothing

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "SetPromotion", String.Format("Attempting to set the Promotion Code {0} for Invoice Id {1}.", PromotionCode, _invoiceId))

            Try
                ' Get an instance of the system Promotion object by code.
                myPromotion = ParentAccount.Parent.Billing.Promotion(PromotionCode)

                ' Ensure the Promotion is available.
                If myPromotion Is Nothing Then
                    ' Log result.
                    Log.Debug(MODULE_NAME, ClassName, "SetPromotion", String.Format("Unable to set the Promotion Code {0} for Invoice Id {1} as the Promotion is invalid.", PromotionCode, _invoiceId))

                    ' Set the Response.
                    fResult.SetResponse(ResponseStatus.Failure, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("promotioncode={0}", PromotionCode))
                Else
                    ' Check that the Promotion discount code may be used.
                    If myPromotion.IsAvailableForUse(p_accountId, True) Then
                        ' Check that the minimum spend has been reached for the discount to apply.
                        If GrossAmount >= myPromotion.MinimumSpend Then
                            ' Set the Promotion Account Id.
                            _promotionAccountId = myPromotion.AccountId

                            ' Set the Promotion data.
                            Me.Promotion = myPromotion

                            ' Set the Dirty flag.
                            IsDirty = True

                            ' Save the Promotion against the Invoice.
                            mResult = Save()

                            ' Check that the Promotion saved successfully.
                            If mResult.Status = ResponseStatus.Success Then
                                ' Log result.
                                Log.Debug(MODULE_NAME, ClassName, "SetPromotion", String.Format("Successfuly set the Promotion Code {0} for Invoice Id {1}.", PromotionCode, _invoiceId))

                                ' Set the Response.
                                fResult.SetResponse(ResponseStatus.Success, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess", String.Format("promotioncode={0}", myPromotion.PromotionCode))
                            Else
                                ' Log result.
                                Log.Debug(MODULE_NAME, ClassName, "SetPromotion", String.Format("Failed to set the Promotion Code {0} for Invoice Id {1}.", PromotionCode, _invoiceId))

                                ' Set the Response.
                                fResult.SetResponse(ResponseStatus.Failure, 9, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("promotioncode={0}", myPromotion.PromotionCode))
                                ' Append the Response to the Result.
                                fResult.AppendChild(mResult)
                            End If
                        Else
                            ' Log result
                            Log.Debug(MODULE_NAME, ClassName, "SetPromotion", String.Format("Unable to apply discount for Promotion Code {0} as the Invoice does not reach the minimum spend value.", myPromotion.PromotionCode))
                            ' Set the Response
                            fResult.SetResponse(ResponseStatus.Failure, 10, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("promotioncode={0}", myPromotion.PromotionCode))
                        End If
                    Else
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "SetPromotion", String.Format("Unable to use Promotion code: {0}.", myPromotion.PromotionCode))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Failure, 11, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("promotioncode={0}", myPromotion.PromotionCode))
                    End If
                End If

            Catch ex As Exception
                ' Log the exception.
                Log.Error(MODULE_NAME, ClassName, "SetPromotion", String.Format("An Exception occurred while setting the Promotion for Invoice Id {0}: {1}.", _invoiceId, ex.Message))

                ' Set the Response.
                fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                ' Set the Advanced Errors.
                fResult.AdvancedErrors = String.Format("An Exception occurred while setting the Promotion for Transaction Invoice Id {0}: {1}.", _invoiceId, ex.StackTrace)
            End Try

            ' Return the result.
            Return fResult
        End Function

        ''' <summary>
        ''' Removes the Promotion from the Invoice.
        ''' </summary>
        Public Function RemovePromotion() As Result

            ' Create a new Result object.
            Dim fResult As New Result

            ' Declare and instatiate a Response Object.
            Dim mResult As Result = Nothing
            Dim PromotionCode As String = String.Empty

            If Promotion IsNot Nothing Then
                ' The code is captured before removal, so the log and response can still name it
                ' after Promotion is cleared.
                PromotionCode = Promotion.PromotionCode
            End If

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "RemovePromotion", String.Format("Attempting to remove the Promotion Code {0} from Invoice Id {1}.", PromotionCode, _invoiceId))

            Try
                ' Ensure there is a Promotion attached to the Debit.
                If Promotion Is Nothing Then
                    ' Log result.
                    Log.Debug(MODULE_NAME, ClassName, "RemovePromotion", String.Format("Unable to remove from Invoice Id {0} as no Promotion is assigned.", _invoiceId))

                    ' Set the Response.
                    fResult.SetResponse(ResponseStatus.Failure, 12, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                Else
                    ' Remove the Promotion from the Invoice.
                    Promotion = Nothing
                    ' The promotion account id is reset together with the promotion, so a saved
                    ' invoice never keeps one without the other.
                    _promotionAccountId = p_NullAccountId

                    ' Save the change to Promotion against this Account.
                    IsDirty = True
                    ' A failed save leaves Promotion cleared in memory while the stored invoice
                    ' still holds it.
                    mResult = Save()

                    ' Check that the Setting saved successfully.
                    If mResult.Status = ResponseStatus.Success Then
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "RemovePromotion", String.Format("Successfuly removed the Promotion Code {0} from Invoice Id {1}.", PromotionCode, _invoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Success, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess", String.Format("promotioncode={0}", PromotionCode))
                    Else
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "RemovePromotion", String.Format("Failed to remove the Promotion Code {0} from Invoice {1}.", PromotionCode, _invoiceId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Failure, 13, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("promotioncode={0}", PromotionCode))
                        ' Append the Response to the Result.
                        fResult.AppendChild(mResult)
                    End If
                End If

            Catch ex As Exception
                ' Log the exception.
                Log.Error(MODULE_NAME, ClassName, "RemovePromotion", String.Format("The exception {0} occurred while attempting to remove the Promotion Code {1} from Invoice Id {2}.", ex.Message, PromotionCode, _invoiceId))

                ' Set the Response.
                fResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' Set the Advanced Errors.
                fResult.AdvancedErrors = String.Format("The following exception occurred while attempting to remove a Promotion from the Invoice Id {0}: {1}.", _invoiceId, ex.StackTrace)
            End Try

            ' Return the result.
            Return fResult
        End Function

        ''' <summary>
        ''' Adds a Plan Debit against the Invoice.
        ''' </summary>
        Public Function AddPlanDebit(ByVal PlanId As Integer, ByVal PackageId As Integer, ByVal DomainName As String, ByVal OnlineServiceTypeCode As Integer, ByVal Recurrence As Integer, ByVal RecurrenceType As SOLTAVIK.Helm.Core.Enumerators.CostIntervalTypeEnum, ByVal RecurringFee As Decimal, ByVal RecurringTransactionId As Integer, ByVal TransactionDescription As String, ByVal TransactionGrossAmount As Decimal, ByVal TransactionPercentage As Decimal, ByVal TransactionQuantity As Integer, ByVal PlanCostId As Integer, ByVal PromotionCode As String, ByVal PromotionAmount As Decimal, ByVal PromotionPercentage As Decimal, ByRef PlanTransactionDebitRef As PlanTransactionDebit) As Result
            ' Instantiate a Result object
            Dim fResult As New Result
            ' Instantiate a Response
            Dim mResult As Result = Nothing
            Dim TransactionTimeStamp As DateTime

            ' The timestamp is taken before the debit is created.
            TransactionTimeStamp = System.DateTime.UtcNow

            ' Log the Processing Action.
            Log.Debug(MODULE_NAME, ClassName, "AddPlanDebit", String.Format("Attempting to add a Plan Transaction Debit to Invoice Id: {0}.", _invoiceId))

            Try
                ' Instantiate a new Debit object.
                mResult = PlanTransactionDebitEngine.GetInstance.Create(Me, PlanId, PackageId, DomainName, OnlineServiceTypeCode, Recurrence, RecurrenceType, RecurringFee, RecurringTransactionId, TransactionDescription, TransactionDebitStatusEnum.ToComplete, TransactionGrossAmount, TransactionPercentage, TransactionQuantity, PlanCostId, PromotionCode, PromotionAmount, PromotionPercentage, PlanTransactionDebitRef)

                ' Check the Result code.
                If mResult.Status = ResponseStatus.Success Then

                    ' Add the Debit to the Debits collection.
                    Debits.Add(PlanTransactionDebitRef)

                    ' Check whether the account is configured for instant actions.
                    If Not ParentAccount.Billing.CreditDays = 0 Then
                        ' Perform the actions for the debit.
                        mResult = PlanTransactionDebitRef.Complete()

                        ' Check the response.
                        If mResult.Status = ResponseStatus.Success Then
                            ' Log the completed actions.
                            Log.Debug(MODULE_NAME, ClassName, "AddPlanDebit", String.Format("Successfully performed actions against Plan Debit Id {0}.", PlanTransactionDebitRef.DebitId))
                        Else
                            ' Log the failed actions.
                            Log.Debug(MODULE_NAME, ClassName, "AddPlanDebit", String.Format("Failed to perform actions against Plan Debit Id {0}.", PlanTransactionDebitRef.DebitId))

                            ' Append the result.
                            fResult.AppendChild(mResult)
                        End If
                    End If

                End If

                ' Check the Result code.
                If mResult.Status = ResponseStatus.Success Then
                    ' Log the Success.
                    Log.Debug(MODULE_NAME, ClassName, "AddPlanDebit", String.Format("Successfully added Plan Transaction Debit Id {0} to Invoice Id: {1}.", PlanTransactionDebitRef.DebitId, PlanTransactionDebitRef.InvoiceId))

                    ' Set the Response in the Result.
                    fResult.SetResponse(ResponseStatus.Success, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
                    ' Set the DebitId that has been added in the Integer Parameter of the Result.
                    fResult.SetInteger(PlanTransactionDebitRef.DebitId)
                Else
                    ' Log the Failure.
                    Log.Debug(MODULE_NAME, ClassName, "AddPlanDebit", String.Format("Failed to add Plan Transaction Debit to Invoice Id: {0}.", _invoiceId))

                    ' Set the Response in the Result.
                    fResult.SetResponse(ResponseStatus.Failure, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                    ' Append the Response to the Result.
                    fResult.AppendChild(mResult)
                End If

            Catch ex As Exception
                ' Log the exception.
                Log.Error(MODULE_NAME, ClassName, "AddPlanDebit", String.Format("The exception {0} occurred while attempting to add a Plan Debit to Invoice Id {1}.", ex.Message, _invoiceId))

                ' Set the Response in the Result.
                fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                ' Set the Advanced Errors.
                fResult.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Plan Debit to the Invoice Id {0}: {1}.", _invoiceId, ex.StackTrace)
            End Try

            ' Return the Result.
            Return fResult
        End Function

        ''' <summary>
        ''' Adds a Domain Registration Debit against the Invoice.
        ''' </summary>
        Public Function AddDomainRegistrationDebit(ByVal DomainRegistrationId As Integer, ByVal DomainRegistrationExtId As Integer, ByVal DomainRegistrationExtPeriodId As Integer, ByVal DomainRegistrationType As SOLTAVIK.Helm.Core.DomainRegistration.Enumerators.DomainRegistrationTypeEnum, ByVal TransactionDescription As String, ByVal TransactionGrossAmount As Decimal, ByVal TransactionPercentage As Decimal) As Result
            ' Instantiate a Result object
            Dim fResult As New Result
            ' Instantiate a Response
            Dim mResult As Result = Nothing
            Dim Debit As DomainRegistrationTransactionDebit = Nothing
            Dim TransactionTimeStamp As DateTime

            TransactionTimeStamp = System.DateTime.UtcNow

            ' Log the Processing Action.
            Log.Debug(MODULE_NAME, ClassName, "AddDomainRegistrationDebit", String.Format("Attempting to add a Domain Registration Debit to Invoice Id: {0}.", _invoiceId))

            Try
                ' Instantiate a new Debit object.
                mResult = DomainRegistrationTransactionDebitEngine.GetInstance.Create(Me, DomainRegistrationId, DomainRegistrationExtId, DomainRegistrationExtPeriodId, DomainRegistrationType, TransactionDescription, TransactionDebitStatusEnum.ToComplete, CheckFee(TransactionGrossAmount), TransactionPercentage, 1, p_NullAccountId, Debit)

                ' Check the Result code.
                If mResult.Status = ResponseStatus.Success Then

                    ' Add the Debit to the Debits collection.
                    Debits.Add(Debit)

                    ' Check whether the account is configured for instant actions.
                    If Not ParentAccount.Billing.CreditDays = 0 Then
                        ' Perform the actions for the debit.
                        mResult = Debit.Complete()

                        ' Check the response.
                        If mResult.Status = ResponseStatus.Success Then
                            ' Log the completed actions.
                            Log.Debug(MODULE_NAME, ClassName, "AddDomainRegistrationDebit", String.Format("Successfully performed actions against Domain Registration Debit Id {0}.", Debit.DebitId))
                        Else
                            ' Log the failed actions.
                            Log.Debug(MODULE_NAME, ClassName, "AddDomainRegistrationDebit", String.Format("Failed to perform actions against Domain Registration Debit Id {0}.", Debit.DebitId))

                            ' Append the result.
                            fResult.AppendChild(mResult)
                        End If
                    End If
                End If

                ' Check the Result code.
                If mResult.Status = ResponseStatus.Success Then
                    ' Log the Success.
                    Log.Debug(MODULE_NAME, ClassName, "AddDomainRegistrationDebit", String.Format("Successfully added Domain Registration Transaction Debit Id {0} to Invoice Id: {1}.", Debit.DebitId, Debit.InvoiceId))

                    ' Set the Response in the Result.
                    fResult.SetResponse(ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
                    ' Set the DebitId that has been added in the Integer Parameter of the Result.
                    fResult.SetInteger(Debit.DebitId)
                Else
                    ' Log the Failure.
                    Log.Debug(MODULE_NAME, ClassName, "AddDomainRegistrationDebit", String.Format("Failed to add Domain Registration Transaction Debit to Invoice Id: {0}.", _invoiceId))

                    ' Set the Response in the Result.
                    fResult.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                    ' Append the Response to the Result.
                    fResult.AppendChild(mResult)
                End If

            Catch ex As Exception
                ' Log the exception.
                Log.Error(MODULE_NAME, ClassName, "AddDomainRegistrationDebit", String.Format("The exception {0} occurred while attempting to add a Domain Registration Debit to Invoice Id {1}.", ex.Message, _invoiceId))

                ' Set the Response in the Result.
                fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                ' Set the Advanced Errors.
                fResult.AdvancedErrors = String.Format("The following exception occurred while attempting to add an Domain Registration Debit to the Invoice Id {0}: {1}.", _invoiceId, ex.StackTrace)
            End Try

            ' Return the Result.
            Return fResult
        End Function

        ''' <summary>
        ''' Adds an Extra Feature Debit against the Invoice.
        ''' </summary>
        Public Function AddExtraFeatureDebit(ByVal ExtraFeatureId As Integer, ByVal PackageExtraFeatureId As Integer, ByVal PlanTransactionDebitId As Integer, ByVal PackageId As Integer, ByVal Recurrence As Integer, ByVal RecurrenceType As SOLTAVIK.Helm.Core.Enumerators.CostIntervalTypeEnum, ByVal RecurringFee As Decimal, ByVal RecurringTransactionId As Integer, ByVal TransactionDescription As String, ByVal TransactionGrossAmount As Decimal, ByVal TransactionPercentage As Decimal, ByVal TransactionQuantity As Integer, ByVal CostId As Integer, ByVal PromotionCode As String, ByVal PromotionAmount As Decimal, ByVal PromotionPercentage As Decimal, ByRef ExtraFeatureTransactionDebitRef As ExtraFeatureTransactionDebit) As Result
            ' Instantiate a Result object
            Dim fResult As New Result
            ' Instantiate a Response
            Dim mResult As Result = Nothing
            Dim TransactionTimeStamp As DateTime

            TransactionTimeStamp = System.DateTime.UtcNow

            ' Log the Processing Action.
            Log.Debug(MODULE_NAME, ClassName, "AddExtraFeatureDebit", String.Format("Attempting to add an Extra Feature Transaction Debit to Invoice Id: {0}.", _invoiceId))

            Try
                ' Instantiate a new Debit object.
                mResult = ExtraFeatureTransactionDebitEngine.GetInstance.Create(Me, ExtraFeatureId, PackageExtraFeatureId, PlanTransactionDebitId, PackageId, Recurrence, RecurrenceType, RecurringFee, RecurringTransactionId, TransactionDescription, TransactionDebitStatusEnum.ToComplete, TransactionGrossAmount, TransactionPercentage, TransactionQuantity, CostId, ExtraFeatureTransactionDebitRef)

                ' Check the Result code.
                If mResult.Status = ResponseStatus.Success Then

                    ' Set the Extra Feature Promotion Code and Amount.
                    If PromotionCode <> "!$%NULL%$!" Then
                        ExtraFeatureTransactionDebitRef.PromotionCode = PromotionCode
                        ExtraFeatureTransactionDebitRef.PromotionAmount = PromotionAmount
                        ExtraFeatureTransactionDebitRef.PromotionPercentage = PromotionPercentage
                        ExtraFeatureTransactionDebitRef.IsDirty = True

                        ExtraFeatureTransactionDebitRef.Save()
                    End If

                    ' Add the Debit to the Debits collection.
                    Debits.Add(ExtraFeatureTransactionDebitRef)

                    ' Check whether the account is configured for instant actions.
                    If Not ParentAccount.Billing.CreditDays = 0 Then
                        ' Perform the actions for the debit.
                        mResult = ExtraFeatureTransactionDebitRef.Complete()

                        ' Check the response.
                        If mResult.Status = ResponseStatus.Success Then
                            ' Log the completed actions.
                            Log.Debug(MODULE_NAME, ClassName, "AddExtraFeatureDebit", String.Format("Successfully performed actions against Extra Feature Debit Id {0}.", ExtraFeatureTransactionDebitRef.DebitId))
                        Else
                            ' Log the failed actions.
                            Log.Debug(MODULE_NAME, ClassName, "AddExtraFeatureDebit", String.Format("Failed to perform actions against Extra Feature Debit Id {0}.", ExtraFeatureTransactionDebitRef.DebitId))

                            ' Append the result.
                            fResult.AppendChild(mResult)
                        End If
                    End If

                End If

                ' Check the Result code.
                If mResult.Status = ResponseStatus.Success Then
                    ' Log the Success.
                    Log.Debug(MODULE_NAME, ClassName, "AddExtraFeatureDebit", String.Format("Successfully added Extra Feature Transaction Debit Id {0} to Invoice Id: {1}.", ExtraFeatureTransactionDebitRef.DebitId, ExtraFeatureTransactionDebitRef.InvoiceId))

                    ' Set the Response in the Result.
                    fResult.SetResponse(ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
                    ' Set the DebitId that has been added in the Integer Parameter of the Result.
                    fResult.SetInteger(ExtraFeatureTransactionDebitRef.DebitId)
                Else
                    ' Log the Failure.
                    Log.Debug(MODULE_NAME, ClassName, "AddExtraFeatureDebit", String.Format("Failed to add Extra Feature Transaction Debit to Invoice Id: {0}.", _invoiceId))

                    ' Set the Response in the Result.
                    fResult.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                    ' Append the Response to the Result.
                    fResult.AppendChild(mResult)
                End If

            Catch ex As Exception
                ' Log the exception.
                Log.Error(MODULE_NAME, ClassName, "AddExtraFeatureDebit", String.Format("The exception {0} occurred while attempting to add an Extra Feature Debit to Invoice Id {1}.", ex.Message, _invoiceId))

                ' Set the Response in the Result.
                fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                ' Set the Advanced Errors.
                fResult.AdvancedErrors = String.Format("The following exception occurred while attempting to add an Extra Feature Debit to the Invoice Id {0}: {1}.", _invoiceId, ex.StackTrace)
            End Try

            ' Return the Result.
            Return fResult
        End Function

        ''' <summary>
        ''' Adds a Debit against the Invoice.
        ''' </summary>
        Public Function AddDebit(ByVal TransactionDescription As String, ByVal TransactionGrossAmount As Decimal, ByVal TransactionPercentage As Decimal, ByVal TransactionQuantity As Integer, ByVal CostId As Integer) As Result
            ' This overload passes the p_NullPromotionCode marker and zero promotion amount and
            ' percentage, so the debit carries no promotion.
            Return AddDebit(TransactionDescription, TransactionGrossAmount, TransactionPercentage, TransactionQuantity, p_NullPromotionCode, _
            Decimal.Zero, Decimal.Zero, CostId)
        End Function

        Public Function AddDebit(ByVal TransactionDescription As String, ByVal TransactionGrossAmount As Decimal, ByVal TransactionPercentage As Decimal, ByVal TransactionQuantity As Integer, ByVal PromotionCode As String, ByVal PromotionAmount As Decimal, ByVal PromotionPercentage As Decimal, ByVal CostId As Integer) As Result
            ' Instantiate a Result object
            Dim fResult As New Result
            ' Instantiate a Response
            Dim mResult As Result = Nothing
            Dim Debit As TransactionDebit = Nothing
            Dim TransactionTimeStamp As DateTime

            TransactionTimeStamp = System.DateTime.UtcNow

            ' Log the Processing Action.
            Log.Debug(MODULE_NAME, ClassName, "AddDebit", String.Format("Attempting to add a Transaction Debit to Invoice Id: {0}.", _invoiceId))

            Try
                ' Instantiate a new Debit object.
                mResult = TransactionDebitEngine.GetInstance.Create(Me, TransactionDescription, TransactionDebitStatusEnum.Incomplete, TransactionGrossAmount, TransactionPercentage, TransactionQuantity, CostId, PromotionCode, PromotionAmount, PromotionPercentage, Debit)

                ' Check the Result code.
                If mResult.Status = ResponseStatus.Success Then

                    ' Add the Debit to the Debits collection.
                    If Not _debits Is Nothing Then
                        _debits.Add(Debit)

                        ' Check whether the account is configured for instant actions.
                        If Not ParentAccount.Billing.CreditDays = 0 Then
                            ' Perform the actions for the debit.
                            mResult = Debit.Complete()

                            ' Check the response.
                            If mResult.Status = ResponseStatus.Success Then
                                ' Log the completed actions.
                                Log.Debug(MODULE_NAME, ClassName, "AddDebit", String.Format("Successfully performed actions against Debit Id {0}.", Debit.DebitId))
                            Else
                                ' Log the failed actions.
                                Log.Debug(MODULE_NAME, ClassName, "AddDebit", String.Format("Failed to perform actions against Debit Id {0}.", Debit.DebitId))

                                ' Append the result.
                                fResult.AppendChild(mResult)
                            End If
                        End If
                    End If

                End If

                ' Check the Result code.
                If mResult.Status = ResponseStatus.Success Then
                    ' Log the Success.
                    Log.Debug(MODULE_NAME, ClassName, "AddDebit", String.Format("Successfully added Transaction Debit Id {0} to Invoice Id: {1}.", Debit.DebitId, Debit.InvoiceId))

                    ' Set the Response in the Result.
                    fResult.SetResponse(ResponseStatus.Success, 12, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
                    ' Set the DebitId that has been added in the Integer Parameter of the Result.
                    fResult.SetInteger(Debit.DebitId)
                Else
                    ' Log the Failure.
                    Log.Debug(MODULE_NAME, ClassName, "AddDebit", String.Format("Failed to add Transaction Debit to Invoice Id: {0}.", _invoiceId))

                    ' Set the Response in the Result.
                    fResult.SetResponse(ResponseStatus.Failure, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                    ' Append the Response to the Result.
                    fResult.AppendChild(mResult)
                End If

            Catch ex As Exception
                ' Log the exception.
                Log.Error(MODULE_NAME, ClassName, "AddDebit", String.Format("The exception {0} occurred while attempting to add a Debit to Invoice Id {1}.", ex.Message, _invoiceId))

                ' Set the Response in the Result.
                fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                ' Set the Advanced Errors.
                fResult.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Debit to the Invoice Id {0}: {1}.", _invoiceId, ex.StackTrace)
            End Try

            ' Return the Result.
            Return fResult
        End Function

        ''' <summary>
        ''' Issue a payment reminder for this invoice 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SendPaymentReminder() As Result
            '----------------------------------------------------------------------------------------------------
            ' Method   : SendPaymentReminder
            ' Purpose  : It triggers the Notification process for Payment Reminder
            '----------------------------------------------------------------------------------------------------

            Dim isBefore As Boolean
            ' isBefore and disableAccount are declared outside the template loop and are never
            ' reset. A template without PERIODTYPE or DISABLEACCOUNT therefore keeps the value
            ' read from the previous matching template. The first template falls back to False.
            Dim disableAccount As Boolean
            Dim account As Account
            Dim rightNow As DateTime
            Dim templates As ActionNotificationTemplateCollection

            ' Create a new Response object.
            Dim fResult As New Result
            Dim mResult As Result = Nothing

            account = ParentAccount
            ' This is the local calendar date. It is used both for the due check and for the
            ' stamped reminder date.
            rightNow = System.DateTime.Now.Date
            templates = New ActionNotificationTemplateCollection

            ' Load the Notification Templates of the Parent Account.
            mResult = ActionNotificationTemplateEngine.GetInstance.GetActionNotificationTemplates(account.Parent.AccountId, templates)

            Dim daysBeforeDue As Integer
            Dim AccountMessages As AccountMessageCollection
            Dim alerts As AlertCollection
            Dim itemDescription As String
            Dim reminderTemplates As ActionNotificationTemplateCollection

            If mResult.Status = Response.ResponseStatus.Success Then

                ' Each enabled PaymentReminder template is checked on its own, so several
                ' templates can each send a reminder when their dates match.
                For Each template As ActionNotificationTemplate In templates

                    If template.Action = "PaymentReminder" AndAlso template.IsEnabled Then

                        ' PERIOD overwrites this starting value. If a template has no PERIOD
                        ' property, the starting value is used unchanged in the date check below.
                        daysBeforeDue = Structures.VoidValue.VoidInteger

                        ' Read the Reminder settings of the Template.
                        For Each templateProperty As NotificationTemplateProperty In template.TemplateProperties
                            Select Case templateProperty.PropertyName.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                                Case "PERIOD"
                                    ' Integer.Parse and Boolean.Parse throw on malformed property
                                    ' values. No handler exists in this method, so the exception
                                    ' leaves SendPaymentReminder.
                                    daysBeforeDue = Integer.Parse(templateProperty.Value)
                                Case "PERIODTYPE"
                                    If templateProperty.Value = "1" Then
                                        isBefore = True
                                    Else
                                        isBefore = False
                                    End If
                                Case "DISABLEACCOUNT"
                                    disableAccount = Boolean.Parse(templateProperty.Value)
                            End Select
                        Next

                        If isBefore Then
                            ' A PERIODTYPE of "1" negates the offset so the reminder falls before
                            ' the due date. For example, PERIOD 7 with PERIODTYPE 1 fires seven
                            ' days before the due date. Any other PERIODTYPE fires seven days
                            ' after it.
                            daysBeforeDue = -daysBeforeDue
                        End If

                        ' Check that the Reminder is due today and has not yet been sent today.
                        If rightNow.Date.Subtract(DueDateUTC.Date).Days = daysBeforeDue AndAlso LastPaymentReminderDate.Date.CompareTo(rightNow.Date) <> 0 Then

                            alerts = New AlertCollection
                            AccountMessages = New AccountMessageCollection
                            reminderTemplates = New ActionNotificationTemplateCollection

                            ' Log the Event.
                            Log.Debug(MODULE_NAME, ClassName, "SendPaymentReminder", String.Format("Issue a Payment Reminder For Invoice Id {0} At {1} Days", InvoiceId, daysBeforeDue))

                            itemDescription = InvoiceReference
                            If Debits.Count > 0 Then
                                itemDescription = Debits(0).Description
                            End If

                            ' Only the current template goes into the queue call. Other enabled
                            ' reminder templates are handled on their own loop passes and their
                            ' own dates.
                            reminderTemplates.Add(template)
                            mResult = ActionNotificationTemplate.QueueNotification(reminderTemplates, Me, account.Parent, account, account, alerts, AccountMessages)

                            If mResult.Status = Response.ResponseStatus.Success Then
                                mResult = alerts.Send()
                                fResult.AppendChild(mResult)
                                mResult = AccountMessages.Save()
                                fResult.AppendChild(mResult)

                                ' This tests the result of AccountMessages.Save, not alerts.Send.
                                ' The reminder date is stamped and the invoice saved only when the
                                ' messages were stored.
                                If mResult.Status = Response.ResponseStatus.Success Then

                                    ' Log the Event.
                                    Log.Debug(MODULE_NAME, ClassName, "SendPaymentReminder", String.Format("Update Last Payment Reminder Date For Invoice Id {0} At {1} Days", InvoiceId, daysBeforeDue))

                                    ' The stamped date is the local date, the same value the
                                    ' same-day check compares against on the next run.
                                    Me.LastPaymentReminderDate = rightNow
                                    mResult = Save()

                                    ' The account is suspended only when the template asks for it
                                    ' and the invoice save that records the reminder succeeded. If
                                    ' that save fails, the account keeps its status and the
                                    ' reminder may be sent again later.
                                    If mResult.Status = Response.ResponseStatus.Success AndAlso disableAccount Then

                                        ' The account is saved only after SetStatus succeeds, so a
                                        ' refused status change leaves nothing persisted.
                                        mResult = account.SetStatus(SOLTAVIK.Helm.Core.Enumerators.AccountStatusEnum.Suspended, False)
                                        If mResult.Status = Response.ResponseStatus.Success Then
                                            mResult = account.Save()
                                        End If
                                    End If
                                Else

                                    ' Since the notification could not be sent, Append the Result to the Response.
                                    fResult.AppendChild(mResult)

                                End If

                            End If

                        End If

                    End If

                    If mResult.Status = Response.ResponseStatus.Failure Then
                        fResult.AppendChild(mResult)
                    End If
                Next

            End If

            ' Only the last mResult decides the overall response. If the template load fails, the
            ' loop is skipped and that failure is reported. If there are no templates, the load
            ' result stands.
            If mResult.AllStatus = Response.ResponseStatus.Success Then

                ' Log the event.
                Log.Debug(MODULE_NAME, ClassName, "SendPaymentReminder", String.Format("Successfully sent Payment Reminder for Invoice Id: {0}.", _invoiceId))

                ' Set the Success Response.
                fResult.SetResponse(Response.ResponseStatus.Success, 14, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")

            Else

                ' Log the event.
                Log.Debug(MODULE_NAME, ClassName, "SendPaymentReminder", String.Format("Failed to send Payment Reminder for Invoice Id: {0}.", _invoiceId))

                ' Set the Error Response.
                fResult.SetResponse(Response.ResponseStatus.Failure, 23, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")

            End If

            Return fResult
        End Function

        Public Function GetPrintableString(ByVal InvoiceTemplate As String) As String
            '----------------------------------------------------------------------------------------------------
            ' Method   : GetPrintableString
            ' Purpose  : Replaces the tags within the specified Invoice template.
            '----------------------------------------------------------------------------------------------------

            ' Declare a String
            Dim fSummary As String

            ' Instantiate a new Tag Engine
            Dim TagEngine As TagTextEngine = TagTextEngine.GetInstance()

            ' Use the Tag Engine to replace any occuring tags within the string.
            fSummary = TagEngine.ReplaceTags(Me, ParentAccount.Parent, ParentAccount, ParentAccount.Parent, InvoiceTemplate)

            ' Tags in the template are replaced using this invoice and its parent account.
            Return fSummary
        End Function

        Public Function SendNotification(ByVal NotificationType As InvoiceNotificationType) As Result
            Dim AccountMessages As AccountMessageCollection
            Dim params As New Base.TagTextValueCollection

            Dim fResult As New Result
            Dim LocalAccount As Account = ParentAccount
            Dim alerts As AlertCollection

            alerts = New AlertCollection
            AccountMessages = New AccountMessageCollection

            Select Case NotificationType
                Case InvoiceNotificationType.PurchaseInvoiceRaised
                    params.Add(New Base.TagTextValue("isrenewal", "0"))
                    ' Raised notifications use the action named by ClassName, and paid
                    ' notifications use the "InvoicePaid" action. Only enabled templates of that
                    ' action are queued.
                    fResult = ActionNotificationTemplate.QueueNotification(LocalAccount.Parent.ActionNotifications.GetAction(ClassName).GetEnabled, Me, LocalAccount.Parent, LocalAccount, LocalAccount, alerts, AccountMessages)

                Case InvoiceNotificationType.PurchaseInvoicePaid
                    params.Add(New Base.TagTextValue("isrenewal", "0"))
                    fResult = ActionNotificationTemplate.QueueNotification(LocalAccount.Parent.ActionNotifications.GetAction("InvoicePaid").GetEnabled, Me, LocalAccount.Parent, LocalAccount, LocalAccount, alerts, AccountMessages)

                Case InvoiceNotificationType.RenewalInvoiceRaised
                    params.Add(New Base.TagTextValue("isrenewal", "1"))
                    fResult = ActionNotificationTemplate.QueueNotification(LocalAccount.Parent.ActionNotifications.GetAction(ClassName).GetEnabled, Me, LocalAccount.Parent, LocalAccount, LocalAccount, alerts, AccountMessages)

                Case InvoiceNotificationType.RenewalInvoicePaid
                    params.Add(New Base.TagTextValue("isrenewal", "1"))
                    fResult = ActionNotificationTemplate.QueueNotification(LocalAccount.Parent.ActionNotifications.GetAction("InvoicePaid").GetEnabled, Me, LocalAccount.Parent, LocalAccount, LocalAccount, alerts, AccountMessages)
            End Select

            ' Alerts are sent and messages saved only when queuing succeeded. Their results become
            ' children, while the returned status stays that of the queue call.
            If fResult.Status = Response.ResponseStatus.Success Then
                fResult.AppendChild(alerts.Send)
                fResult.AppendChild(AccountMessages.Save)
            End If

            Return fResult
        End Function

        ''' <summary>
        ''' Saves the Invoice.
        ''' </summary>
        Public Overrides Function Save() As Result

            ' Create a new Result object.
            Dim fResult As Result = Nothing

            ' Declare and instatiate a Response Object.
            Dim mResult As Result = Nothing

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "Save", String.Format("Attempting to save Invoice {0} for Account Id {1}.", _invoiceId, p_accountId))

            ' Save the base content.
            fResult = MyBase.Save()

            ' Perform the base save.
            If fResult.Status = Response.ResponseStatus.Success Then
                ' Base content is always saved first. The invoice row is written only when the
                ' base save succeeded and the invoice is dirty or new.
                If IsDirty OrElse IsNew Then
                    Try
                        ' Set the last modified date.
                        LastModifiedDateUTC = DateTime.UtcNow

                        ' Save the data through the data engine.
                        mResult = InvoiceEngine.GetInstance.Save(Me)

                        If mResult.Status = ResponseStatus.Success Then
                            ' Set the Invoice Id in case this is new data.
                            _invoiceId = mResult.GetInteger

                            ' Log result.
                            Log.Debug(MODULE_NAME, ClassName, "Save", String.Format("Successfully saved Invoice Id {0} for Account Id {1}.", _invoiceId, p_accountId))

                            ' Set the Response.
                            fResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")
                        Else
                            ' Log result.
                            Log.Debug(MODULE_NAME, ClassName, "Save", String.Format("Failed to save Invoice Id {0} for Account Id {1}.", _invoiceId, p_accountId))

                            ' Set the Response.
                            fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                            ' Append the Response to the Result.
                            fResult.AppendChild(mResult)
                        End If

                    Catch ex As Exception
                        ' Log the exception.
                        Log.Error(MODULE_NAME, ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Invoice.", ex.Message))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        ' Set the Advanced Errors.
                        fResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Invoice: {0}.", ex.StackTrace)
                    End Try
                Else
                    ' Log result.
                    Log.Debug(MODULE_NAME, ClassName, "Save", String.Format("No data has changed for Invoice Id {0} for Account Id {1}. A save is not required.", _invoiceId, p_accountId))

                    ' Set the Response.
                    fResult.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                End If
            End If

            ' Return a result.
            Return fResult
        End Function

        ''' <summary>
        ''' Deletes the Invoice.
        ''' </summary>
        Public Overrides Function Delete() As Result

            ' Create a new Result object.
            Dim fResult As Result = Nothing

            ' Declare and instatiate a Response Object.
            Dim dResult As Result = Nothing

            ' Create a Success flag.
            Dim mSuccess As Boolean = True

            ' Log action.
            Log.Debug(MODULE_NAME, ClassName, "Delete", String.Format("Attempting to delete the Invoice Id {0} for Account Id {1}.", _invoiceId, p_accountId))

            ' Perform the base delete.
            fResult = MyBase.Delete()

            ' Check the Result.
            If fResult.Status = Response.ResponseStatus.Success Then
                ' Delete the data through the data engine.
                Try
                    ' The invoice row is deleted only after the base delete succeeded. IsDeleted
                    ' is set only when the engine delete succeeds.
                    dResult = InvoiceEngine.GetInstance.Delete(Me)

                    ' Check that the Invoice was deleted.
                    If dResult.Status = ResponseStatus.Success Then
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "Delete", String.Format("Successfully deleted Invoice Id {0} for Account Id {1}.", _invoiceId, p_accountId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess")

                        ' Set the flag to indicate that the object is deleted.
                        IsDeleted = True
                    Else
                        ' Log result.
                        Log.Debug(MODULE_NAME, ClassName, "Delete", String.Format("Failed to delete Invoice Id {0} for Account Id {1}.", _invoiceId, p_accountId))

                        ' Set the Response.
                        fResult.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                        ' Append the Response to the Result.
                        fResult.AppendChild(dResult)
                    End If
                Catch ex As Exception
                    ' Log the exception.
                    Log.Error(MODULE_NAME, ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Invoice.", ex.Message))

                    ' Set the Response.
                    fResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    ' Set the Advanced Errors.
                    fResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Invoice: {0}.", ex.StackTrace)
                End Try
            End If

            ' Return the Result.
            Return fResult
        End Function

#End Region 'Methods

#Region "Private Methods"

        ''' <summary>
        ''' The p_NullFee marker becomes 0 and any other fee passes through unchanged. For example,
        ''' 12.50 stays 12.50.
        ''' </summary>
        Private Function CheckFee(ByVal fee As Decimal) As Decimal
            CheckFee = 0D
            If fee <> p_NullFee Then
                CheckFee = fee
            End If
        End Function

#End Region 'Private Methods 

    End Class

End Namespace
