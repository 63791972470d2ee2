' Byte-backed enumerations for billing: direct-payment audit records, whether a tax rule needs a
' country, county or tax code, credit and payment kinds, how a transaction credit may be amended,
' where it came from, and debit completion state. Several members are aliases that take another
' member's value, so they compare equal to it.
Namespace Billing.Enumerators
    Public Enum EnumDirectPaymentAuditTransactionType As Byte
        ImmediatePayment = 1
        DeferredPayment = 2
        Refund = 3
        CancelDeferredPayment = 4
        ''' <summary>
        ''' This member has no explicit value, so it takes the previous value plus one:
        ''' CancelDeferredPayment is 4, so this is 5.
        ''' </summary>
        AuthoriseDeferredPayment
    End Enum

    Public Enum EnumDirectPaymentAuditStatus As Byte
        OK = 1
        Failed = 2
    End Enum

    ''' <summary>
    ''' Square brackets let False and True serve as member names, and Any adds a third value, 2.
    ''' </summary>
    Public Enum CountryRequiredEnum As Byte
        [False] = 0
        [True] = 1
        Any = 2
    End Enum

    Public Enum CountyRequiredEnum As Byte
        [False] = 0
        [True] = 1
        Any = 2
    End Enum

    Public Enum TaxCodeRequiredEnum As Byte
        [False] = 0
        [True] = 1
        Any = 2
    End Enum

    Public Enum TaxRuleTypeEnum As Byte
        Country = 1
        County = 2
    End Enum

    Public Enum CreditTypeEnum As Byte
        Credit = 0
        Purchase = 1
        ' Payments by card, deferred payment or a gateway's special deal are credits.
        Visa = Credit
        DeferredPayment = Credit
        SpecialDeal = Credit
    End Enum

    Public Enum PaymentTypeEnum As Byte
        DEFERRED = 0
        CREDIT = 1
        FORM_BASED_PAYMENT_GATEWAY_TRANSACTION = 2
    End Enum

    Public Enum TransactionCreditAmendmentType As Byte
        CannotAmend = 0
        AuthoriseandCancel = 1
        Refund = 2
    End Enum

    Public Enum TransactionCreditPaymentSourceType As Byte
        NotDefined = 0
        Direct = 1
        FormBased = 2
        Deferred = 3
        Manual = 4
        Voucher = 5
        ''' <summary>
        ''' Each alias equals the member it names, so Cheque and BACS both store as Manual (4) and
        ''' cannot be told apart later.
        ''' </summary>
        SYSTEM = Direct
        BillingGateway = FormBased
        DeferredPayment = Deferred
        Cheque = Manual
        BACS = Manual
    End Enum

    Public Enum TransactionDebitStatusEnum As Byte
        ToComplete = 0
        Complete = 1
        ''' <summary>
        ''' Incomplete is the same value, 0, as ToComplete, so a test against either one matches
        ''' both.
        ''' </summary>
        Incomplete = ToComplete
    End Enum
End Namespace
