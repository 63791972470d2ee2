' Gives one account, identified by the id passed to the Friend constructor, its billing view:
' lazily loaded collections of orders, invoices, credits, cards, gateways, promotions, vouchers
' and recurring transactions, typed readers of named billing settings, and operations that create
' billing records and apply credit to invoices and orders. Each collection loads from its engine
' on first read and is then kept. Setting reads go through GetSetting's per-object cache, and
' writes go through SetSetting, which saves, creates or deletes the stored row. Several readers
' fall back to the parent account's billing values.
Option Explicit On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Response.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Core.UserIdentity
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports TagTextEngine = SOLTAVIK.Base.TagTextEngine

Namespace Billing

    ''' <summary>Represents the Billing System for an Account.</summary>
    ''' <remarks>
    ''' </remarks>
    Public NotInheritable Class AccountBilling

        ''' <summary>
        ''' Passed as the class argument of every log call here so entries can be traced to this
        ''' class; the assembly argument is the literal dll name everywhere except FormatCurrency,
        ''' which uses ASSEMBLY_NAME.
        ''' </summary>
        Private Const ClassName As String = "AccountBilling"
        Private Const ASSEMBLY_NAME As String = "HelmCore"

#Region "Private Members"
        ''' <summary>
        ''' Key for every engine call made by this object; set once by the constructor and never
        ''' changed, so one instance always describes one account.
        ''' </summary>
        Private _accountId As Int32
        ''' <summary>
        ''' Holds the Account with _accountId once ParentAccount has loaded it; despite the property
        ''' name this is the account itself, and its own Parent property is the account above it.
        ''' </summary>
        Private _account As Account
        ''' <summary>
        ''' Created on first read of Currency and then reused for the life of this object; nothing
        ''' here reloads it.
        ''' </summary>
        Private _currencySettings As CurrencySetting
        ''' <summary>
        ''' Created on first read of Tax and then reused, in the same way as the currency settings.
        ''' </summary>
        Private _taxSetting As TaxSetting
        ''' <summary>
        ''' For each collection field below, Nothing means not loaded yet: the matching property
        ''' fills it from its engine on first read. Creation methods either add to the field only
        ''' when it is not Nothing or go through the property, which loads it first.
        ''' </summary>
        Private _orders As OrderCollection
        ''' <summary>
        ''' Orders of the customer accounts below this one, filled by GetResellerOrders; kept apart
        ''' from _orders, which holds this account's own orders.
        ''' </summary>
        Private _customerOrders As OrderCollection
        ''' <summary>
        ''' Per-object cache of settings looked up by setting name, created with the object so
        ''' GetSetting can query it straight away. Only GetSetting adds entries and nothing in this
        ''' class removes one, so a setting stays cached for the life of this object once read.
        ''' </summary>
        Private _billingSettings As New HelmObjectList(Of BillingSetting)()
        Private _directPaymentGateways As DirectPaymentGatewayCollection
        ''' <summary>
        ''' Account-level gateways served by PaymentGateways, kept apart from the template gateways
        ''' in _formBasedPaymentGateways served by PaymentGatewayTemplates.
        ''' </summary>
        Private _accountFormBasedPaymentGateways As AccountFormBasedPaymentGatewayCollection
        Private _accountFormBasedPaymentGatewayProperties As AccountFormBasedPaymentGatewayPropertyCollection
        Private _formBasedPaymentGateways As FormBasedPaymentGatewayCollection
        Private _formBasedPaymentGatewayProperties As FormBasedPaymentGatewayPropertyCollection
        Private _promotions As PromotionCollection
        Private _vouchers As VoucherCollection
        Private _invoices As InvoiceCollection
        ''' <summary>
        ''' Transaction credits; Balance, BalanceDue and IsAuthorisationRequired all walk this same
        ''' cached collection.
        ''' </summary>
        Private _credits As TransactionCreditCollection
        Private _creditCards As CreditCardCollection
        Private _recurringTransactions As RecurringTransactionCollection
        Private _formBasedPaymentGatewayTransactions As FormBasedPaymentGatewayTransactionCollection
#End Region

        ''' <summary>Creates the Billing System for an Account.</summary>
        ''' <param name="AccountId">The Id of the Account.</param>
        Friend Sub New(ByVal AccountId As Int32)
            ' Only logs and stores the id; no engine call is made until a property or method needs
            ' data.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            _accountId = AccountId
        End Sub

#Region "Public Properties"
#Region "Access"
        ''' <summary>The all FormBasedPaymentGatewayTransactions for this Account.</summary>
        Public ReadOnly Property FormBasedPaymentGatewayTransactions() As FormBasedPaymentGatewayTransactionCollection
            Get
                ' First read creates the collection and has the engine fill it for this account
                ' id; later reads return the same instance, so every caller of this object shares
                ' one collection.
                If _formBasedPaymentGatewayTransactions Is Nothing Then
                    _formBasedPaymentGatewayTransactions = New FormBasedPaymentGatewayTransactionCollection
                    FormBasedPaymentGatewayTransactionEngine.GetInstance.GetFormBasedPaymentGatewayTransactions(_accountId, _formBasedPaymentGatewayTransactions)
                Else
                    ' Later reads call Clean on the cached instance instead of asking the engine
                    ' again.
                    _formBasedPaymentGatewayTransactions.Clean()
                End If
                Return _formBasedPaymentGatewayTransactions
            End Get
        End Property

        ''' <summary>The specific customer Order for this Account.</summary>
        Default Public ReadOnly Property CustomerOrder(ByVal OrderId As Int32) As Order
            Get
                ' Default property, so billing(id) indexes the customer orders of accounts below
                ' this one, not this account's own orders; Order(id) reads those.
                Return CustomerOrders(OrderId)
            End Get
        End Property

        ''' <summary>The customer Orders for this Reseller Account.</summary>
        Public ReadOnly Property CustomerOrders() As OrderCollection
            Get
                ' Same load-once pattern, but filled by GetResellerOrders, so the collection holds
                ' orders of the customer accounts under this one.
                If _customerOrders Is Nothing Then
                    _customerOrders = New OrderCollection
                    OrderEngine.GetInstance.GetResellerOrders(_accountId, _customerOrders)
                Else
                    _customerOrders.Clean()
                End If
                Return _customerOrders
            End Get
        End Property

        ''' <summary>The Orders for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Orders() As OrderCollection
            Get
                ' Own orders via GetAccountOrders; PayBills and CurrentOrder walk this collection,
                ' and CurrentOrder adds its new shopping-cart order to it.
                If _orders Is Nothing Then
                    _orders = New OrderCollection
                    OrderEngine.GetInstance.GetAccountOrders(_accountId, _orders)
                Else
                    _orders.Clean()
                End If
                Return _orders
            End Get
        End Property

        ''' <summary>The specific Order for this Account.</summary>
        Public ReadOnly Property Order(ByVal OrderId As Int32) As Order
            Get
                ' Looks the id up in Orders, loading that collection first if needed.
                Return Orders(OrderId)
            End Get
        End Property

        ''' <summary>Indicates whether Billing is enabled for this Account.
        ''' </summary>
        Public ReadOnly Property IsBillingEnabled() As Boolean
            Get
                Dim _setting As BillingSetting
                Dim _enabled As Boolean = False

                ' GetSetting applies no conversion to Boolean settings, so the stored text goes
                ' straight to Boolean.Parse, which accepts True or False in any letter case;
                ' SetBoolean writes exactly those strings. With no stored setting billing counts
                ' as disabled.
                _setting = GetSetting("IsBillingEnabled", DataTypeEnum.vbBoolean)

                If Not _setting Is Nothing Then
                    ' Stored text that is not a Boolean string makes Boolean.Parse throw out of
                    ' this getter; nothing here catches it.
                    _enabled = Boolean.Parse(_setting.Value)
                End If

                Return _enabled
            End Get
        End Property

        ''' <summary>The Affiliate system URL for this Account.</summary>
        Public ReadOnly Property AffiliateSystemUrl() As String
            Get
                ' Returns an empty string, not Nothing, when the setting is absent;
                ' SetAffiliateSystemUrl relies on that when comparing the current value.
                Dim _RetVal As String = String.Empty

                Dim setting As BillingSetting = GetSetting("AffiliateSystemUrl", DataTypeEnum.vbString)
                If Not setting Is Nothing Then
                    _RetVal = setting.Value.ToString()
                End If

                Return _RetVal
            End Get
        End Property

        ''' <summary>Gets the payment authorisation mode for this Account.</summary>
        Public ReadOnly Property PaymentAuthorisation() As AuthorisationSettingEnum
            Get
                ' Read as a string and converted with CType to Byte, matching
                ' SetPaymentAuthorisation, which stores the enum through CType to String and so
                ' writes its numeric value, for example "2" for a member whose value is 2.
                Dim _setting As BillingSetting = GetSetting("PaymentAuthorisationMode", DataTypeEnum.vbString)
                Dim _mode As AuthorisationSettingEnum

                If Not _setting Is Nothing Then
                    _mode = CType(_setting.Value, Byte)
                ElseIf Not Me.ParentAccount.Parent Is Nothing Then
                    _mode = ParentAccount.Parent.Billing.DefaultCustomerPaymentAuthorisation
                End If

                ' With neither an own setting nor a parent, _mode keeps the enum's zero value.
                Return _mode
            End Get
        End Property

        ''' <summary>Gets the default customer payment authorisation mode for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property DefaultCustomerPaymentAuthorisation() As AuthorisationSettingEnum
            Get
                ' The value this account hands down to its child accounts; their
                ' PaymentAuthorisation reads it when they have no own setting.
                Dim setting As BillingSetting = GetSetting("DefaultCustomerPaymentAuthorisationMode", DataTypeEnum.vbString)
                Dim mode As AuthorisationSettingEnum

                If Not setting Is Nothing Then
                    mode = CType(setting.Value, Byte)
                Else
                    ' No further fallback: a missing setting means None, so
                    ' SetDefaultCustomerPaymentAuthorisation(None) with nothing stored writes no
                    ' row.
                    mode = AuthorisationSettingEnum.None
                End If

                Return mode
            End Get
        End Property

        ''' <summary>Gets the maximum authorised payment value for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property MaximumAuthorisedPayment() As Decimal
            Get
                ' Read as a decimal, so GetSetting has already rewritten the stored invariant text
                ' in the current culture, and the culture-sensitive Decimal.Parse below reads it
                ' back. Example: stored "12.50" becomes "12,50" under a comma-decimal culture and
                ' parses to 12.5.
                Dim _setting As BillingSetting = GetSetting("MaxAuthorisedPayment", DataTypeEnum.vbDecimal)
                Dim _amount As Decimal

                If Not _setting Is Nothing Then
                    _amount = Decimal.Parse(_setting.Value)
                ElseIf Not Me.ParentAccount.Parent Is Nothing Then
                    ' Falls back to the parent's DefaultCustomerMaximumAuthorisedPayment; with
                    ' neither an own setting nor a parent the result is 0, so under
                    ' NotRequiredForFirstMonthlyCharges any cheque, direct or BACS payment above 0
                    ' needs authorisation.
                    _amount = ParentAccount.Parent.Billing.DefaultCustomerMaximumAuthorisedPayment
                End If

                Return _amount
            End Get
        End Property

        ''' <summary>Gets the default customer maximum authorised payment value for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property DefaultCustomerMaximumAuthorisedPayment() As Decimal
            Get
                ' The value children inherit through MaximumAuthorisedPayment; 0 when absent.
                Dim setting As BillingSetting = GetSetting("DefaultCustomerMaxAuthorisedPayment", DataTypeEnum.vbDecimal)
                Dim amount As Decimal

                If Not setting Is Nothing Then
                    amount = Decimal.Parse(setting.Value)
                End If

                Return amount
            End Get
        End Property


        ''' <summary>Gets the credit days value for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CreditDays() As Integer
            Get
                ' GetSetting applies no conversion for vbInt, and SetInteger stored the integer's
                ' ToString text. A missing setting means 0 credit days, which is then what
                ' PayWithCredit passes to SetComplete.
                Dim setting As BillingSetting = GetSetting("CreditDays", DataTypeEnum.vbInt)
                Dim days As Integer

                If Not setting Is Nothing Then
                    days = Integer.Parse(setting.Value)
                End If

                Return days
            End Get
        End Property

        ''' <summary>Gets the credit limit value for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CreditLimit() As Decimal
            Get
                ' Decimal setting normalised by GetSetting in the same way as
                ' MaximumAuthorisedPayment; 0 when absent.
                Dim setting As BillingSetting = GetSetting("CreditLimit", DataTypeEnum.vbDecimal)
                Dim limit As Decimal

                If Not setting Is Nothing Then
                    limit = Decimal.Parse(setting.Value)
                End If

                Return limit
            End Get
        End Property

        ''' <summary>Indicates whether the Parent Pro-Rata Setting is enabled for this Account. Returns False by default.</summary>
        ''' <remarks></remarks>
        Public ReadOnly Property IsParentProRataEnabled() As Boolean
            Get
                Dim _ParentAccount As Account
                Dim _ProRataSetting As BillingSetting
                Dim _enabled As Boolean = False

                ' Only the existence of a parent is checked; the value comes from this account's
                ' own IsProRataEnabled setting, so the result equals IsProRataEnabled for accounts
                ' with a parent and is False for a top-level account.
                _ParentAccount = ParentAccount.Parent

                If Not _ParentAccount Is Nothing Then
                    _ProRataSetting = GetSetting("IsProRataEnabled", DataTypeEnum.vbBoolean)

                    If Not _ProRataSetting Is Nothing Then
                        _enabled = Boolean.Parse(_ProRataSetting.Value)
                    End If
                End If

                Return _enabled
            End Get
        End Property


        ''' <summary>Indicates whether Pro-Rata Billing is enabled for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property IsProRataEnabled() As Boolean
            Get
                ' The flag is stored only while enabled: disabling deletes the row instead of
                ' writing False, so absence reads as disabled.
                Dim setting As BillingSetting = GetSetting("IsProRataEnabled", DataTypeEnum.vbBoolean)
                Dim enabled As Boolean

                If Not setting Is Nothing Then
                    enabled = Boolean.Parse(setting.Value)
                End If

                Return enabled
            End Get
        End Property

        ''' <summary>Returns the Default Pro-Rata Billing Day of Month for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property DefaultProRataDay() As Byte
            Get
                Dim day As Byte
                ' Read as a string and parsed as Byte; SetDefaultProRataDay writes it with
                ' SetInteger from a Byte, so stored values stay within 0 to 255, and absence reads
                ' as 0.
                Dim setting As BillingSetting = GetSetting("DefaultProRataDay", DataTypeEnum.vbString)

                If Not setting Is Nothing Then
                    day = System.Byte.Parse(setting.Value)
                End If

                Return day
            End Get
        End Property

        ''' <summary>Returns the Pro-Rata Billing Day of Month for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ProRataDayOfMonth() As Byte
            Get
                ' Own day of month first; otherwise, when the account has a parent,
                ' DefaultProRataDay is read through ParentAccount.Billing; with no parent the
                ' result is 0.
                Dim setting As BillingSetting = GetSetting("ProRataDayOfMonth", DataTypeEnum.vbString)
                Dim day As Byte

                If Not setting Is Nothing Then
                    day = System.Byte.Parse(setting.Value)
                ElseIf Not Me.ParentAccount.Parent Is Nothing Then
                    day = ParentAccount.Billing.DefaultProRataDay
                End If

                Return day
            End Get
        End Property

        ''' <summary>Gets the Currency settings for this Account.</summary>
        Public ReadOnly Property Currency() As CurrencySetting
            Get
                ' Built once with the account id and reused; FormatCurrency reads its
                ' DecimalPlaces, Symbol and SymbolPosition.
                If _currencySettings Is Nothing Then _currencySettings = New CurrencySetting(_accountId)
                Return _currencySettings
            End Get
        End Property

        ''' <summary>Gets the Tax settings for this Account
        ''' </summary>
        Public ReadOnly Property Tax() As TaxSetting
            Get
                ' Built once with the account id and reused, as Currency is.
                If _taxSetting Is Nothing Then _taxSetting = New TaxSetting(_accountId)
                Return _taxSetting
            End Get
        End Property

        ''' <summary>Gets the auto-generated invoice reference text for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property InvoiceReferenceText() As String
            Get
                Dim setting As BillingSetting = GetSetting("InvoiceReferenceText", DataTypeEnum.vbString)
                ' Defaults to the marker text "!$%NULL%$!", the same text GetOpenInvoice and
                ' CurrentOrder pass for unset text fields, rather than to an empty string.
                Dim text As String = "!$%NULL%$!"

                If Not setting Is Nothing Then
                    text = setting.Value
                End If

                Return text
            End Get
        End Property

        ''' <summary>Gets the Invoice template for this Account.</summary>
        Public Property InvoiceTemplate() As String
            Get
                Dim _response As Result = Nothing
                Dim _invoiceTemplate As String = ""
                ' The stored template text wins; a missing setting and an empty stored value both
                ' fall back to the default text of the Invoice.htm notification template.
                Dim _templateTextSetting As BillingSetting = GetSetting("InvoiceTemplateText", DataTypeEnum.vbString)

                If Not _templateTextSetting Is Nothing Then
                    _invoiceTemplate = _templateTextSetting.Value
                End If

                If _invoiceTemplate = "" Then
                    _invoiceTemplate = NotificationTemplate.GetTemplateDefaultText("Invoice.htm")
                End If

                Return _invoiceTemplate
            End Get
            Set(ByVal Value As String)
                Dim _response As Result = Nothing

                ' Comparing with the getter makes assigning the current effective text a no-op, so
                ' assigning the default template while no setting exists stores nothing. Assigning
                ' an empty string sends SetString an empty value, which deletes an existing
                ' setting and so brings the default back.
                If Me.InvoiceTemplate <> Value Then
                    _response = Me.SetString("InvoiceTemplateText", Value)
                    If _response.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                   ClassName, _
                                   "InvoiceTemplate", _
                                   String.Format("Successfully updated Currency Symbol setting for Account Id {0}.", _
                                             _accountId))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       ClassName, _
                                       "InvoiceTemplate", _
                                       String.Format("Failed to update Currency Symbol setting for Account Id {0}.", _
                                                 _accountId))
                    End If
                End If
            End Set
        End Property

        ''' <summary>The parent Account.
        ''' </summary>
        ''' <remarks></remarks>
        Private ReadOnly Property ParentAccount() As Account
            Get
                ' Loads the account once through AccountEngine and caches it; while the load
                ' leaves _account Nothing, every read tries again. Callers throughout the class
                ' dereference the result and its Parent directly.
                If _account Is Nothing Then AccountEngine.GetInstance.GetAccount(_accountId, _account)
                Return _account
            End Get
        End Property

        ''' <summary>The specific Promotion for the Account</summary>
        Public ReadOnly Property Promotion(ByVal PromotionCode As String) As Promotion
            Get
                ' Looks the code up in Promotions together with this account id, loading the
                ' collection first if needed.
                Return Promotions(PromotionCode, _accountId)
            End Get
        End Property

        ''' <summary>The current Promotions for this Account.</summary>
        Public ReadOnly Property Promotions() As PromotionCollection
            Get
                Dim _response As Result = Nothing

                If _promotions Is Nothing Then
                    _promotions = New PromotionCollection
                    ' Loaded with GetAllPromotions; CreatePromotion checks this collection for an
                    ' existing code before creating one.
                    PromotionEngine.GetInstance.GetAllPromotions(_accountId, _promotions)
                Else
                    _promotions.Clean()
                End If

                Return _promotions
            End Get
        End Property

        '''<summary>The specific PaymentGatewayTemplate for the Account.</summary>
        Public ReadOnly Property PaymentGatewayTemplate(ByVal FormBasedPaymentGatewayId As Integer) As FormBasedPaymentGateway
            Get
                ' Indexes PaymentGatewayTemplates by template id, loading the templates if they
                ' are not cached.
                Return PaymentGatewayTemplates(FormBasedPaymentGatewayId)
            End Get
        End Property

        ''' <summary>The Payment Gateway Templates for this Account.</summary>
        Public ReadOnly Property PaymentGatewayTemplates() As FormBasedPaymentGatewayCollection
            Get
                Dim _response As Result = Nothing
                If _formBasedPaymentGateways Is Nothing Then
                    _formBasedPaymentGateways = New FormBasedPaymentGatewayCollection
                    ' Template gateways for this account id; CreatePaymentGatewayTemplate adds
                    ' each new template here through the property.
                    FormBasedPaymentGatewayEngine.GetInstance.GetFormBasedPaymentGateways(_accountId, _formBasedPaymentGateways)
                Else
                    _formBasedPaymentGateways.Clean()
                End If
                Return _formBasedPaymentGateways
            End Get
        End Property

        ''' <summary>The specific PaymentGateway for the Account.</summary>
        Public ReadOnly Property PaymentGateway(ByVal AccountFormBasedPaymentGatewayId As Integer) As AccountFormBasedPaymentGateway
            Get
                ' Indexes the account gateways by their own id, which differs from the template id
                ' used by PaymentGatewayTemplate.
                Return PaymentGateways(AccountFormBasedPaymentGatewayId)
            End Get
        End Property

        ''' <summary>The Payment Gateways for this Account.</summary>
        Public ReadOnly Property PaymentGateways() As AccountFormBasedPaymentGatewayCollection
            Get
                Dim _response As Result = Nothing

                If _accountFormBasedPaymentGateways Is Nothing Then
                    _accountFormBasedPaymentGateways = New AccountFormBasedPaymentGatewayCollection
                    ' Account gateways loaded for this id; nothing in this class adds to them.
                    AccountFormBasedPaymentGatewayEngine.GetInstance.GetAccountFormBasedPaymentGateways(_accountId, _accountFormBasedPaymentGateways)
                Else
                    _accountFormBasedPaymentGateways.Clean()
                End If

                Return _accountFormBasedPaymentGateways
            End Get
        End Property

        ''' <summary>The specific Direct Payment Gateway.</summary>
        Public ReadOnly Property DirectPaymentGateway(ByVal DirectPaymentGatewayId As Integer) As DirectPaymentGateway
            Get
                ' Indexes DirectPaymentGateways by id, loading them first if needed.
                Return DirectPaymentGateways(DirectPaymentGatewayId)
            End Get
        End Property

        ''' <summary>The Direct Payment Gateways for this Account.</summary>
        Public ReadOnly Property DirectPaymentGateways() As DirectPaymentGatewayCollection
            Get
                Dim _response As Result = Nothing

                If _directPaymentGateways Is Nothing Then
                    _directPaymentGateways = New DirectPaymentGatewayCollection
                    ' Direct gateways for this account id, loaded once and then cleaned on each
                    ' later read.
                    DirectPaymentGatewayEngine.GetInstance.GetDirectPaymentGateways(_accountId, _directPaymentGateways)
                Else
                    _directPaymentGateways.Clean()
                End If
                Return _directPaymentGateways
            End Get
        End Property

        ''' <summary>The invoices for this account.</summary>
        Public ReadOnly Property Invoices() As InvoiceCollection
            Get
                If _invoices Is Nothing Then
                    _invoices = New InvoiceCollection
                    ' Loads the invoices the engine returns for this account with the two middle
                    ' arguments fixed; Balance subtracts every one of them and OutstandingInvoices
                    ' filters this same collection.
                    InvoiceEngine.GetInstance.GetInvoices(_accountId, 1, Structures.VoidValue.VoidInteger64, _invoices)
                Else
                    _invoices.Clean()
                End If
                Return _invoices
            End Get
        End Property

        ''' <summary>The invoices for this account which are not paid.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property OutstandingInvoices() As InvoiceCollection
            Get
                ' Filters the cached Invoices through its Unpaid member; PayBills pays these in
                ' the order this collection yields them.
                Return Invoices.Unpaid
            End Get
        End Property

        ''' <summary>The vouchers for this account.</summary>
        Public ReadOnly Property Vouchers() As VoucherCollection
            Get
                If _vouchers Is Nothing Then
                    _vouchers = New VoucherCollection
                    ' Loaded by account id; CreateVoucher relies on this property having filled
                    ' _vouchers before it adds to the field directly.
                    VoucherEngine.GetInstance.GetVouchers(_accountId, _vouchers)
                Else
                    _vouchers.Clean()
                End If
                Return _vouchers
            End Get
        End Property

        ''' <summary>Returns a specific Voucher by Code.
        ''' </summary>
        Public ReadOnly Property Voucher(ByVal VoucherCode As String) As Voucher
            Get
                ' Looks the code up together with the account id via Entry, loading the vouchers
                ' first if needed.
                Return Vouchers.Entry(VoucherCode, _accountId)
            End Get
        End Property

        ''' <summary>The transaction credits for this account.</summary>
        Public ReadOnly Property Credits() As TransactionCreditCollection
            Get
                If _credits Is Nothing Then
                    _credits = New TransactionCreditCollection
                    ' Unlike the other loaders this one receives the Account object, so reading
                    ' Credits also loads ParentAccount. The AddCredit overloads add new credits
                    ' here once the collection exists.
                    TransactionCreditEngine.GetTransactionCredits(Me.ParentAccount, _credits)
                Else
                    _credits.Clean()
                End If
                Return _credits
            End Get
        End Property

        ''' <summary>The balance for Account.</summary>
        Public ReadOnly Property Balance() As Decimal
            Get
                ' Net of all credits and all invoices: authorised, unrefunded credits add their
                ' value and every invoice in Invoices, paid or not, subtracts its NetAmount.
                ' Example: an authorised 100, an authorised but refunded 30 and an unauthorised 20
                ' give 100; invoices of 50 and 40 then leave 10.
                Dim _balance As Decimal = 0.0

                For Each _transactionCredit As TransactionCredit In Credits()
                    ' Refunded or unauthorised credits count for nothing; the comparison with True
                    ' adds no condition.
                    If (_transactionCredit.IsAuthorised AndAlso Not _transactionCredit.IsRefunded) = True Then _balance += _transactionCredit.Value
                Next

                ' Invoices are subtracted whatever their paid state; only the credit side filters
                ' entries.
                For Each _invoice_allocation As Invoice In Invoices()
                    _balance -= _invoice_allocation.NetAmount
                Next

                Return _balance
            End Get
        End Property

        ''' <summary>The credit due balance for Account.</summary>
        Public ReadOnly Property BalanceDue() As Decimal
            Get
                ' Same credit sum as Balance, but only invoices whose due date has passed are
                ' subtracted. Example: credits of 100, an overdue invoice of 120 and one not yet
                ' due of 50 give -20; MakeAutoBillingPayment treats a negative result as money
                ' owed.
                Dim _balance As Decimal = 0.0

                For Each _transactionCredit As TransactionCredit In Credits()
                    If (_transactionCredit.IsAuthorised AndAlso Not _transactionCredit.IsRefunded) = True Then _balance += _transactionCredit.Value
                Next

                For Each _invoice_allocation As Invoice In Invoices()

                    ' A CompareTo result of 0 counts an invoice due exactly now as due.
                    If _invoice_allocation.DueDateUTC.CompareTo(DateTime.UtcNow) <= 0 Then
                        _balance -= _invoice_allocation.NetAmount
                    End If
                Next

                Return _balance
            End Get
        End Property

        ''' <summary>The available credit balance for Account.</summary>
        Public ReadOnly Property AvailableCredit() As Decimal
            Get
                Dim _response As Result = Nothing
                Dim _RetVal As Decimal = 0.0

                ' Reads the parent account's billing flag, so the account must have a parent; when
                ' billing is disabled there the result is 0 without asking the engine.
                If Me.ParentAccount.Parent.Billing.IsBillingEnabled Then
                    ' Asked from the engine on every read and never cached, so PayBills sees the
                    ' credit shrink after each invoice it pays.
                    _response = BillingEngine.GetInstance.GetAvailableCredit(_accountId)

                    If _response.Status = ResponseStatus.Success Then
                        ' Rounded to the parent currency's decimal places with midpoints away from
                        ' zero: 12.345 with 2 places gives 12.35, and with 0 places gives 12. A
                        ' failed engine call leaves 0.
                        _RetVal = Decimal.Round(_response.GetDecimal, Me.ParentAccount.Parent.Billing.Currency.DecimalPlaces, MidpointRounding.AwayFromZero)
                    End If
                End If

                Return _RetVal
            End Get
        End Property

        ''' <summary>The credit card for this account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CreditCards() As CreditCardCollection
            Get
                If _creditCards Is Nothing Then
                    _creditCards = New CreditCardCollection
                    ' Loaded by id through a shared engine call; AddCreditCard adds new cards here
                    ' once the collection exists.
                    CreditCardEngine.GetCreditCards(_accountId, _creditCards)
                Else
                    _creditCards.Clean()
                End If
                Return _creditCards
            End Get
        End Property

        ''' <summary>The RecurringTransactions for this account.</summary>
        Public ReadOnly Property RecurringTransactions() As RecurringTransactionCollection
            Get
                If _recurringTransactions Is Nothing Then
                    _recurringTransactions = New RecurringTransactionCollection
                    ' Holds plain, plan and extra-feature recurring transactions alike: each of
                    ' the three creation methods adds its new transaction here when the collection
                    ' is loaded.
                    RecurringTransactionEngine.GetInstance.GetAllRecurringTransactions(_accountId, _recurringTransactions)
                Else
                    _recurringTransactions.Clean()
                End If
                Return _recurringTransactions
            End Get
        End Property

        ''' <summary>Gets the discount percentage value for this Account.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Dim Percentage As Decimal = 0.0
                ' Decimal setting normalised by GetSetting; 0 when absent, which is why
                ' SetDiscountPercentage(0) with nothing stored writes no row.
                Dim setting As BillingSetting = GetSetting("DiscountPercentage", DataTypeEnum.vbDecimal)
                If setting Is Nothing = False Then
                    Percentage = Decimal.Parse(setting.Value)
                End If

                Return Percentage
            End Get
        End Property

        ''' <summary>Gets the Recurring Transaction process interval in days for this Account.</summary>
        Public ReadOnly Property RecurringTransactionDaysBeforeDue() As Byte
            Get
                Dim _days As Byte
                ' Written by SetInteger but read as a string and parsed as Byte;
                ' SetRecurringTransactionDaysBeforeDue passes only a Byte, so values it stores
                ' fit. 0 when absent.
                Dim _intervalSetting As BillingSetting = GetSetting("RecurringTransactionDaysBeforeDue", DataTypeEnum.vbString)
                If Not _intervalSetting Is Nothing Then
                    _days = System.Byte.Parse(_intervalSetting.Value)
                End If

                Return _days
            End Get
        End Property

        ''' <summary>Used to create a Form Based Payment Gateway Template.
        ''' </summary>
        ''' <param name="GatewayName"></param>
        ''' <param name="GatewayURL"></param>
        ''' <param name="GatewayTestURL"></param>
        ''' <param name="SuccessField"></param>
        ''' <param name="SuccessValue"></param>
        ''' <param name="TransactionCodeField"></param>
        ''' <param name="PlugInGuid"></param>
        ''' <param name="DllRequired"></param>
        ''' <param name="ReturnedPaymentRefField"></param>
        ''' <param name="FormBasedPaymentGatewayRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CreatePaymentGatewayTemplate(ByVal GatewayName As String, _
                                                        ByVal GatewayURL As String, _
                                                        ByVal GatewayTestURL As String, _
                                                        ByVal SuccessField As String, _
                                                        ByVal SuccessValue As String, _
                                                        ByVal TransactionCodeField As String, _
                                                        ByVal PlugInGuid As Guid, _
                                                        ByVal DllRequired As Boolean, _
                                                        ByVal ReturnedPaymentRefField As String, _
                                                        ByRef FormBasedPaymentGatewayRef As FormBasedPaymentGateway) As SOLTAVIK.Helm.Response.Result
            ' Demo logins are refused first, then the CreatePaymentGateway permission is checked,
            ' and only then does the engine create the template; the ByRef argument receives the
            ' new gateway.
            Dim _response As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As SOLTAVIK.Helm.Response.Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePaymentGatewayTemplate", String.Format("Attempting create a FormBasedPaymentGatewayTemplate for Account Id {0}.", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePaymentGatewayTemplate", "The current Login is for Demonstration only. A FormBasedPaymentGatewayTemplate cannot be created.")
                ' Returns before the permission check, so a demo login never reaches the
                ' permission check or the engine.
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If (PermissionEngine.GetInstance.CheckPermission("CreatePaymentGateway") = True) Then
                ' The account id, -1 and an empty string are passed alongside the caller's values;
                ' the engine fills FormBasedPaymentGatewayRef on success.
                _innerResponse = FormBasedPaymentGatewayEngine.GetInstance.Create(_accountId, -1, GatewayName, GatewayURL, GatewayTestURL, SuccessField, SuccessValue, TransactionCodeField, "", PlugInGuid, DllRequired, ReturnedPaymentRefField, FormBasedPaymentGatewayRef)

                If _innerResponse.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                ClassName, _
                                "CreatePaymentGatewayTemplate", _
                                String.Format("Successfully created FormBasedPaymentGatewayTemplate {0} for Account Id {1}.", _
                                            GatewayName, _
                                            _accountId))
                    _response.SetResponse(ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess")
                    ' Goes through the property, not the field, so if templates were never loaded
                    ' they are loaded first and the new one is then added.
                    PaymentGatewayTemplates.Add(FormBasedPaymentGatewayRef)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                ClassName, _
                                "CreatePaymentGatewayTemplate", _
                                String.Format("Failed to create FormBasedPaymentGatewayTemplate {0} for Account Id {1}.", _
                                            GatewayName, _
                                            _accountId))
                    _response.SetResponse(ResponseStatus.Fail, 10, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
                    ' The engine's own result is nested as a child so callers can see why creation
                    ' failed.
                    _response.AppendChild(_innerResponse)
                End If
            Else
                ' The log reads the caller's account id by casting the thread's current principal
                ' to UserPrincipal and its identity to UserIdentity; any other principal type
                ' makes these casts throw.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePaymentGatewayTemplate", String.Format("The Account Id: {0} has insufficient permissions to create a FormBasedPaymentGatewayTemplate.", _
                                                                            CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
            Return _response
        End Function

        ''' <summary>Gets a Billing Setting.</summary>
        ''' <param name="SettingName">The name of the Billing Setting.</param>
        ''' <param name="DataType">The DataType used to interpret the value of the Billing Setting.</param>
        ''' <returns>Returns a Billing Setting BillingSetting object.</returns>
        Public Function GetSetting(ByVal SettingName As String, ByVal DataType As DataTypeEnum) As BillingSetting
            ' Returns the named setting or Nothing. A cached setting comes back without touching
            ' the store; otherwise the engine is asked, and a found setting is converted by
            ' DataType and cached. A missing setting is not cached, so every read of it queries
            ' the store again.
            Dim _setting As BillingSetting = Nothing
            Dim _response As SOLTAVIK.Helm.Response.Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                        ClassName, _
                        "GetSetting", _
                        String.Format("Attempting to retrieve Billing Setting {0}.", _
                                    SettingName))

            Try
                'If this Set Setting has been previously retrieved then dont pull it again from the DB
                If _billingSettings.Contains(SettingName) Then
                    _setting = _billingSettings(SettingName)
                Else
                    ' The engine fills _setting ByRef; a success status with _setting still
                    ' Nothing means the account has no such setting.
                    _response = BillingSettingEngine.GetSetting(_accountId, SettingName, _setting)

                    'Add Set Setting to this object's Set Settings and refresh
                    If _response.Status = ResponseStatus.Success _
                       AndAlso Not _setting Is Nothing Then

                        ' Ensure parsing using invariant culture
                        Select Case DataType
                            Case DataTypeEnum.vbDecimal
                                ' Only decimals are rewritten: the stored text is parsed in the
                                ' invariant culture and turned back into text in the current
                                ' culture, so callers can use culture-sensitive Decimal.Parse.
                                ' Example: "1234.5" stays "1234.5" under an English culture and
                                ' becomes "1234,5" under a comma-decimal culture.
                                _setting.Value = Decimal.Parse(_setting.Value, System.Globalization.CultureInfo.InvariantCulture).ToString()
                        End Select

                        ' Cached under its own name; the DataType of the first read decides the
                        ' cached form, since later reads return this object unchanged whatever
                        ' DataType they pass.
                        _billingSettings.Add(_setting)
                    End If
                End If
            Catch _ex As Exception
                ' Exceptions are logged and swallowed; the caller gets whatever _setting held,
                ' which is Nothing or, when the invariant parse threw, a fetched setting left
                ' unconverted and uncached.
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                            ClassName, _
                            "GetSetting", _
                            String.Format("The exception {0} occurred while attempting to retrieve a Billing Setting.", _
                                        _ex.Message))
            End Try

            Return _setting
        End Function

        ''' <summary>Sets a specific Billing Setting.</summary>
        ''' <param name="SettingName">The name of the Billing Setting.</param>
        ''' <param name="Value">The value of the Billing Setting.</param>
        ''' <returns>Returns a Response object.</returns>
        Private Function SetSetting(ByVal SettingName As String, ByVal Value As String) As Result
            ' Decides by existence and value: an existing setting with a non-empty value is saved,
            ' a missing one with a non-empty value is created, an existing one with an empty value
            ' is deleted, and a missing one with an empty value succeeds without touching the
            ' store.
            Dim _setting As BillingSetting
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            _setting = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetSetting", _
                      String.Format("Attempting to set Billing Setting '{0}' Value '{1}' for AccountId {2}.", _
                                 SettingName, _
                                 Value, _
                                 _accountId))

            ' Demo logins are refused before any lookup, for every public setter that routes
            ' through this method.
            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSetting", "The current Login is for Demonstration only. A Billing Setting cannot be set.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            Try
                ' Read as a string, so when this is the first read of a decimal setting it is
                ' cached without conversion; an already cached setting is returned as cached.
                _setting = GetSetting(SettingName, DataTypeEnum.vbString)

                ' Uses And, not AndAlso, so Value.Length is evaluated even when _setting is
                ' Nothing; a Nothing Value therefore throws here and ends in the catch below.
                If _setting IsNot Nothing And Value.Length > 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSetting", "Preparing to set the Billing Setting value.")
                    ' Changes the cached object itself, so later GetSetting calls return the new
                    ' value whether or not Save succeeds.
                    _setting.Value = Value
                    _innerResponse = _setting.Save()

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                   ClassName, _
                                   "SetSetting", _
                                   String.Format("Successfully set Billing Setting {0} value to {1}.", _
                                             _setting.Name, _
                                             _setting.Value))
                        ' The setting name is sent as message data and also set as the result's
                        ' string value.
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", _setting.Name))
                        _response.SetString(_setting.Name)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                   ClassName, _
                                   "SetSetting", _
                                   String.Format("Failed to set Billing Setting {0} value to {1}.", _
                                             _setting.Name, _
                                             _setting.Value))
                        _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", _setting.Name))
                        _response.AppendChild(_innerResponse)
                    End If
                Else
                    If Value.Length > 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                   ClassName, _
                                   "SetSetting", _
                                   String.Format("Preparing to create the Billing Setting {0}.", _
                                             SettingName))
                        ' The engine fills _setting ByRef. The new setting is not added to
                        ' _billingSettings here, so the next GetSetting for it fetches and caches
                        ' it from the store.
                        _innerResponse = BillingSettingEngine.Create(_accountId, SettingName, Value, _setting)
                        If _innerResponse.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       ClassName, _
                                       "SetSetting", _
                                       String.Format("Successfully created Billing Setting {0} with value {1}.", _
                                                 _setting.Name, _
                                                 _setting.Value))
                            _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", _setting.Name))
                            _response.SetString(_setting.Name)
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       ClassName, _
                                       "SetSetting", _
                                       String.Format("Failed to create BillingSetting {0}.", _
                                                 SettingName))
                            _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", _setting.Name))
                            _response.AppendChild(_innerResponse)
                        End If
                    Else
                        ' An empty value for a setting that does not exist counts as success:
                        ' there is nothing to delete.
                        If _setting Is Nothing Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       ClassName, _
                                       "SetSetting", _
                                       String.Format("The Billing Setting {0} does not exist. No database entry will be created.", _
                                                 SettingName))
                            _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", SettingName))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetSetting", String.Format("The Billing Setting {0}'s value is being set to null. The existing database entry will be deleted.", _setting.Name))
                            ' Empty values are never written; an existing row is deleted through
                            ' the setting object instead.
                            _innerResponse = _setting.Delete()
                            If _innerResponse.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           ClassName, _
                                           "SetSetting", _
                                           String.Format("Succesfully deleted Billing Setting {0}.", _setting.Name))
                                _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", _setting.Name))
                                _response.SetString(_setting.Name)
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           ClassName, _
                                           "SetSetting", _
                                           String.Format("Failed to delete Billing Setting {0}.", _setting.Name))
                                _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", _setting.Name))
                                _response.AppendChild(_innerResponse)
                            End If
                        End If
                    End If
                End If
            Catch _ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                           ClassName, _
                           "SetSetting", _
                           String.Format("The exception {0} occurred while attempting to set an Billing Setting.", _
                                     _ex.Message))
                ' Any exception becomes a generic failure whose advanced error text carries the
                ' stack trace.
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                _response.AdvancedErrors = String.Format("The following exception occurred while attempting to set a Billing Setting: {0}.", _
                                                         _ex.StackTrace)
            End Try
            Return _response
        End Function

        ''' <summary>Sets a specific Billing Setting as a String.</summary>
        ''' <param name="SettingName">The name of the Billing Setting.</param>
        ''' <param name="Value">The value of the Billing Setting.</param>
        ''' <returns>Returns a Response object.</returns>
        Public Function SetString(ByVal SettingName As String, ByVal Value As String) As Result
            ' Passes the text through unchanged; an empty string deletes the setting, as
            ' SetSetting decides.
            Return SetSetting(SettingName, Value)
        End Function

        ''' <summary>Sets a specific Billing Setting as an Integer.</summary>
        ''' <param name="SettingName">The name of the Billing Setting.</param>
        ''' <param name="Value">The value of the Billing Setting.</param>
        ''' <returns>Returns a DataResult object.</returns>
        Public Function SetInteger(ByVal SettingName As String, ByVal Value As Integer) As Result
            ' Stores the integer's default ToString text; 0 becomes "0", which is non-empty and so
            ' is saved or created rather than deleted.
            Return SetSetting(SettingName, Value.ToString())
        End Function

        ''' <summary>Sets a specific Billing Setting as a Decimal.</summary>
        ''' <param name="SettingName">The name of the Billing Setting.</param>
        ''' <param name="Value">The value of the Billing Setting.</param>
        ''' <returns>Returns a DataResult object.</returns>
        Public Function SetDecimal(ByVal SettingName As String, ByVal Value As Decimal) As Result
            ' Formats with the invariant culture so the stored text matches the invariant parse in
            ' GetSetting; 0.5 is stored as "0.5" under any culture.
            Return SetSetting(SettingName, Value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>Sets a specific Billing Setting as a Boolean.</summary>
        ''' <param name="SettingName">The name of the Billing Setting.</param>
        ''' <param name="Value">The value of the Billing Setting.</param>
        ''' <returns>Returns a DataResult object.</returns>
        Public Function SetBoolean(ByVal SettingName As String, ByVal Value As Boolean) As Result
            ' Stores "True" or "False", the text Boolean.Parse reads back in IsBillingEnabled and
            ' IsProRataEnabled.
            Return SetSetting(SettingName, Value.ToString)
        End Function

        ''' <summary>Indicates whether a payment of the given amount and type requires authorisation.
        ''' </summary>
        ''' <param name="PaymentAmount"></param>
        ''' <param name="PaymentType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsAuthorisationRequired(ByVal PaymentAmount As Decimal, _
                                                   ByVal PaymentType As TransactionCreditPaymentSourceType) As Boolean
            ' Only cheque, direct and BACS payments can need authorisation; every other payment
            ' source never does. For those three the account's PaymentAuthorisation mode, possibly
            ' inherited from the parent, decides.
            Dim _required As Boolean

            Select Case PaymentType
                Case TransactionCreditPaymentSourceType.Cheque, _
                     TransactionCreditPaymentSourceType.Direct, _
                     TransactionCreditPaymentSourceType.BACS
                    ' A mode value not listed below leaves _required at its default False.
                    Select Case PaymentAuthorisation
                        Case AuthorisationSettingEnum.None
                            _required = False
                        Case AuthorisationSettingEnum.Required
                            _required = True
                        ' Authorisation is required until the account has at least one authorised
                        ' credit; the first one found ends the search, and an account with no
                        ' credits always needs authorisation.
                        Case AuthorisationSettingEnum.NotRequiredAtSignup
                            _required = True
                            For Each _credit As TransactionCredit In Credits
                                If _credit.IsAuthorised Then
                                    _required = False
                                    Exit For
                                End If
                            Next
                        Case AuthorisationSettingEnum.NotRequiredForFirstMonthlyCharges
                            ' Compares with MaximumAuthorisedPayment, itself possibly inherited:
                            ' with a maximum of 50, a payment of 50 needs none and 50.01 needs it.
                            If PaymentAmount > MaximumAuthorisedPayment Then
                                _required = True
                            Else
                                _required = False
                            End If
                    End Select
                Case Else
                    _required = False
            End Select

            Return _required
        End Function

        ''' <summary>Pays as many outstanding Invoices and Orders as possible.
        ''' </summary>
        ''' <param name="AutoAllocateMoney"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PayBills(ByVal AutoAllocateMoney As Boolean) As SOLTAVIK.Helm.Response.Result
            ' Pays outstanding invoices from available credit when asked, then advances orders
            ' awaiting payment. A signing-up account is first approved by its parent unless the
            ' parent has account vetting enabled; if it is still signing up afterwards nothing is
            ' paid.
            Dim _response As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim _success As Boolean = True

            If Me.ParentAccount.IsSignUp Then
                ' Accounts which are still signing up cannot make payments/get things activated etc.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "PayBills", String.Format("Cannot pay outstanding Invoices and Orders for Account Id {0} because it's a signup.", _
                                                    _accountId))
                Dim parent As Account = Me.ParentAccount.Parent
                If Not parent Is Nothing Then
                    ' The parent's EnableAccountVetting property decides whether this method may
                    ' approve the signup itself.
                    Dim vettingProperty As AccountProperty = parent.GetProperty("EnableAccountVetting")

                    ' Approves the child when the property is missing or False; a value that is
                    ' not a Boolean string makes Boolean.Parse throw here, outside the Try block
                    ' below.
                    If Not (Not vettingProperty Is Nothing AndAlso Boolean.Parse(vettingProperty.Value)) Then
                        ' Not vetted ... so activate them up
                        parent.ApproveChild(Me.ParentAccount)
                    End If
                End If
            End If

            ' IsSignUp is read again so that, if ApproveChild has cleared the signup state,
            ' payment goes ahead in the same call.
            If Not Me.ParentAccount.IsSignUp Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "PayBills", String.Format("Attempting to pay outstanding Invoices and Orders for Account Id {0}.", _
                                                    _accountId))

                Try
                    ' Opened inside the Try before any payment, so a connection failure ends in
                    ' the catch before any invoice or order is touched.
                    Dim _connection As New SqlConnection
                    _connection.ConnectionString = BillingData.GetInstance.GetConnStr()
                    _connection.Open()


                    ' Without auto-allocation no invoice is paid and only the order step below
                    ' runs.
                    If AutoAllocateMoney Then
                        'Make payments for active invoices until credit runs out or all active invoices are paid 
                        For Each _invoice As Invoice In OutstandingInvoices()
                            ' AvailableCredit is asked again for each invoice, so it reflects
                            ' earlier payments. Example: credit of 100 and invoices of 60, 30 and
                            ' 20 pay the first two, leave 10, and stop at the third; the loop
                            ' stops at the first invoice it cannot pay rather than trying cheaper
                            ' ones after it.
                            If Me.AvailableCredit >= _invoice.NetAmount Then
                                ' Payment is made by the invoice object itself; a failure is
                                ' logged, clears _success and stops the loop.
                                _innerResponse = _invoice.Pay()
                                If _innerResponse.Status = ResponseStatus.Fail Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                ClassName, _
                                                "PayBills", _
                                                    String.Format("Failed to pay Invoice Id {0} for Account Id {1}.", _
                                                                _invoice.InvoiceId, _
                                                                _accountId))
                                    _success = False
                                    Exit For
                                End If
                            Else
                                ' Records the shortfall, with the available credit formatted to
                                ' two decimals as message data.
                                _innerResponse.SetResponse(ResponseStatus.Fail, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Amount={0}|InvoiceId={1}", Me.AvailableCredit.ToString("0.00"), _invoice.AccountId))
                                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                            ClassName, _
                                            "PayBills", _
                                                String.Format("Failed to pay Invoice Id {0} for Account Id {1} as there is insufficent available credit.", _
                                                            _invoice.InvoiceId, _
                                                            _accountId))
                                _success = False
                                Exit For
                            End If

                            ' Reached only after a successful payment; both failure branches leave
                            ' the loop before this line.
                            _response.AppendChild(_innerResponse)
                        Next
                    End If

                    'Get all active orders and set paid if a payment has been made for them.
                    If _success Then
                        ' Runs only when every invoice step succeeded. IncrementStatus(True) is
                        ' called for each order awaiting payment, and the first failure stops the
                        ' loop and is attached.
                        For Each _order As Order In Orders()
                            If _order.Status = OrderStatus.AwaitingPayment Then
                                _innerResponse = _order.IncrementStatus(True)
                                If _innerResponse.Status = ResponseStatus.Fail Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                               ClassName, _
                                               "PayBills", _
                                                   String.Format("Failed to pay Order Id {0} for Account Id {1}.", _
                                                                _order.OrderId, _
                                                                _accountId))
                                    _response.AppendChild(_innerResponse)
                                    _success = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' The overall status reflects both loops; results of paid invoices are already
                    ' attached as children.
                    If _success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                     ClassName, _
                                     "PayBills", _
                                     String.Format("Successfully paid all bills for Account Id {0}.", _
                                                 _accountId))
                        _response.SetResponse(ResponseStatus.Success, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                     ClassName, _
                                     "PayBills", _
                                     String.Format("Failed to pay all bills for Account Id {0}.", _
                                                 _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 15, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           ClassName, _
                                           "PayBills", _
                                           String.Format("The exception {0} occurred while attempting to pay bills.", _
                                                       _ex.Message))
                    ' Exceptions from any step become a generic failure; payments made before the
                    ' exception are not reversed by this method.
                    _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to pay bills: {0}.", _
                                                            _ex.StackTrace)
                End Try
            End If


            ' When the account is still signing up, no branch sets a status and the new Result is
            ' returned as constructed.
            Return _response
        End Function

        ''' <summary>Used to pay using credit.
        ''' </summary>
        ''' <param name="OrderRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PayWithCredit(ByRef OrderRef As Order) As SOLTAVIK.Helm.Response.Result
            ' Moves a single order out of AwaitingPayment and completes the invoice that step
            ' produces, passing CreditDays to SetComplete. An order in any other status is left
            ' alone and reported as success.
            Dim _response As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim _invoice As Invoice = Nothing
            Dim _success As Boolean = True

            Try
                If OrderRef.Status = OrderStatus.AwaitingPayment Then
                    ' _invoice starts as Nothing; the SetComplete call below relies on this call
                    ' supplying the invoice through its first argument.
                    _innerResponse = OrderRef.IncrementStatus(_invoice, False, False)
                    If _innerResponse.Status = ResponseStatus.Fail Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                   ClassName, _
                                   "PayWithCredit", _
                                       String.Format("Failed to increment status to ToComplete for Order Id {0} for Account Id {1}.", _
                                                    OrderRef.OrderId, _
                                                    _accountId))
                        _response.AppendChild(_innerResponse)
                        _success = False
                    Else
                        _innerResponse = _invoice.SetComplete(CreditDays)
                        If _innerResponse.Status = ResponseStatus.Fail Then
                            _response.AppendChild(_innerResponse)
                            _success = False
                        End If
                    End If

                End If

                ' _success stays True when the order was not awaiting payment, so that case also
                ' reports success.
                If _success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "PayWithCredit", _
                              String.Format("Successfully created invoices for Account Id {0}.", _
                                          _accountId))
                    _response.SetResponse(ResponseStatus.Success, 11, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "PayWithCredit", _
                              String.Format("Failed to create invoices for Account Id {0}.", _
                                          _accountId))
                    _response.SetResponse(ResponseStatus.Fail, 22, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                End If

            Catch _ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "PayWithCredit", _
                          String.Format("The exception {0} occurred while attempting to pay with credit.", _
                                      _ex.Message))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                _response.AdvancedErrors = String.Format("The following exception occurred while attempting to pay with credit: {0}.", _
                                                         _ex.StackTrace)
            End Try

            Return _response
        End Function

        ''' <summary>Sets the Recurring Transactions Process Interval for this Account.</summary>
        ''' <param name="Days">How many days the account bill will go due before the Recurring Transaction next execution date.</param>
        ''' <returns>Returns a DataResult object.</returns>
        Public Function SetRecurringTransactionDaysBeforeDue(ByVal Days As Byte) As Result
            ' Sets how many days before its due date a recurring transaction is processed; an
            ' unchanged value returns success without writing.
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetRecurringTransactionProcessInterval", _
                      String.Format("Attempting to set the Recurring Transaction Days Before Due for Account Id {0}.", _
                                 _accountId))

            ' Compares with the stored value, 0 when absent, so Days of 0 with nothing stored
            ' returns here and writes nothing.
            If RecurringTransactionDaysBeforeDue = Days Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetRecurringTransactionProcessInterval", String.Format("The Recurring Transaction Process Interval setting has not changed for Account Id {0}.", _
                                                                            _accountId))
                _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "RecurringTransactionDaysBeforeDue"))
                Return _response
            End If

            ' Zero with a stored setting deletes the row directly through the setting object
            ' instead of storing "0"; every other value goes through SetInteger.
            If Days = 0 AndAlso Not GetSetting("RecurringTransactionDaysBeforeDue", DataTypeEnum.vbInt) Is Nothing Then
                _innerResponse = GetSetting("RecurringTransactionDaysBeforeDue", DataTypeEnum.vbInt).Delete()
            Else
                _innerResponse = SetInteger("RecurringTransactionDaysBeforeDue", Days)
            End If

            If _innerResponse.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetRecurringTransactionProcessInterval", String.Format("Successfully updated Recurring Transaction Days Before Due setting for Account Id {0}.", _
                                                                            _accountId))
                _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "RecurringTransactionDaysBeforeDue"))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetRecurringTransactionProcessInterval", String.Format("Failed to update Recurring Transaction Days Before Due setting for Account Id {0}.", _
                                                                                                           _accountId))
                _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "RecurringTransactionDaysBeforeDue"))
                _response.AppendChild(_innerResponse)
            End If

            Return _response
        End Function

        ''' <summary>Sets the Discount Percentage setting for this Account.
        ''' </summary>
        ''' <param name="Percentage"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDiscountPercentage(ByVal Percentage As Decimal) As Result
            ' Compares with the current value first; equal values, including 0 when no setting
            ' exists, return success without a write, and any other value is stored with invariant
            ' formatting through SetDecimal.
            Dim _response As Result = Nothing
            Dim _utcNow As DateTime = DateTime.UtcNow

            If Me.DiscountPercentage = Percentage Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                            ClassName, _
                            "SetDiscountPercentage", _
                            String.Format("The Discount Percentage has not changed for Account Id {0}.", _
                                        _accountId))

                _response = New Result
                _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "DiscountPercentage"))
                Return _response
            Else
                _response = SetDecimal("DiscountPercentage", Percentage)

                If _response.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "SetDiscountPercentage", _
                              String.Format("Successfully updated Discount Percentage setting for Account Id {0}.", _
                                          _accountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "SetDiscountPercentage", _
                              String.Format("Failed to update Discount Percentage setting for Account Id {0}.", _
                                          _accountId))
                End If

                Return _response
            End If
        End Function

        ''' <summary>Creates a TransactionCredit for this Account.
        ''' </summary>
        ''' <param name="Description"></param>
        ''' <param name="CreditType"></param>
        ''' <param name="CreditCardRef"></param>
        ''' <param name="Value"></param>
        ''' <param name="PaymentRef"></param>
        ''' <param name="IsRefunded"></param>
        ''' <param name="AuthorisationNumber"></param>
        ''' <param name="PaymentSource"></param>
        ''' <param name="PaymentSourceType"></param>
        ''' <param name="PaymentSourceId"></param>
        ''' <param name="OrdersRef"></param>
        ''' <param name="InvoicesRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddCredit(ByVal Description As String, _
                                    ByVal CreditType As CreditTypeEnum, _
                                    ByRef CreditCardRef As CreditCard, _
                                    ByVal Value As Decimal, _
                                    ByVal PaymentRef As String, _
                                    ByVal IsRefunded As Boolean, _
                                    ByVal AuthorisationNumber As String, _
                                    ByVal PaymentSource As String, _
                                    ByVal PaymentSourceType As TransactionCreditPaymentSourceType, _
                                    ByVal PaymentSourceId As Int32, _
                                    ByRef OrdersRef As OrderCollection, _
                                    ByRef InvoicesRef As InvoiceCollection) As Result

            ' Creates the credit through the engine, marked authorised when
            ' IsAuthorisationRequired says none is needed, then either pays the given invoices and
            ' orders straight away if authorised or, for direct and form-based payments, attaches
            ' them to the credit.
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing
            Dim _credit As TransactionCredit = Nothing
            Dim _creditCardId As Integer = Structures.VoidValue.VoidInteger

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddCredit", String.Format("Attempting add a Transaction Credit for Account Id: {0}", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddCredit", "The current Login is for Demonstration only. A Transaction Credit cannot be added.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            ' Without the CreateTransactionCredit permission the still-empty result is returned;
            ' no status is set and nothing is logged.
            If Not PermissionEngine.GetInstance.CheckPermission("CreateTransactionCredit") Then Return _response

            Try
                ' A Nothing card leaves the id at VoidInteger, which is what the card-less
                ' overloads end up passing.
                If Not CreditCardRef Is Nothing Then _creditCardId = CreditCardRef.CreditCardId
                ' The authorised flag is computed through ParentAccount.Billing, the Billing
                ' object of the loaded Account, rather than through Me; the other full overload
                ' calls IsAuthorisationRequired on Me.
                _innerResponse = TransactionCreditEngine.Create(Me.ParentAccount, _
                                                                     Description, _
                                                                     CreditType, _
                                                                     _creditCardId, _
                                                                     Not ParentAccount.Billing.IsAuthorisationRequired(Value, PaymentSourceType), _
                                                                     Value, _
                                                                     PaymentRef, _
                                                                     IsRefunded, _
                                                                     False, _
                                                                     AuthorisationNumber, _
                                                                     PaymentSource, _
                                                                     PaymentSourceType, _
                                                                     PaymentSourceId, _
                                                                     _credit)

                If _innerResponse.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                               ClassName, _
                               "AddCredit", _
                               String.Format("Successfully created Transaction Credit Id {0}.", _
                                            _credit.TransactionCreditId))
                    _response.AppendChild(_innerResponse)
                    ' The new credit joins the cached credits only when they are loaded, so
                    ' Balance and IsAuthorisationRequired then see it without a reload.
                    If Not _credits Is Nothing Then _credits.Add(_credit)

                    ' Authorised credits settle at once: unpaid invoices are paid and awaiting
                    ' orders advanced, with failures attached but not stopping either loop.
                    If _credit.IsAuthorised Then
                        For Each _invoice As Invoice In InvoicesRef
                            If Not _invoice.IsPaid Then
                                _innerResponse = _invoice.Pay()
                                If _innerResponse.Status = ResponseStatus.Fail Then _response.AppendChild(_innerResponse)
                            End If
                        Next
                        For Each _order As Order In OrdersRef
                            If _order.Status = OrderStatus.AwaitingPayment Then
                                _innerResponse = _order.IncrementStatus(True)
                                If _innerResponse.Status = ResponseStatus.Fail Then _response.AppendChild(_innerResponse)
                            End If
                        Next
                    Else
                        ' Unauthorised credits from direct or form-based sources are linked to the
                        ' given invoices and orders; unauthorised credits from any other source
                        ' are linked to nothing.
                        If PaymentSourceType = TransactionCreditPaymentSourceType.Direct OrElse _
                           PaymentSourceType = TransactionCreditPaymentSourceType.FormBased Then
                            For Each _invoice As Invoice In InvoicesRef
                                _innerResponse = _credit.AddInvoice(_invoice)
                                If _innerResponse.Status = ResponseStatus.Fail Then _response.AppendChild(_innerResponse)
                            Next
                            For Each _order As Order In OrdersRef
                                _innerResponse = _credit.AddOrder(_order)
                                If _innerResponse.Status = ResponseStatus.Fail Then _response.AppendChild(_innerResponse)
                            Next
                        End If
                    End If
                    ' The new credit's id is returned as the result's integer value whenever
                    ' creation succeeded.
                    _response.SetInteger(_credit.TransactionCreditId)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "AddCredit", _
                                  String.Format("Failed to create Transaction Credit for Account Id {0}.", _
                                              _accountId))
                    _response.SetResponse(ResponseStatus.Fail, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                    _response.AppendChild(_innerResponse)
                End If

            Catch _ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                           ClassName, _
                           "AddCredit", _
                               String.Format("The exception {0} occurred while attempting to add a Transaction Credit.", _
                                               _ex.Message))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                _response.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Transaction Credit: {0}.", _
                                                        _ex.StackTrace)
            End Try

            Return _response
        End Function

        ''' <summary>Creates a TransactionCredit for this Account.
        ''' </summary>
        ''' <param name="Description"></param>
        ''' <param name="CreditType"></param>
        ''' <param name="CreditCardRef"></param>
        ''' <param name="Value"></param>
        ''' <param name="PaymentRef"></param>
        ''' <param name="IsRefunded"></param>
        ''' <param name="AuthorisationNumber"></param>
        ''' <param name="PaymentSource"></param>
        ''' <param name="PaymentSourceType"></param>
        ''' <param name="PaymentSourceId"></param>
        ''' <param name="AutoAllocateMoney"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddCredit(ByVal Description As String, _
                                    ByVal CreditType As CreditTypeEnum, _
                                    ByRef CreditCardRef As CreditCard, _
                                    ByVal Value As Decimal, _
                                    ByVal PaymentRef As String, _
                                    ByVal IsRefunded As Boolean, _
                                    ByVal AuthorisationNumber As String, _
                                    ByVal PaymentSource As String, _
                                    ByVal PaymentSourceType As TransactionCreditPaymentSourceType, _
                                    ByVal PaymentSourceId As Int32, _
                                    ByVal AutoAllocateMoney As Boolean) As Result

            ' Same creation as the overload above, but instead of explicit invoices and orders it
            ' can run PayBills to spend the account's available credit.
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing
            Dim _credit As TransactionCredit = Nothing
            Dim _creditCardId As Integer = Structures.VoidValue.VoidInteger

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddCredit", String.Format("Attempting add a Transaction Credit for Account Id: {0}", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddCredit", "The current Login is for Demonstration only. A Transaction Credit cannot be added.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If Not PermissionEngine.GetInstance.CheckPermission("CreateTransactionCredit") Then Return _response

            Try
                If Not CreditCardRef Is Nothing Then _creditCardId = CreditCardRef.CreditCardId
                ' Authorisation is decided on this object directly.
                _innerResponse = TransactionCreditEngine.Create(Me.ParentAccount, _
                                                                     Description, _
                                                                     CreditType, _
                                                                     _creditCardId, _
                                                                     Not IsAuthorisationRequired(Value, PaymentSourceType), _
                                                                     Value, _
                                                                     PaymentRef, _
                                                                     IsRefunded, _
                                                                     False, _
                                                                     AuthorisationNumber, _
                                                                     PaymentSource, _
                                                                     PaymentSourceType, _
                                                                     PaymentSourceId, _
                                                                     _credit)

                If _innerResponse.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                               ClassName, _
                               "AddCredit", _
                               String.Format("Successfully created Transaction Credit Id {0}.", _
                                            _credit.TransactionCreditId))
                    _response.AppendChild(_innerResponse)
                    If Not _credits Is Nothing Then _credits.Add(_credit)

                    ' Only an authorised credit with auto-allocation triggers PayBills; otherwise
                    ' the credit is just created and cached.
                    If _credit.IsAuthorised AndAlso AutoAllocateMoney Then
                        _innerResponse = PayBills(AutoAllocateMoney)
                        ' The status stays Success even when PayBills fails; only the message
                        ' number differs, and PayBills' result is attached either way.
                        If _innerResponse.Status = ResponseStatus.Success Then
                            _response.SetResponse(ResponseStatus.Success, 9, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess")
                        Else
                            _response.SetResponse(ResponseStatus.Success, 16, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                        End If
                        _response.AppendChild(_innerResponse)
                    End If


                    _response.SetInteger(_credit.TransactionCreditId)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "AddCredit", _
                                  String.Format("Failed to create Transaction Credit for Account Id {0}.", _
                                              _accountId))
                    _response.SetResponse(ResponseStatus.Fail, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                    _response.AppendChild(_innerResponse)
                End If

            Catch _ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                           ClassName, _
                           "AddCredit", _
                               String.Format("The exception {0} occurred while attempting to add a Transaction Credit.", _
                                               _ex.Message))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                _response.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Transaction Credit: {0}.", _
                                                        _ex.StackTrace)
            End Try

            Return _response
        End Function

        ''' <summary>Creates a TransactionCredit for this Account.
        ''' </summary>
        ''' <param name="Description"></param>
        ''' <param name="CreditType"></param>
        ''' <param name="Value"></param>
        ''' <param name="PaymentRef"></param>
        ''' <param name="IsRefunded"></param>
        ''' <param name="AuthorisationNumber"></param>
        ''' <param name="PaymentSource"></param>
        ''' <param name="PaymentSourceType"></param>
        ''' <param name="PaymentSourceId"></param>
        ''' <param name="OrdersRef"></param>
        ''' <param name="InvoicesRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddCredit(ByVal Description As String, _
                                    ByVal CreditType As CreditTypeEnum, _
                                    ByVal Value As Decimal, _
                                    ByVal PaymentRef As String, _
                                    ByVal IsRefunded As Boolean, _
                                    ByVal AuthorisationNumber As String, _
                                    ByVal PaymentSource As String, _
                                    ByVal PaymentSourceType As TransactionCreditPaymentSourceType, _
                                    ByVal PaymentSourceId As Int32, _
                                    ByRef OrdersRef As OrderCollection, _
                                    ByRef InvoicesRef As InvoiceCollection) As Result

            ' Card-less form of the invoice-and-order overload: forwards Nothing as the card, so
            ' the credit carries VoidInteger as its card id.
            Return Me.AddCredit(Description, CreditType, Nothing, Value, PaymentRef, IsRefunded, AuthorisationNumber, PaymentSource, PaymentSourceType, PaymentSourceId, OrdersRef, InvoicesRef)

        End Function

        ''' <summary>Creates a TransactionCredit for this Account.</summary>
        ''' <returns>Returns a Response object.</returns>
        Public Function AddCredit(ByVal Description As String, _
                                    ByVal CreditType As CreditTypeEnum, _
                                    ByVal Value As Decimal, _
                                    ByVal PaymentRef As String, _
                                    ByVal IsRefunded As Boolean, _
                                    ByVal AuthorisationNumber As String, _
                                    ByVal PaymentSource As String, _
                                    ByVal PaymentSourceType As TransactionCreditPaymentSourceType, _
                                    ByVal PaymentSourceId As Int32, _
                                    ByVal AutoAllocateMoney As Boolean) As Result

            ' Card-less form of the auto-allocating overload, forwarding Nothing as the card.
            Return Me.AddCredit(Description, CreditType, Nothing, Value, PaymentRef, IsRefunded, AuthorisationNumber, PaymentSource, PaymentSourceType, PaymentSourceId, AutoAllocateMoney)

        End Function

        ''' <summary>Redeems a specific Voucher for an Amount.
        ''' </summary>
        ''' <param name="Description"></param>
        ''' <param name="CreditType"></param>
        ''' <param name="Value"></param>
        ''' <param name="PaymentRef"></param>
        ''' <param name="IsRefunded"></param>
        ''' <param name="AuthorisationNumber"></param>
        ''' <param name="PaymentSource"></param>
        ''' <param name="PaymentSourceType"></param>
        ''' <param name="PaymentSourceId"></param>
        ''' <param name="AutoAllocateMoney"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ApplyVoucher(ByVal Description As String, _
                                            ByVal CreditType As CreditTypeEnum, _
                                            ByVal Value As Decimal, _
                                            ByVal PaymentRef As String, _
                                            ByVal IsRefunded As Boolean, _
                                            ByVal AuthorisationNumber As String, _
                                            ByVal PaymentSource As String, _
                                            ByVal PaymentSourceType As TransactionCreditPaymentSourceType, _
                                            ByVal PaymentSourceId As Int32, _
                                            ByVal AutoAllocateMoney As Boolean) As Result

            ' Forwards every argument to the card-less auto-allocating AddCredit; no voucher is
            ' looked up or changed here, so Value is the amount the caller derived from the
            ' voucher.
            Return Me.AddCredit(Description, CreditType, Nothing, Value, PaymentRef, IsRefunded, AuthorisationNumber, PaymentSource, PaymentSourceType, PaymentSourceId, AutoAllocateMoney)

        End Function

        ''' <summary>Makes a single payment for Orders and Invoices.
        ''' </summary>
        ''' <param name="FailIfNoDefaultCard"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function MakeAutoBillingPayment(ByVal FailIfNoDefaultCard As Boolean) As SOLTAVIK.Helm.Response.Result
            ' Settles what the account owes: with a non-negative BalanceDue it spends credit
            ' through PayBills, otherwise it charges the absolute amount due to the account's
            ' first default credit card.
            Dim _response As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
            Dim _account As Account = ParentAccount
            Dim _variables As TagTextValueCollection = New TagTextValueCollection
            Dim _creditcardsCollection As CreditCardCollection
            Dim _BillingMakePayment As BillingMakePayment
            Dim _foundDefaultCredicard As Boolean = False

            ' For the moment if there's a balance due... we'll try a Pay
            ' Bills - then continue with the CC stuff to pay for the lot
            If BalanceDue >= 0 Then
                ' Called on ParentAccount.Billing, the Billing object of the loaded Account,
                ' rather than on Me.
                _innerResponse = ParentAccount.Billing.PayBills(True)
            Else

                'Retrieve all the credit cards
                _creditcardsCollection = New CreditCardCollection
                ' Fetched into a local collection rather than through the cached CreditCards; if
                ' no default card turns up, this lookup's result is what remains in
                ' _innerResponse.
                _innerResponse = CreditCardEngine.GetCreditCards(ParentAccount.AccountId, _creditcardsCollection)

                'Find the default card
                For Each _creditcards As CreditCard In _creditcardsCollection
                    If _creditcards.IsDefault Then
                        _foundDefaultCredicard = True
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "MakeAutoBillingPayment", String.Format("Found a Default Credit Card {0} ... ", _creditcards.DisplayCardNumber))
                        _BillingMakePayment = New BillingMakePayment(_account)
                        ' The amount charged is the absolute value of BalanceDue, so a balance due
                        ' of -45.20 charges 45.20.
                        _innerResponse = _BillingMakePayment.Pay(_creditcards, _
                                                    Math.Abs(BalanceDue), _
                                                    String.Empty, _
                                                    _account, _
                                                    True)

                        If _innerResponse.Status = ResponseStatus.Success Then
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "MakeAutoBillingPayment", String.Format("Account {0} Has Been Paid {1}", ParentAccount.AccountId, Math.Abs(Balance)))
                        Else
                            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "MakeAutoBillingPayment", String.Format("Payment {0} For Account {1} Has Failed {2}", Math.Abs(BalanceDue), ParentAccount.AccountId, _innerResponse.StatusDescription))
                        End If
                        ' Only the first default card is tried; its result, success or failure, is
                        ' what the method reports.
                        Exit For
                    End If
                Next

                ' With no default card and FailIfNoDefaultCard False, the outcome is the card
                ' lookup's status, so a successful lookup without a default card reports success.
                If Not _foundDefaultCredicard AndAlso FailIfNoDefaultCard Then
                    _innerResponse.SetResponse(ResponseStatus.Fail, 20, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                End If
            End If

            ' Whatever happened, the inner result is wrapped in this method's own success or
            ' failure message and attached on failure.
            If _innerResponse.Status = ResponseStatus.Success Then
                _response.SetResponse(ResponseStatus.Success, 10, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess")
            Else
                _response.SetResponse(ResponseStatus.Fail, 21, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                _response.AppendChild(_innerResponse)
            End If

            Return _response
        End Function

        ''' <summary>Creates a CreditCard for this Account.</summary>
        ''' <returns>Returns a Result object.</returns>
        Public Function AddCreditCard(ByVal CardTypeName As String, _
                               ByVal FriendlyName As String, _
                               ByVal CardNumber As String, _
                               ByVal CardHolderName As String, _
                               ByVal HolderAddressLine1 As String, _
                               ByVal HolderAddressLine2 As String, _
                               ByVal HolderAddressLine3 As String, _
                               ByVal HolderTown As String, _
                               ByVal HolderCounty As String, _
                               ByVal HolderCountyCode As String, _
                               ByVal HolderCountryCode As String, _
                               ByVal HolderPostcode As String, _
                               ByVal StartMonth As Short, _
                               ByVal StartYear As Short, _
                               ByVal ExpiryMonth As Short, _
                               ByVal ExpiryYear As Short, _
                               ByVal IssueNumber As Short, _
                               ByVal IsDefault As Boolean, _
                               ByRef CreditCardRef As CreditCard) As Result
            ' Demo logins are refused, then the CreateCreditCard permission is required, and the
            ' expiry month must be 1 to 12 before the engine is called.
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddCreditCard", String.Format("Attempting add a Credit card for Account Id: {0}", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddCreditCard", "The current Login is for Demonstration only. A Credit Card cannot be added.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If PermissionEngine.GetInstance.CheckPermission("CreateCreditCard") = True Then
                Try
                    ' The expiry month is the only field validated here; every other field goes to
                    ' the engine as given.
                    If ExpiryMonth > 0 AndAlso ExpiryMonth < 13 Then
                        If ExpiryYear < 100 Then
                            ' Expands a two-digit expiry year with the current century: the first
                            ' two digits of the current year are kept and the value, zero-padded
                            ' to two digits, appended, so 7 becomes those two digits followed by
                            ' "07". Years of 100 or more pass unchanged, and StartYear is not
                            ' expanded.
                            ExpiryYear = Short.Parse(DateTime.UtcNow.Year.ToString.Remove(2, 2) & ExpiryYear.ToString().PadLeft(2, "0"c))
                        End If
                        _innerResponse = CreditCardEngine.Create(_accountId, CardTypeName, FriendlyName, CardNumber, CardHolderName, HolderAddressLine1, HolderAddressLine2, HolderAddressLine3, HolderTown, HolderCounty, HolderCountyCode, HolderCountryCode, HolderPostcode, StartMonth, StartYear, ExpiryMonth, ExpiryYear, IssueNumber, IsDefault, CreditCardRef)

                        If _innerResponse.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "AddCreditCard", _
                                          String.Format("Successfully created Credit Card {0}.", _
                                                      CreditCardRef.CreditCardId))
                            _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess", String.Format("friendlyname={0}", CreditCardRef.FriendlyName))
                            _response.SetInteger(CreditCardRef.CreditCardId)
                            ' Added to the cached cards only when they are loaded; the new card id
                            ' is returned as the result's integer.
                            If Not _creditCards Is Nothing Then _creditCards.Add(CreditCardRef)


                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "AddCreditCard", _
                                          String.Format("Failed to create Credit Card {0}.", _
                                                      FriendlyName))
                            _response.SetResponse(ResponseStatus.Fail, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError", String.Format("friendlyname={0}", FriendlyName))
                            _response.AppendChild(_innerResponse)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "AddCreditCard", _
                                          String.Format("Unable to create Credit Card {0} as the specified expiry month is invalid.", _
                                                        FriendlyName))
                        _response.SetResponse(ResponseStatus.Fail, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError", String.Format("friendlyname={0}", FriendlyName))
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                               ClassName, _
                               "AddCreditCard", _
                                   String.Format("The exception {0} occurred while attempting to add a Credit Card.", _
                                                   _ex.Message))
                    _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to add a Credit Card: {0}.", _
                                                            _ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    ClassName, _
                    "AddCreditCard", _
                    String.Format("The Account Id: {0} has insufficient permissions to add a Credit Card.", _
                                  CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
            Return _response
        End Function

        ''' <summary>Creates a RecurringTransaction for this Account.</summary>
        ''' <param name="Recurrence">Recurring in RecurrenceTypeEnum e.g. Wednesday (7) in Days (5)</param>
        ''' <param name="RecurrenceType">RecurrenceTypeEnum expressing what the Recurrence is recurring in. e.g. Wednesday (7) in Days (5)</param>
        ''' <param name="RecurringFee">The total cost for this Recurring Transaction.</param>
        ''' <param name="Description">Text used to describe this Recurring Transaction.</param>
        ''' <param name="PromotionRef">The Promotion Id to be applied to the Recurring Transaction.</param>
        ''' <param name="Quantity">The number of times the Recurring Transaction will occur. 0 (zero) for ongoing recurring.</param>
        ''' <param name="StartDate">The date and time in UTC this Recurring Transaction will start.</param>
        ''' <returns>Returns a Response object.</returns>
        Public Function AddRecurringTransaction(ByVal Recurrence As Integer, _
                                                ByVal RecurrenceType As RecurringTransactionIntervalEnum, _
                                                ByVal RecurringFee As Decimal, _
                                                ByVal Description As String, _
                                                ByRef PromotionRef As Promotion, _
                                                ByVal Quantity As Int32, _
                                                ByVal StartDate As DateTime) As Result
            ' Creates a plain recurring transaction for this account, allowed for the account's
            ' own login or for a login holding CreateRecurringTransaction.
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing
            Dim _recurringTransaction As RecurringTransaction = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddRecurringTransaction", String.Format("Attempting create a Recurring Transaction for Account Id: {0}", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddRecurringTransaction", "The current Login is for Demonstration only. A Recurring Transaction cannot be created.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            ' SystemSetting.CurrentLogin decides the own-account case, while the denial log below
            ' reads the login from the thread principal.
            If SystemSetting.CurrentLogin.AccountId = _accountId OrElse PermissionEngine.GetInstance.CheckPermission("CreateRecurringTransaction") Then
                Try
                    ' StartDate fills two argument positions; the engine returns the new
                    ' transaction ByRef.
                    _innerResponse = RecurringTransactionEngine.GetInstance.Create(_accountId, _
                                                                                    Description, _
                                                                                    StartDate, _
                                                                                    Recurrence, _
                                                                                    RecurrenceType, _
                                                                                    RecurringFee, _
                                                                                    StartDate, _
                                                                                    PromotionRef, _
                                                                                    Quantity, _
                                                                                    _recurringTransaction)

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                   ClassName, _
                                   "AddRecurringTransaction", _
                                       String.Format("Successfully created Recurring Transaction {0} for Account Id {1}.", _
                                                   _recurringTransaction.RecurringTransactionId, _
                                                   _recurringTransaction.AccountId))
                        _response.SetResponse(ResponseStatus.Success, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess")

                        ' Joins the cached recurring transactions only when they are loaded.
                        If Not _recurringTransactions Is Nothing Then _recurringTransactions.Add(_recurringTransaction)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                    ClassName, _
                                    "AddRecurringTransaction", _
                                        String.Format("Failed to create Recurring Transaction for Account Id {0}.", _
                                                    _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 14, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                        _response.AppendChild(_innerResponse)
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                               ClassName, _
                               "AddRecurringTransaction", _
                                   String.Format("The exception {0} occurred while attempting to create a Recurring Transaction.", _
                                                 _ex.Message))
                    _response.SetResponse(ResponseStatus.Fail, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Recurring Transaction: {0}.", _
                                                            _ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "AddRecurringTransaction", _
                          String.Format("The Account Id: {0} has insufficient permissions to create a Recurring Transaction.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Creates a RecurringTransaction for this Account.</summary>
        ''' <param name="Description">Text used to describe this Plan Recurring Transaction.</param>
        ''' <param name="PromotionCode">The Promotion Code to be applied to the Plan Recurring Transaction.</param>		
        ''' <param name="Quantity">The number of times the Plan Recurring Transaction will occur. 0 (zero) for ongoing recurring.</param>
        ''' <param name="StartDate">The date and time in UTC this Plan Recurring Transaction will start.</param>
        ''' <returns>Returns a Response object.</returns>
        Public Function AddPlanRecurringTransaction(ByVal Description As String, _
                                                    ByVal PromotionCode As String, _
                                                    ByVal Quantity As Int32, _
                                                    ByVal StartDate As DateTime, _
                                                    ByRef PlanCostRef As PlanCost, _
                                                    ByRef PackageRef As Package) As Result
            ' Creates a recurring transaction priced from a plan cost for one of this account's
            ' packages, optionally with a plan promotion found by code.
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing
            Dim _recurringTransaction As PlanRecurringTransaction = Nothing
            Dim _promotion As PlanPromotion = Nothing


            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddPlanRecurringTransaction", String.Format("Attempting create Plan Recurring Transaction for Account Id: {0}", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddPlanRecurringTransaction", "The current Login is for Demonstration only. A Plan Recurring Transaction cannot be created.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            ' Same access rule as AddRecurringTransaction: own account, or the
            ' CreateRecurringTransaction permission.
            If SystemSetting.CurrentLogin.AccountId = _accountId OrElse PermissionEngine.GetInstance.CheckPermission("CreateRecurringTransaction") Then
                Try
                    ' The package must belong to this account and the plan cost must be among its
                    ' plan's costs by Key. The promotion is looked up with the parent account's
                    ' id, so a promotion code needs a parent; a failed or empty lookup leaves
                    ' _promotion Nothing and its result is overwritten by the Create call, so the
                    ' transaction is then created without a promotion.
                    If PackageRef.ParentAccount.AccountId = _accountId Then
                        'Check that this Plan Cost belongs to this Account
                        If PackageRef.ParentPlan.Billing.PlanCosts.Contains(PlanCostRef.Key) Then
                            'if a Promotion Code has been specified get the Promotion object.
                            If PromotionCode.Length > 0 Then
                                'Get the Promotion object
                                _innerResponse = PlanPromotionEngine.GetInstance.GetPromotion(PromotionCode, PlanCostRef.PlanId, Me.ParentAccount.Parent.AccountId, _promotion)
                            End If

                            'Create the Account Plan Recurring Transaction passing the Package object.
                            _innerResponse = PlanRecurringTransactionEngine.GetInstance.Create(PlanCostRef.PlanCostId, _
                                                                                               PackageRef.PackageId, _
                                                                                               _accountId, _
                                                                                               Description, _
                                                                                               StartDate, _
                                                                                               PlanCostRef.Recurrence, _
                                                                                               CType(PlanCostRef.RecurrenceType, RecurringTransactionIntervalEnum), _
                                                                                               PlanCostRef.RecurringFee, _
                                                                                               StartDate, _
                                                                                               CType(_promotion, Promotion), _
                                                                                               Quantity, _
                                                                                               _recurringTransaction)

                            ' Recurrence, interval and fee all came from the plan cost, not from
                            ' the caller.
                            If _innerResponse.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           ClassName, _
                                           "AddPlanRecurringTransaction", _
                                               String.Format("Successfully created Plan Recurring Transaction {0} for Account Id {1}.", _
                                                           _recurringTransaction.RecurringTransactionId, _
                                                           _recurringTransaction.AccountId))
                                _response.SetResponse(ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess", String.Format("planname={0}", PackageRef.ParentPlan.Name))
                                If Not _recurringTransactions Is Nothing Then _recurringTransactions.Add(_recurringTransaction)
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           ClassName, _
                                           "AddPlanRecurringTransaction", _
                                               String.Format("Failed to create Plan Recurring Transaction for Account Id {0}.", _
                                                            _accountId))
                                _response.SetResponse(ResponseStatus.Fail, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError", String.Format("planname={0}", PackageRef.ParentPlan.Name))
                                _response.AppendChild(_innerResponse)
                            End If
                        Else
                            'Plancost is not under this account's parent
                            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       ClassName, _
                                       "AddPlanRecurringTransaction", _
                                       "Unable to create Plan Recurring Transaction as the specified Plan Cost is invalid.")
                            ' Each validation failure has its own message number and no child
                            ' result.
                            _response.SetResponse(ResponseStatus.Fail, 10, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                        End If
                    Else
                        'Package is not under this account
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                    ClassName, _
                                    "AddPlanRecurringTransaction", _
                                    "Unable to create Plan Recurring Transaction as the specified Package is invalid.")
                        _response.SetResponse(ResponseStatus.Fail, 9, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                               ClassName, _
                               "AddPlanRecurringTransaction", _
                                   String.Format("The exception {0} occurred while attempting to create a Plan Recurring Transaction.", _
                                                 _ex.Message))
                    _response.SetResponse(ResponseStatus.Fail, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Recurring Transaction: {0}.", _
                                                            _ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "AddPlanRecurringTransaction", _
                          String.Format("The Account Id: {0} has insufficient permissions to create a Plan Recurring Transaction.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Creates a ExtraFeatureRecurringTransaction for this Account.
        ''' </summary>
        ''' <param name="Description"></param>
        ''' <param name="PromotionCode"></param>
        ''' <param name="Quantity"></param>
        ''' <param name="StartDate"></param>
        ''' <param name="PackageExtraFeatureRef"></param>
        ''' <param name="ExtraFeatureCostRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddExtraFeatureRecurringTransaction(ByVal Description As String, _
                                                            ByVal PromotionCode As String, _
                                                            ByVal Quantity As Int32, _
                                                            ByVal StartDate As DateTime, _
                                                            ByRef PackageExtraFeatureRef As PackageExtraFeature, _
                                                            ByRef ExtraFeatureCostRef As ExtraFeatureCost) As Result
            ' Like AddPlanRecurringTransaction, but for an extra feature of a package, priced from
            ' an extra-feature cost.
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing
            Dim _recurringTransaction As ExtraFeatureRecurringTransaction = Nothing
            Dim _promotion As ExtraFeaturePromotion = Nothing


            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddExtraFeatureRecurringTransaction", String.Format("Attempting create an Extra Feature Recurring Transaction for Account Id: {0}", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddExtraFeatureRecurringTransaction", "The current Login is for Demonstration only. An Extra Feature Recurring Transaction cannot be created.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If SystemSetting.CurrentLogin.AccountId = _accountId OrElse PermissionEngine.GetInstance.CheckPermission("CreateRecurringTransaction") Then
                Try
                    ' Here the feature must belong to the parent account, not to this one, and the
                    ' cost must be among the feature's ExtraFeatureCosts. The promotion lookup
                    ' takes the parent's id before the feature id, the reverse of the plan
                    ' lookup's order, and a failed lookup again just leaves the promotion Nothing.
                    If PackageExtraFeatureRef.ParentAccount.AccountId = Me.ParentAccount.Parent.AccountId Then
                        'Check that this Extra Feature Cost is under this Account's Parent.
                        If PackageExtraFeatureRef.Billing.ExtraFeatureCosts.Contains(ExtraFeatureCostRef.Key) Then
                            'if a Promotion Code has been specified get the Promotion object.
                            If PromotionCode.Length > 0 Then
                                'Get the Promotion object
                                _innerResponse = ExtraFeaturePromotionEngine.GetInstance.GetPromotion(PromotionCode, Me.ParentAccount.Parent.AccountId, PackageExtraFeatureRef.ExtraFeatureId, _promotion)
                            End If

                            'Create the Extra Feature Recurring Transaction passing the PackageExtraFeature object.
                            _innerResponse = ExtraFeatureRecurringTransactionEngine.Create(PackageExtraFeatureRef.PackageExtraFeatureId, _
                                                                                               ExtraFeatureCostRef.ExtraFeatureCostId, _
                                                                                               _accountId, _
                                                                                               Description, _
                                                                                               StartDate, _
                                                                                               ExtraFeatureCostRef.Recurrence, _
                                                                                               CType(ExtraFeatureCostRef.RecurrenceType, RecurringTransactionIntervalEnum), _
                                                                                               ExtraFeatureCostRef.RecurringFee, _
                                                                                               StartDate, _
                                                                                               Structures.VoidValue.VoidInteger64, _
                                                                                               CType(_promotion, Promotion), _
                                                                                               Quantity, _
                                                                                               _recurringTransaction)

                            ' Besides the cost's recurrence, interval and fee, this engine call
                            ' takes a VoidInteger64 argument that the plan version does not;
                            ' success adds the new transaction to the cache when loaded.
                            If _innerResponse.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           ClassName, _
                                           "AddExtraFeatureRecurringTransaction", _
                                               String.Format("Successfully created Extra Feature Recurring Transaction {0} for Account Id {1}.", _
                                                           _recurringTransaction.RecurringTransactionId, _
                                                           _recurringTransaction.AccountId))
                                _response.SetResponse(ResponseStatus.Success, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess")
                                If Not _recurringTransactions Is Nothing Then _recurringTransactions.Add(_recurringTransaction)
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           ClassName, _
                                           "AddExtraFeatureRecurringTransaction", _
                                               String.Format("Failed to create Extra Feature Recurring Transaction for Account Id {0}.", _
                                                            _accountId))
                                _response.SetResponse(ResponseStatus.Fail, 11, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                                _response.AppendChild(_innerResponse)
                            End If
                        Else
                            'Extra FeatureCost is not under this account's parent
                            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                       ClassName, _
                                       "AddExtraFeatureRecurringTransaction", _
                                       "Unable to create Extra Feature Recurring Transaction as the specified Extra Feature Cost is invalid.")
                            _response.SetResponse(ResponseStatus.Fail, 12, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                        End If
                    Else
                        'Package is not under this account
                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                    ClassName, _
                                    "AddExtraFeatureRecurringTransaction", _
                                    "Unable to create Extra Feature Recurring Transaction as the specified Package Extra Feature is invalid.")
                        _response.SetResponse(ResponseStatus.Fail, 13, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                               ClassName, _
                               "AddExtraFeatureRecurringTransaction", _
                                   String.Format("The exception {0} occurred while attempting to create a Plan Recurring Transaction.", _
                                                 _ex.Message))
                    _response.SetResponse(ResponseStatus.Fail, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Recurring Transaction: {0}.", _
                                                            _ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "AddExtraFeatureRecurringTransaction", _
                          String.Format("The Account Id: {0} has insufficient permissions to create a Plan Recurring Transaction.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Creates a Promotion for this Account.
        ''' </summary>
        ''' <param name="PromotionCode"></param>
        ''' <param name="Description"></param>
        ''' <param name="MoneyWorth"></param>
        ''' <param name="PercentageWorth"></param>
        ''' <param name="IsEnabled"></param>
        ''' <param name="AvailableStartDate"></param>
        ''' <param name="AvailableEndDate"></param>
        ''' <param name="MaximumUsagePerAccount"></param>
        ''' <param name="MaximumUsage"></param>
        ''' <param name="MinimumSpend"></param>
        ''' <param name="DurationType"></param>
        ''' <param name="Duration"></param>
        ''' <param name="Interval"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CreatePromotion(ByVal PromotionCode As String, _
                                        ByVal Description As String, _
                                        ByVal MoneyWorth As Decimal, _
                                        ByVal PercentageWorth As Decimal, _
                                        ByVal IsEnabled As Boolean, _
                                        ByVal AvailableStartDate As Long, _
                                        ByVal AvailableEndDate As Long, _
                                        ByVal MaximumUsagePerAccount As Integer, _
                                        ByVal MaximumUsage As Integer, _
                                        ByVal MinimumSpend As Decimal, _
                                        ByVal DurationType As Integer, _
                                        ByVal Duration As Integer, _
                                        ByVal Interval As CostIntervalTypeEnum) As Result

            ' Refuses a code that already exists for this account, then creates the promotion and
            ' caches it when the collection is loaded.
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing
            Dim _promotion As Promotion = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("Attempting create Promotion for Account Id: {0}", _accountId))

            Try
                ' Contains loads Promotions if needed and fills _promotion ByRef; a match only
                ' produces the error.
                If Promotions.Contains(PromotionCode, _accountId, _promotion) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("Unable to create Promotion Code {0} for Account Id: {1} as this Promotion code already exists", _
                                                                                            PromotionCode, _accountId))
                    _response.SetResponse(ResponseStatus.Fail, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError", String.Format("promotioncode={0}", PromotionCode))
                Else
                    ' The engine takes MinimumSpend before the two usage limits, unlike this
                    ' method's parameter order, so keep this argument order when changing either
                    ' signature.
                    _innerResponse = PromotionEngine.GetInstance.Create(PromotionCode, _
                                                                        _accountId, _
                                                                        Description, _
                                                                        MoneyWorth, _
                                                                        PercentageWorth, _
                                                                        IsEnabled, _
                                                                        AvailableStartDate, _
                                                                        AvailableEndDate, _
                                                                        MinimumSpend, _
                                                                        MaximumUsagePerAccount, _
                                                                        MaximumUsage, _
                                                                        DurationType, _
                                                                        Duration, _
                                                                        Interval, _
                                                                        _promotion)

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("Successfully created Promotion {0}.", _promotion.PromotionCode))
                        _response.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess", String.Format("promotioncode={0}", _promotion.PromotionCode))
                        If Not _promotions Is Nothing Then _promotions.Add(_promotion)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("Failed to create Promotion for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError", String.Format("promotioncode={0}", PromotionCode))
                        _response.AppendChild(_innerResponse)
                    End If
                End If
            Catch _ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("The exception {0} occurred while attempting to create a Promotion.", _ex.Message))
                ' The catch replaces the result with a new one, so anything set on the old result
                ' before the exception is dropped.
                _response = New Result
                _response.SetResponse(ResponseStatus.Fail, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                _response.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Promotion: {0}.", _ex.StackTrace)
            End Try

            Return _response
        End Function

        ''' <summary>Gets the active Invoice.
        ''' </summary>
        ''' <param name="CreateIfNone">If there is no Invoice, create one for today.</param>
        ''' <returns>Returns a Response object.</returns>
        ''' <param name="InvoiceDueDataUTC"></param>
        ''' <param name="InvoiceRef"></param>
        ''' <remarks></remarks>
        Public Function GetOpenInvoice(ByVal InvoiceDueDataUTC As DateTime, ByVal CreateIfNone As Boolean, ByRef InvoiceRef As Invoice) As Result
            ' Finds the account's active invoice for the given due date and, when asked, creates
            ' one if none exists; InvoiceRef returns the invoice or Nothing.
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing
            Dim _success As Boolean = True
            Dim _datePaid As DateTime

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOpenInvoice", String.Format("Attempting to retrieve the current Active Invoice for Account Id {0}.", _accountId))

            Try
                _innerResponse = InvoiceEngine.GetInstance.GetActiveInvoice(_accountId, InvoiceDueDataUTC, InvoiceRef)

                If _innerResponse.Status = ResponseStatus.Success Then
                    ' With no active invoice and CreateIfNone False the call still succeeds and
                    ' InvoiceRef stays Nothing, so callers must check it.
                    If InvoiceRef Is Nothing AndAlso CreateIfNone Then
                        ' Every optional field is passed as a void value or the marker text, and
                        ' the paid date as the default DateTime. The new invoice is not added to
                        ' the cached Invoices.
                        _innerResponse = InvoiceEngine.GetInstance.Create(_accountId, "!$%NULL%$!", InvoiceDueDataUTC, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, "!$%NULL%$!", Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, False, "!$%NULL%$!", Structures.VoidValue.VoidInteger, False, _datePaid, InvoiceRef)
                        If _innerResponse.Status = ResponseStatus.Fail Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOpenInvoice", String.Format("Failed to create a new Invoice for Account Id {0}.", _accountId))
                            _success = False
                        End If
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOpenInvoice", String.Format("Failed to retrieve the latest active Invoice for Account Id {0}.", _accountId))
                    _success = False
                End If

                If _success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOpenInvoice", String.Format("Successfully retrieved the current Invoice for Account Id {0}.", _accountId))
                    ' Success and failure messages carry the account name, which loads
                    ' ParentAccount.
                    _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceSuccess", String.Format("accountname={0}", ParentAccount.Name))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetOpenInvoice", String.Format("Failed to retrieve the current Invoice for Account Id {0}.", _accountId))
                    _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError", String.Format("accountname={0}", ParentAccount.Name))
                    _response.AppendChild(_innerResponse)
                End If
            Catch _ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "GetOpenInvoice", _
                          String.Format("An Exception occurred while getting the current Invoice for Account Id '{0}': {1}.", _accountId, _ex.Message))
                _response.SetResponse(ResponseStatus.Fail, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError")
                _response.AdvancedErrors = String.Format("An Exception occurred while getting the current Invoice for Account Id '{0}': {1} {2}.", _accountId, _ex.Message, _ex.StackTrace)
            End Try
            Return _response
        End Function

        ''' <summary>Processes the Recurring Transactions for this Account.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ProcessRecurringTransactions() As Result
            ' Hands the whole Account to the billing engine; nothing cached in this object is
            ' reloaded afterwards.
            Return BillingEngine.GetInstance.ProcessRecurringTransactions(Me.ParentAccount)
        End Function

        ''' <summary>Gets the active Order
        ''' </summary>
        ''' <param name="OrderRef"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CurrentOrder(ByRef OrderRef As Order) As Result
            ' Returns the first Active order in Orders or, when there is none, builds a new Active
            ' shopping-cart order and adds it to Orders. Callers should pass OrderRef as Nothing,
            ' since a non-Nothing value is kept when no active order exists.
            Dim _response As New SOLTAVIK.Helm.Response.Result

            'If empty, load orders
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CurrentOrder", String.Format("Getting the current Active Order for Account Id '{0}'.", _accountId))

            Try
                'Find current Active Order
                For Each _order As Order In Orders
                    If _order.Status = OrderStatus.Active Then
                        OrderRef = _order
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CurrentOrder", "Current Active Order found.")
                        Exit For
                    End If
                Next

                'If no orders were Active create a new order
                If OrderRef Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CurrentOrder", String.Format("Attempting to create a new Order for Account Id '{0}'.", _accountId))
                    ' The new order gets id -1, the parent account's id, this account's id, a
                    ' translated shopping-cart title and Active status, with local DateTime.Now
                    ' for both timestamps; this method makes no engine call to store it. The
                    ' account must have a parent.
                    OrderRef = New Order(-1, Me.ParentAccount.Parent.AccountId, Me.ParentAccount.AccountId, TranslationEngine.GetInstance.Translation.Translate("Helm4_Interface_Billing", "ShoppingCart", 1), OrderStatus.Active, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, "!$%NULL%$!", Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, "!$%NULL%$!", Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, DateTime.Now, DateTime.Now)
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CurrentOrder", "Order successfully created.")
                    _response.SetResponse(ResponseStatus.Success, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderSuccess")
                    'Add order created to current collection
                    Orders.Add(OrderRef)
                Else
                    ' An existing active order reports the same success as a newly built one.
                    _response.SetResponse(ResponseStatus.Success, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderSuccess")
                End If
            Catch _ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                           ClassName, _
                           "CurrentOrder", _
                           String.Format("An Exception occurred while getting the current Order for Account Id '{0}': {1}.", _accountId, _ex.Message))
                _response.SetResponse(ResponseStatus.Fail, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError")
                _response.AdvancedErrors = String.Format("An Exception occurred while getting the current Order for Account Id '{0}': {1} {2}.", _accountId, _ex.Message, _ex.StackTrace)
            End Try
            Return _response
        End Function

        ''' <summary>Sets the payment authorisation mode for this Account.</summary>
        ''' <param name="Authorisation">The possible Authorisation modes.</param>
        ''' <returns>Returns a Response object.</returns>
        Public Function SetPaymentAuthorisation(ByVal Authorisation As AuthorisationSettingEnum) As Result
            ' Sets this account's own authorisation mode; the caller needs
            ' UpdateCustomerBillingSettings and must be logged in to a different account, so an
            ' account cannot change its own mode.
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetPaymentAuthorisation", _
                      String.Format("Attempting to Set the Payment Authorisation Mode for Account Id {0}.", _
                                 _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", "The current Login is for Demonstration only. The Payment Authorisation Mode cannot be set.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If PermissionEngine.GetInstance.CheckPermission("UpdateCustomerBillingSettings") AndAlso _
               _accountId <> CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId Then
                Try
                    ' Compares with the effective mode including the parent fallback, so asking
                    ' for the inherited value stores nothing. Example: the parent's default is
                    ' Required and this account has no setting; setting Required returns success
                    ' without a row, and a later change to the parent's default then changes this
                    ' account too.
                    If PaymentAuthorisation = Authorisation Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", String.Format("The Paymemnt Authorisation setting has not changed for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "PaymentAuthorisationMode"))
                    Else
                        ' CType to String writes the enum's numeric value, which
                        ' PaymentAuthorisation converts back with CType to Byte.
                        _innerResponse = SetString("PaymentAuthorisationMode", CType(Authorisation, String))

                        If _innerResponse.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", String.Format("Successfully updated Payment Authorisation setting for Account Id {0}.", _accountId))
                            _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "PaymentAuthorisationMode"))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", String.Format("Failed to update the Payment Authorisation setting for Account Id {0}.", _accountId))
                            _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "PaymentAuthorisationMode"))
                        End If
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", String.Format("The exception {0} occurred while attempting to set the Payment Authorisation Mode.", _ex.Message))
                    _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Payment Authorisation Mode: {0}", _ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                           ClassName, _
                           "SetPaymentAuthorisation", _
                           String.Format("The Account Id: {0} has insufficient permissions to Set the Payment Authorisation Mode.", _
                                         CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Sets the default customer payment authorisation mode for this Account.
        ''' </summary>
        ''' <param name="Authorisation">The possible Authorisation modes.</param>
        ''' <returns>Returns a Response object.</returns>
        Public Function SetDefaultCustomerPaymentAuthorisation(ByVal Authorisation As AuthorisationSettingEnum) As Result
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetPaymentAuthorisation", _
                      String.Format("Attempting to Set the Default Customer Payment Authorisation Mode for Account Id {0}.", _
                                 _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", "The current Login is for Demonstration only. The Default Customer Payment Authorisation Mode cannot be set.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            ' The default handed to child accounts needs only UpdateAccount and may be set on
            ' one's own account.
            If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                Try
                    ' A missing setting reads as None, so setting None with nothing stored writes
                    ' no row.
                    If DefaultCustomerPaymentAuthorisation = Authorisation Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", String.Format("The Default Customer Paymemnt Authorisation setting has not changed for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "DefaultCustomerPaymentAuthorisationMode"))
                    Else
                        _innerResponse = SetString("DefaultCustomerPaymentAuthorisationMode", CType(Authorisation, String))

                        If _innerResponse.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", String.Format("Successfully updated  Default Customer Payment Authorisation setting for Account Id {0}.", _accountId))
                            _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "DefaultCustomerPaymentAuthorisationMode"))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", String.Format("Failed to update the Default Customer Payment Authorisation setting for Account Id {0}.", _accountId))
                            _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "DefaultCustomerPaymentAuthorisationMode"))
                        End If
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetPaymentAuthorisation", String.Format("The exception {0} occurred while attempting to set the Default Customer Payment Authorisation Mode.", _ex.Message))
                    _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Default Customer Payment Authorisation Mode: {0}", _ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "SetPaymentAuthorisation", _
                          String.Format("The Account Id: {0} has insufficient permissions to Set the Default Customer Payment Authorisation Mode.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Sets the credit days for this Account.
        ''' </summary>
        ''' <param name="Days">The credit days value as an integer.</param>
        ''' <returns>Returns a Response object.</returns>
        ''' <remarks></remarks>
        Public Function SetCreditDays(ByVal Days As Integer) As Result
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetCreditDays", _
                      String.Format("Attempting to Set the Credit Days for Account Id {0}.", _
                                 _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetCreditDays", "The current Login is for Demonstration only. Credit Days cannot be set.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            ' Needs UpdateCreditDays and a caller from a different account.
            If PermissionEngine.GetInstance.CheckPermission("UpdateCreditDays") AndAlso _
               _accountId <> CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId Then
                ' Counts as unchanged only when the value matches and a row exists, so setting 0
                ' with nothing stored creates a "0" row, unlike SetDiscountPercentage.
                If Me.CreditDays = Days AndAlso Not Me.GetSetting("CreditDays", DataTypeEnum.vbInt) Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetCreditDays", String.Format("The number of Credit Days has not changed for Account Id {0}.", _accountId))
                    _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "CreditDays"))
                Else
                    _innerResponse = Me.SetInteger("CreditDays", Days)

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetCreditDays", String.Format("Successfully updated Credit Days setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "CreditDays"))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetCreditDays", String.Format("Failed to update the Credit Days setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "CreditDays"))
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "SetCreditDays", _
                          String.Format("The Account Id: {0} has insufficient permissions to create Set Credit Days.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Sets the maximum authorised payment amount for this Account.
        ''' </summary>
        ''' <param name="Amount">The value as an Decimal.</param>
        ''' <returns>Returns a Response object.</returns>
        ''' <remarks></remarks>
        Public Function SetMaximumAuthorisedPaymentAmount(ByVal Amount As Decimal) As Result
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetMaximumAuthorisedPaymentAmount", _
                      String.Format("Attempting to Set the Maximum Authorised Payment amount for Account Id {0}.", _
                                 _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetMaximumAuthorisedPaymentAmount", "The current Login is for Demonstration only. Maximum Authorised Payment cannot be set.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If PermissionEngine.GetInstance.CheckPermission("UpdateCustomerBillingSettings") AndAlso _
               _accountId <> CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId Then
                ' The current value includes the parent fallback, but the row check means an equal
                ' inherited value is still stored as this account's own, fixing it against later
                ' changes to the parent's default.
                If Me.MaximumAuthorisedPayment = Amount AndAlso Not Me.GetSetting("MaxAuthorisedPayment", DataTypeEnum.vbDecimal) Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetMaximumAuthorisedPaymentAmount", String.Format("The Maximum Authorised Payment has not changed for Account Id {0}.", _accountId))
                    _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "MaxAuthorisedPayment"))
                Else
                    _innerResponse = Me.SetDecimal("MaxAuthorisedPayment", Amount)

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetMaximumAuthorisedPaymentAmount", String.Format("Successfully updated Maximum Authorised Payment setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "MaxAuthorisedPayment"))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetMaximumAuthorisedPaymentAmount", String.Format("Failed to update the Maximum Authorised Payment setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "MaxAuthorisedPayment"))
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "SetMaximumAuthorisedPaymentAmount", _
                          String.Format("The Account Id: {0} has insufficient permissions to set the Maximum Authorised Payment.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Sets the Default Customer Maximum Authorised Payment amount the parent Account.
        ''' </summary>
        ''' <param name="Amount">The value as an Decimal.</param>
        ''' <returns>Returns a Response object.</returns>
        ''' <remarks></remarks>
        Public Function SetDefaultCustomerMaximumAuthorisedPaymentAmount(ByVal Amount As Decimal) As Result
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetDefaultCustomerMaximumAuthorisedPaymentAmount", _
                      String.Format("Attempting to Set the Default Customer Maximum Authorised Payment amount for Account Id {0}.", _
                                 _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultCustomerMaximumAuthorisedPaymentAmount", "The current Login is for Demonstration only. Default Customer Maximum Authorised Payment cannot be set.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                ' An equal value is skipped only when it is already stored.
                If Me.DefaultCustomerMaximumAuthorisedPayment = Amount AndAlso Not Me.GetSetting("DefaultCustomerMaxAuthorisedPayment", DataTypeEnum.vbDecimal) Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultCustomerMaximumAuthorisedPaymentAmount", String.Format("The Default Customer Maximum Authorised Payment has not changed for Account Id {0}.", _accountId))
                    _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "DefaultCustomerMaxAuthorisedPayment"))
                Else
                    _innerResponse = Me.SetDecimal("DefaultCustomerMaxAuthorisedPayment", Amount)

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultCustomerMaximumAuthorisedPaymentAmount", String.Format("Successfully updated Default Customer Maximum Authorised Payment setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "DefaultCustomerMaxAuthorisedPayment"))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultCustomerMaximumAuthorisedPaymentAmount", String.Format("Failed to update the Default Customer Maximum Authorised Payment setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "DefaultCustomerMaxAuthorisedPayment"))
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "SetDefaultCustomerMaximumAuthorisedPaymentAmount", _
                          String.Format("The Account Id: {0} has insufficient permissions to set the Default Customer Maximum Authorised Payment.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Sets the credit limit amount for this Account.
        ''' </summary>
        ''' <param name="Limit">The Credit limit value as an Decimal.</param>
        ''' <returns>Returns a Response object.</returns>
        ''' <remarks></remarks>
        Public Function SetCreditLimit(ByVal Limit As Decimal) As Result
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetCreditLimit", _
                      String.Format("Attempting to Set the Credit Limit for Account Id {0}.", _
                                 _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetCreditLimit", "The current Login is for Demonstration only. Credit Limit cannot be set.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            ' Checks the UpdateCreditDays permission, the same one SetCreditDays uses, plus a
            ' caller from a different account.
            If PermissionEngine.GetInstance.CheckPermission("UpdateCreditDays") AndAlso _
               _accountId <> CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId Then
                ' Stored with invariant formatting through SetDecimal unless an equal value is
                ' already stored.
                If Me.CreditLimit = Limit AndAlso Not Me.GetSetting("CreditLimit", DataTypeEnum.vbDecimal) Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetCreditLimit", String.Format("The number of Credit Limit has not changed for Account Id {0}.", _accountId))
                    _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "CreditLimit"))
                Else
                    _innerResponse = Me.SetDecimal("CreditLimit", Limit)

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetCreditLimit", String.Format("Successfully updated Credit Limit setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "CreditLimit"))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetCreditLimit", String.Format("Failed to update the Credit Limit setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "CreditLimit"))
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "SetCreditLimit", _
                          String.Format("The Account Id: {0} has insufficient permissions to create Set Credit Limit.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Sets the default Pro-Rata Day of Month for this Account.
        ''' </summary>
        ''' <param name="DayofMonth"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDefaultProRataDay(ByVal DayofMonth As Byte) As Result
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetProRataDayofMonth", _
                      String.Format("Attempting to set the Default Pro-Rata Day of Month for Account Id {0}.", _
                                 _accountId))

            ' Refuses unless pro-rata is enabled, which is why EnableProRata sets the flag before
            ' the day and resets the day before deleting the flag.
            If IsProRataEnabled Then
                ' Compares with the stored day, 0 when absent, so setting 0 with nothing stored
                ' writes no row.
                If Me.DefaultProRataDay = DayofMonth Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProRataDayofMonth", String.Format("The Default Pro-Rata Day of Month setting has not changed for Account Id {0}.", _accountId))
                    _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "DefaultProRataDay"))
                Else
                    ' Stored through SetInteger, so 0 is written as "0" rather than deleting the
                    ' row.
                    _innerResponse = Me.SetInteger("DefaultProRataDay", DayofMonth)

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProRataDayofMonth", String.Format("Successfully updated Default Pro Rata Day of Month setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "DefaultProRataDay"))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProRataDayofMonth", String.Format("Failed to update Default Pro Rata Day of Month setting for Account Id {0}.", _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "DefaultProRataDay"))
                        _response.AppendChild(_innerResponse)
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                           ClassName, _
                           "SetProRataDayofMonth", _
                               String.Format("Unable to set the Default Pro-Rata Day of Month setting as Pro-Rata is not enabled for Account Id {0}.", _
                                             _accountId))
                _response.SetResponse(ResponseStatus.Fail, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError")
            End If

            Return _response
        End Function

        ''' <summary>Sets the Pro-Rata setting for this Account.
        ''' </summary>
        ''' <param name="Enable">Indicates whether the Pro-Rata setting is enabled. True for enabled, false for disabled.</param>
        ''' <returns>Returns a Response object.</returns>
        ''' <remarks></remarks>
        Private Function EnableProRata(ByVal Enable As Boolean) As Result
            ' Private Boolean overload that stores or removes the flag; the public overloads take
            ' a Byte, and a call with CType(0, Byte) resolves to the Byte overload, not to this
            ' one.
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _login As Login = Nothing
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "EnableProRata", _
                      String.Format("Attempting to set Pro Rata Billing to {0} for Account Id {1}.", _
                                    Enable.ToString(), _accountId))

            ' No change when the flag already reads the requested value and a row exists.
            If (Me.IsProRataEnabled = Enable AndAlso Not Me.GetSetting("IsProRataEnabled", DataTypeEnum.vbBoolean) Is Nothing) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableProRata", String.Format("The Pro Rata Billing setting has not changed for Account Id {0}.", _accountId))
                _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "IsProRataEnabled"))
            Else

                ' Enabling with no row writes "True". Every other change, including disabling an
                ' enabled account, first resets DefaultProRataDay to 0 while the flag still reads
                ' enabled, then deletes the flag row.
                If Me.GetSetting("IsProRataEnabled", DataTypeEnum.vbBoolean) Is Nothing AndAlso Enable Then
                    _innerResponse = Me.SetBoolean("IsProRataEnabled", Enable)
                Else
                    ' Must run before the delete below: SetDefaultProRataDay refuses once
                    ' IsProRataEnabled reads False, so the reverse order would fail.
                    _innerResponse = SetDefaultProRataDay(CType(0, Byte))

                    If _innerResponse.Status = ResponseStatus.Success Then
                        _innerResponse = GetSetting("IsProRataEnabled", DataTypeEnum.vbBoolean).Delete()
                    End If
                End If

                If _innerResponse.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableProRata", String.Format("Successfully updated Is Pro-Rata Enabled setting for Account Id {0}.", _accountId))
                    _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "IsProRataEnabled"))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableProRata", String.Format("Failed to update Is Pro-Rata Enabled setting for Account Id {0}.", _accountId))
                    _response.SetResponse(ResponseStatus.Fail, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", "IsProRataEnabled"))
                    _response.AppendChild(_innerResponse)
                End If
            End If
            Return _response
        End Function

        ''' <summary>Enables Pro-Rata Billing using the default Day of Month.</summary>
        ''' <returns>Returns a Response object.</returns>
        Public Function EnableProRata() As Result
            ' Passes day 0, which the Byte overload replaces with the account's creation day,
            ' capped at 28.
            Return EnableProRata(CType(0, Byte))
        End Function

        ''' <summary>Enables Pro-Rata Billing for the given Day of Month.
        ''' </summary>
        ''' <param name="DayOfMonth"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function EnableProRata(ByVal DayOfMonth As Byte) As Result
            ' Validates the day, turns on the flag through the private overload, then stores the
            ' day; if storing the day fails, the flag stays enabled and the returned status is
            ' switched to Fail with the day result attached.
            Dim _response As SOLTAVIK.Helm.Response.Result = Nothing
            Dim _innerResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "EnableProRata", _
                      String.Format("Attempting to Enable Pro Rata Billing for Account Id {0}.", _
                                 _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableProRata", "The current Login is for Demonstration only. Pro-Rata Billing cannot be enabled.")
                _response = New SOLTAVIK.Helm.Response.Result
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                Try
                    ' Days 1 to 28 are stored as given, 0 picks the creation day and 29 or more is
                    ' refused, so every stored day exists in every month.
                    If DayOfMonth <= 28 AndAlso DayOfMonth >= 0 Then
                        If DayOfMonth = 0 Then
                            ' Example: an account created on the 31st gets day 28, one created on
                            ' the 15th gets day 15.
                            If Me.ParentAccount.CreationDateUTC.Day > 28 Then
                                DayOfMonth = CType(28, Byte)
                            Else
                                DayOfMonth = Convert.ToByte(Me.ParentAccount.CreationDateUTC.Day)
                            End If
                        End If

                        ' The flag must be set first because SetDefaultProRataDay refuses while
                        ' pro-rata is disabled.
                        _response = Me.EnableProRata(True)

                        If _response.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableProRata", "Successfully enabled Pro-Rata Billing. Setting Pro Rata Days of Month.")
                            _innerResponse = Me.SetDefaultProRataDay(DayOfMonth)

                            If _innerResponse.Status = ResponseStatus.Fail Then
                                _response.Status = ResponseStatus.Fail
                                _response.AppendChild(_innerResponse)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableProRata", "Failed to enabled Pro-Rata Billing.")
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableProRata", String.Format("The Day of Month specified as {0} is not within the acceptable range of 0 to 28.", _
                                                                                                DayOfMonth))
                        _response = New SOLTAVIK.Helm.Response.Result
                        _response.SetResponse(ResponseStatus.Fail, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("dayofmonth={0}", DayOfMonth))
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "EnableProRata", String.Format("The exception {0} occurred while attempting to enable Pro-Rata Billing.", _ex.Message))
                    _response = New SOLTAVIK.Helm.Response.Result
                    _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to enable Pro-Rata Billing: {0}", _ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "EnableProRata", _
                          String.Format("The Account Id: {0} has insufficient permissions to enable Pro-Rata Billing.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response = New SOLTAVIK.Helm.Response.Result
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
            Return _response
        End Function

        ''' <summary>Disables Pro-Rata Billing for this Account.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DisableProRata() As Result
            ' Clears the flag through the private overload only when pro-rata is currently
            ' enabled, and that path also resets DefaultProRataDay to 0; when already disabled it
            ' returns success without a write.
            Dim _response As SOLTAVIK.Helm.Response.Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "DisableProRata", _
                      String.Format("Attempting to Disable Pro Rata Billing for Account Id {0}.", _
                                 _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DisableProRata", "The current Login is for Demonstration only. Pro-Rata Billing cannot be disabled.")
                _response = New SOLTAVIK.Helm.Response.Result
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                Try
                    If IsProRataEnabled Then
                        _response = Me.EnableProRata(False)

                        If _response.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DisableProRata", String.Format("Successfully disabled Pro-Rata Billing for Account {0}.", _accountId))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DisableProRata", String.Format("Failed to disable Pro-Rata Billing for Account {0}.", _accountId))
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DisableProRata", String.Format("The Pro-Rata setting has not changed for Account Id {0}.", _accountId))
                        _response = New SOLTAVIK.Helm.Response.Result
                        _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "IsProRataEnabled"))
                    End If
                Catch _ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DisableProRata", String.Format("The exception {0} occurred while attempting to disable Pro-Rata Billing.", _ex.Message))
                    _response = New SOLTAVIK.Helm.Response.Result
                    _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _response.AdvancedErrors = String.Format("The following exception occurred while attempting to disable Pro-Rata Billing: {0}", _ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "DisableProRata", _
                          String.Format("The Account Id: {0} has insufficient permissions to disable Pro-Rata Billing.", _
                                        CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response = New SOLTAVIK.Helm.Response.Result
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Sets the invoice reference text for this Account.
        ''' </summary>
        ''' <param name="ReferenceText">The Invoice reference text.</param>
        ''' <returns>Returns a Response object.</returns>
        ''' <remarks></remarks>
        Public Function SetInvoiceReferenceText(ByVal ReferenceText As String) As Result
            Dim _utcNow As DateTime = DateTime.UtcNow
            Dim _response As SOLTAVIK.Helm.Response.Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "SetReferenceText", _
                      String.Format("Attempting to Set the Invoice Reference Text for Account Id {0}.", _
                                 _accountId))

            ' String.Compare here is case-sensitive and uses the current culture; the setting is
            ' rewritten unless the text matches and a row exists. An empty string deletes the row,
            ' after which InvoiceReferenceText returns the marker text.
            If (String.Compare(Me.InvoiceReferenceText, ReferenceText) = 0 AndAlso Not Me.GetSetting("InvoiceReferenceText", DataTypeEnum.vbString) Is Nothing) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetReferenceText", String.Format("The Invoice Reference Text has not changed for Account Id {0}.", _accountId))
                _response = New SOLTAVIK.Helm.Response.Result
                _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "InvoiceReferenceText"))
            Else
                _response = SetString("InvoiceReferenceText", ReferenceText)

                If _response.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetReferenceText", String.Format("Successfully updated Invoice Reference Text setting for Account Id {0}.", _accountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetReferenceText", String.Format("Failed to update the Invoice Reference Text setting for Account Id {0}.", _accountId))
                End If
            End If
            Return _response
        End Function

        ''' <summary>Enables or disables Billing for this Account.
        ''' </summary>
        ''' <returns>Returns a Response object.</returns>
        ''' <remarks></remarks>
        Public Function EnableBilling(ByVal IsEnabled As Boolean) As Result
            Dim _response As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableBilling", String.Format("Attempting Enable Billing for Account Id {0}.", _accountId))

            ' Writes only when the value differs or no row exists, so disabling an account with no
            ' row stores "False" explicitly.
            If (Me.IsBillingEnabled = IsEnabled AndAlso Not Me.GetSetting("IsBillingEnabled", DataTypeEnum.vbBoolean) Is Nothing) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableBilling", String.Format("The Billing setting has not changed for Account Id {0}.", _accountId))
                _response = New SOLTAVIK.Helm.Response.Result
                _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "IsBillingEnabled"))
            Else
                _response = Me.SetBoolean("IsBillingEnabled", IsEnabled)

                If _response.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableBilling", String.Format("Successfully updated Is Billing Enabled setting for Account Id {0}.", _accountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "EnableBilling", String.Format("Failed to update Is Billing Enabled setting for Account Id {0}.", _accountId))
                End If
            End If
            Return _response
        End Function

        ''' <summary>Sets the Affiliate system URL for this Account.
        ''' </summary>
        ''' <param name="AffiliateSystemUrl">The Affiliate system URL.</param>
        ''' <returns>Returns a Response object.</returns>
        ''' <remarks></remarks>
        Public Function SetAffiliateSystemUrl(ByVal AffiliateSystemUrl As String) As Result
            Dim _response As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAffiliateSystemUrl", String.Format("Attempting Set Affiliate system URL for Account Id {0}.", _accountId))

            ' The current value is an empty string when absent, and an empty argument goes to
            ' SetString, which deletes an existing row or does nothing.
            If (Me.AffiliateSystemUrl = AffiliateSystemUrl AndAlso Not Me.GetSetting("AffiliateSystemUrl", DataTypeEnum.vbString) Is Nothing) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAffiliateSystemUrl", String.Format("The Affiliate System URL has not changed for Account Id {0}.", _accountId))
                _response = New SOLTAVIK.Helm.Response.Result
                _response.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", "AffiliateSystemUrl"))
            Else
                _response = SetString("AffiliateSystemUrl", AffiliateSystemUrl)

                If _response.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAffiliateSystemUrl", String.Format("Successfully updated Affiliate System URL setting for Account Id {0}.", _accountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAffiliateSystemUrl", String.Format("Failed to update Affiliate System URL setting for Account Id {0}.", _accountId))
                End If
            End If

            Return _response
        End Function

        ''' <summary>Creates a Voucher for this Account.</summary>
        ''' <param name="VoucherCode">The Voucher Code.</param>
        ''' <param name="Description">Text used to describe this Voucher.</param>
        ''' <param name="MoneyWorth">The monetary value of this Voucher.</param>
        ''' <param name="PercentageWorth">The percentage value of this Voucher.</param>
        ''' <param name="IsAvailable">True or False, indicates whether this Voucher is available for non-administrators.</param>
        ''' <param name="AvailableStartDate">The date in UTC the Voucher is available from.</param>
        ''' <param name="AvailableEndDate">The date in UTC the Voucher is available until. 0 (zero) for infinite.</param>
        ''' <returns>Returns a Response object.</returns>
        Public Function CreateVoucher(ByVal VoucherCode As String, _
                                      ByVal Description As String, _
                                      ByVal MoneyWorth As Decimal, _
                                      ByVal PercentageWorth As Decimal, _
                                      ByVal IsAvailable As Boolean, _
                                      ByVal AvailableStartDate As Long, _
                                      ByVal AvailableEndDate As Long) As Result
            Dim _response As New SOLTAVIK.Helm.Response.Result
            Dim _innerResponse As Result = Nothing
            Dim _voucher As Voucher = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateVoucher", String.Format("Attempting create a Voucher for Account Id {0}.", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateVoucher", "The current Login is for Demonstration only. A Voucher cannot be created.")
                _response.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return _response
            End If

            ' Needs the CreateVoucher permission, and a code already used by this account is
            ' refused.
            If PermissionEngine.GetInstance.CheckPermission("CreateVoucher") Then
                ' Contains goes through Vouchers, which fills _vouchers, so the Add below on the
                ' field has a collection to add to.
                If Vouchers.Contains(VoucherCode, _accountId, _voucher) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateVoucher", String.Format("The Voucher Code {0} for Account Id {1} already exists.", VoucherCode, _accountId))
                    _response.SetResponse(ResponseStatus.Fail, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError", String.Format("vouchercode={0}", VoucherCode))
                Else
                    ' The engine receives a fixed 0 after the end date and returns the new voucher
                    ' ByRef.
                    _innerResponse = VoucherEngine.GetInstance.Create(VoucherCode, _
                                                                      _accountId, _
                                                                      Description, _
                                                                      MoneyWorth, _
                                                                      PercentageWorth, _
                                                                      IsAvailable, _
                                                                      AvailableStartDate, _
                                                                      AvailableEndDate, _
                                                                      0, _
                                                                      _voucher)

                    If _innerResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateVoucher", String.Format("Successfully created Voucher {0} for Account Id {1}.", _
                                                                            VoucherCode, _
                                                                            _accountId))
                        _response.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountSuccess", String.Format("vouchercode={0}", _voucher.VoucherCode))
                        _vouchers.Add(_voucher)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateVoucher", String.Format("Failed to create Voucher {0} for Account Id {1}.", _
                                                                             VoucherCode, _
                                                                             _accountId))
                        _response.SetResponse(ResponseStatus.Fail, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError", String.Format("vouchercode={0}", VoucherCode))
                        _response.AppendChild(_innerResponse)
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                           ClassName, _
                           "CreateVoucher", _
                               String.Format("The Account Id: {0} has insufficient permissions to create a Voucher.", _
                                         CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                _response.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return _response
        End Function

        ''' <summary>Gets a collection of DirectPaymentAudits for this account.</summary>
        ''' <returns>Returns a DirectPaymentAuditCollection object.</returns>
        Public Function DirectPaymentAudits() As DirectPaymentAuditCollection
            ' Queried on every call and not cached; the engine's result is discarded, so a failed
            ' query returns whatever the engine left in the variable, possibly Nothing.
            Dim _directPaymentAudits As DirectPaymentAuditCollection = Nothing
            Dim _response As New SOLTAVIK.Helm.Response.Result

            _response = DirectPaymentAuditEngine.GetDirectPaymentAudits(_accountId, _directPaymentAudits)

            Return _directPaymentAudits
        End Function

        ''' <summary>Get a DeferredPaymentTypeCollection for this account.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DeferredPaymentTypes() As DeferredPaymentTypeCollection
            Dim _deferredPaymentTypes As DeferredPaymentTypeCollection = Nothing
            Dim _response As New SOLTAVIK.Helm.Response.Result

            ' Same pattern: queried each call, result status discarded, Nothing if the engine does
            ' not fill the collection.
            _response = DeferredPaymentTypeEngine.GetInstance.GetDeferredPaymentTypes(_accountId, _deferredPaymentTypes)

            Return _deferredPaymentTypes
        End Function

        ''' <summary>Gets a specific DeferredPaymentType for this account.
        ''' </summary>
        ''' <param name="DeferredPaymentTypeId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DeferredPaymentType(ByVal DeferredPaymentTypeId As Int32) As DeferredPaymentType
            Dim _deferredPaymentType As DeferredPaymentType = Nothing
            Dim _response As New SOLTAVIK.Helm.Response.Result

            ' Looked up by id alone; the account id is not part of this lookup.
            _response = DeferredPaymentTypeEngine.GetInstance.GetDeferredPaymentType(DeferredPaymentTypeId, _deferredPaymentType)

            Return _deferredPaymentType
        End Function

        ''' <summary>Gets a collection of DeferredPayments for this (and child) account/s.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DeferredPayments() As DeferredPaymentCollection
            Dim _deferredPayments As New DeferredPaymentCollection

            ' The False flag is what distinguishes this from ResellerDeferredPayments, which
            ' passes True; a new collection is built on every call.
            DeferredPaymentEngine.GetInstance.GetDeferredPayments(_accountId, False, _deferredPayments)

            Return _deferredPayments
        End Function

        ''' <summary>Gets a collection of DeferredPayments which belong underneath ME - i.e. My CUSTOMERS ONLY
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ResellerDeferredPayments() As DeferredPaymentCollection
            Dim _deferredPayments As New DeferredPaymentCollection

            DeferredPaymentEngine.GetInstance.GetDeferredPayments(_accountId, True, _deferredPayments)

            Return _deferredPayments
        End Function

        ''' <summary>Gets a specific DeferredPayment for this account.</summary>
        ''' <param name="DeferredPaymentID">The Id of the DeferredPayment.</param>
        ''' <returns>Returns a DeferredPayment object.</returns>
        Public Function DeferredPayment(ByVal DeferredPaymentID As Int32) As DeferredPayment
            Dim _DeferredPayment As DeferredPayment = Nothing

            ' Looked up by id alone; Nothing when the engine does not fill it.
            DeferredPaymentEngine.GetInstance.GetDeferredPayment(DeferredPaymentID, _DeferredPayment)

            Return _DeferredPayment
        End Function
#End Region
#End Region

#Region "Internal Methods"
        ''' <summary>Deletes this object and related entries from the persistent data store.</summary>
        ''' <returns>Returns a Response object.</returns>
        Friend Function Delete() As Result
            Dim _response As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Billing Settings for Account Id {0}.", _accountId))

            ' Deletes through the billing engine by account id; none of the collections or
            ' settings cached in this object are cleared.
            _response = BillingEngine.GetInstance.DeleteAccount(_accountId)

            Return _response
        End Function

        Public Function GetUnavailableTaxRuleCountries(ByVal TaxRuleId As Int32) As TaxRuleCountryCollection
            Dim _RetVal As TaxRuleCountryCollection = Nothing
            ' Returns Nothing when the engine does not assign the collection.
            TaxRuleCountryEngine.GetInstance().GetUnavailableTaxRuleCountrys(Me._accountId, TaxRuleId, _RetVal)
            Return _RetVal
        End Function

        Public Function GetUnavailableTaxRuleCounties(ByVal TaxRuleId As Int32) As TaxRuleCountyCollection
            Dim _RetVal As TaxRuleCountyCollection = Nothing
            ' Same as the country version, for counties.
            TaxRuleCountyEngine.GetInstance().GetUnavailableTaxRuleCountys(Me._accountId, TaxRuleId, _RetVal)
            Return _RetVal
        End Function


        Public Function FormatCurrency(ByVal Value As Decimal, Optional ByVal Settings As BillingSettingsEnum = BillingSettingsEnum.My) As String
            ' Defaults Settings to My and always includes the currency symbol.
            Return Me.FormatCurrency(Value, Settings, True)
        End Function

        Public Function FormatCurrency(ByVal Value As Decimal, ByVal Settings As BillingSettingsEnum, ByVal IncludeCurrencySymbol As Boolean) As String
            Dim _RetVal As String = String.Empty
            ' Two decimals by default; only a currency with 0 decimal places switches to whole
            ' numbers, so any other count still prints two. Example: 12.6 prints as "12.60", or
            ' "13" with 0 places.
            Dim _DecimalPlaces = "0.00"

            Try
                Select Case Settings
                    Case BillingSettingsEnum.SubscriberSettings
                        If Me.Currency.DecimalPlaces = 0 Then
                            _DecimalPlaces = "0"
                        End If

                        If IncludeCurrencySymbol Then
                            ' The symbol goes before or after the number by SymbolPosition, with
                            ' no space: a symbol S at the beginning with 12.5 gives "S12.50".
                            If Me.Currency.SymbolPosition = CurrencySymbolPositionEnum.Beginning Then
                                _RetVal = Me.Currency.Symbol() & Value.ToString(_DecimalPlaces)
                            Else
                                _RetVal = Value.ToString(_DecimalPlaces) & Me.Currency.Symbol()
                            End If
                        Else
                            _RetVal = Value.ToString(_DecimalPlaces)
                        End If

                    Case BillingSettingsEnum.ParentSettings
                        ' Uses the parent account's currency instead, so the account must have a
                        ' parent.
                        If Me.ParentAccount.Parent.Billing.Currency.DecimalPlaces = 0 Then
                            _DecimalPlaces = "0"
                        End If

                        If IncludeCurrencySymbol Then
                            If Me.ParentAccount.Parent.Billing.Currency.SymbolPosition = CurrencySymbolPositionEnum.Beginning Then
                                _RetVal = Me.ParentAccount.Parent.Billing.Currency.Symbol() & Value.ToString(_DecimalPlaces)
                            Else
                                _RetVal = Value.ToString(_DecimalPlaces) & Me.ParentAccount.Parent.Billing.Currency.Symbol()
                            End If
                        Else
                            _RetVal = Value.ToString(_DecimalPlaces)
                        End If

                End Select

            Catch _ex As Exception
                ' Errors are logged and an empty string is returned; a Settings value matching
                ' neither case also returns an empty string.
                Log.Error(ASSEMBLY_NAME, ClassName, "FormatCurrency", String.Format("An error occurred: {0} {1}", _ex.Message, _ex.StackTrace))
            End Try

            Return _RetVal
        End Function

        Public Function ReplaceAffiliateSystemUrlTags(ByRef account As Account, ByVal invoiceId As Int32) As String
            Dim _RetVal As String
            Dim _ResponseCheck As Result
            Dim _Invoice As Invoice = Nothing
            ' Loads the invoice by id; a failed load throws the result's exception instead of
            ' returning a result, unlike most methods here.
            _ResponseCheck = InvoiceEngine.GetInstance.GetInvoice(invoiceId, _Invoice)
            If _ResponseCheck.Status = ResponseStatus.Fail Then
                Throw _ResponseCheck.ResponseException
            End If

            ' The affiliate URL setting is the template, and the given account fills both account
            ' arguments of ReplaceTags; an absent setting passes an empty template.
            _RetVal = TagTextEngine.GetInstance.ReplaceTags(_Invoice, account, account, Nothing, Me.AffiliateSystemUrl)

            Return _RetVal
        End Function
#End Region

    End Class

End Namespace
