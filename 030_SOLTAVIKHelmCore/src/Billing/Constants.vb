' Gathers the string names used for billing options, plus one decimal ceiling for money amounts.
' Being Friend Const, each value is fixed at compile time and visible only inside this assembly.
Namespace Billing

    Friend NotInheritable Class Constants
#Region " Core Constants: Billing "

        ''' <summary>
        ''' Several names come in pairs, such as TaxBand with DefaultTaxBand or CreditDays with
        ''' DefaultCreditDays; each is a separate, unrelated string.
        ''' </summary>
        Friend Const IsBillingEnabled As String = _
            "IsBillingEnabled"

        Friend Const IsShopEnabled As String = _
            "IsShopEnabled"

        Friend Const CurrencySymbol As String = _
            "CurrencySymbol"

        Friend Const CurrencySymbolPosition As String = _
            "CurrencySymbolPosition"

        ''' <summary>
        ''' The identifier and its text differ here: the value is "CurrencyDecimalPlaces", so
        ''' anything matching on text must use that string.
        ''' </summary>
        Friend Const DecimalPlaces As String = _
            "CurrencyDecimalPlaces"

        Friend Const TaxCode As String = _
            "TaxCode"

        Friend Const TaxBand As String = _
            "TaxBand"

        Friend Const DefaultTaxBand As String = _
            "DefaultTaxBand"

        Friend Const DefaultFraudCheck As String = _
            "DefaultFraudCheck"

        Friend Const FraudCheck As String = _
            "FraudCheck"

        Friend Const CreditDays As String = _
            "CreditDays"

        Friend Const CreditLimit As String = _
            "CreditLimit"

        Friend Const DefaultCreditDays As String = _
            "DefaultCreditDays"

        Friend Const InvoiceReferenceText As String = _
            "InvoiceReferenceText"

        Friend Const BalanceSymbolPosition As String = _
            "BalanceSymbolPosition"

        Friend Const PositiveBalanceSymbol As String = _
            "PositiveBalanceSymbol"

        Friend Const NegativeBalanceSymbol As String = _
            "NegativeBalanceSymbol"

        Friend Const IsProRataEnabled As String = _
            "IsProRataEnabled"

        Friend Const ProRataDayOfMonth As String = _
            "ProRataDayOfMonth"

        Friend Const DefaultProRataDay As String = _
            "DefaultProRataDay"

        Friend Const PaymentAuthorisationMode As String = _
            "PaymentAuthorisationMode"

        Friend Const DefaultCustomerPaymentAuthorisationMode As String = _
            "DefaultCustomerPaymentAuthorisationMode"

        Friend Const DiscountPercentage As String = _
            "DiscountPercentage"

        Friend Const RecurringTransactionDaysBeforeDue As String = _
            "RecurringTransactionDaysBeforeDue"

        Friend Const InvoiceTemplateText As String = _
            "InvoiceTemplateText"

        ''' <summary>
        ''' The value is again shorter than the identifier, "MaxAuthorisedPayment", and the default
        ''' customer variant below follows the same pattern.
        ''' </summary>
        Friend Const MaximumAuthorisedPayment As String = _
            "MaxAuthorisedPayment"

        Friend Const DefaultCustomerMaximumAuthorisedPayment As String = _
            "DefaultCustomerMaxAuthorisedPayment"

        ' External URLs
        Friend Const AffiliateSystemUrl As String = _
            "AffiliateSystemUrl"

        ''' <summary>
        ''' 922337203685477.5807 is Long.MaxValue, 9223372036854775807, divided by 10,000. It is the
        ''' largest amount with four decimal places whose count of ten-thousandths still fits in a
        ''' signed 64-bit integer.
        ''' </summary>
        Friend Const MONEY_MAX As Decimal = 922337203685477.5807D

#End Region

    End Class

End Namespace
