' Stand-in for Helm's payment gateway assembly (SOLTAVIK.Helm.GatewayBase): what the core hands a payment
' gateway plug-in. The plug-ins (a DLL per gateway, loaded by the core from the gateway's folder) derive
' from DirectPaymentGatewayBase; none ships here.
Imports System.Collections.Generic
Imports SOLTAVIK.Helm.Response

Namespace SOLTAVIK.Helm.GatewayBase

    ''' <summary>The settings of a gateway by name.</summary>
    Public Class GatewayPropertyCollection
        Inherits Dictionary(Of String, String)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>Sets the setting of that name, adding it where there is none.</summary>
        Public Overloads Sub [Set](ByVal Name As String, ByVal Value As String)
            Me(Name) = Value
        End Sub

    End Class

    ''' <summary>The card a payment is taken from.</summary>
    Public Class CreditCardDetails

        Public ReadOnly CardNumber As String
        Public ReadOnly CardType As String
        Public ReadOnly AccountName As String
        Public ReadOnly CardHolderName As String
        Public ReadOnly StartDate As String
        Public ReadOnly ExpiryDate As String
        Public ReadOnly IssueNumber As String
        Public ReadOnly CardVerificationNumber As String
        Public ReadOnly EmailAddress As String
        Public ReadOnly AddressLine1 As String
        Public ReadOnly AddressLine2 As String
        Public ReadOnly AddressLine3 As String
        Public ReadOnly Town As String
        Public ReadOnly Postcode As String
        Public ReadOnly County As String
        Public ReadOnly CountryCode As String

        Public Sub New(ByVal CardNumber As String, ByVal CardType As String, ByVal AccountName As String, ByVal CardHolderName As String, ByVal StartDate As String, ByVal ExpiryDate As String, ByVal IssueNumber As String, ByVal CardVerificationNumber As String, ByVal EmailAddress As String, ByVal AddressLine1 As String, ByVal AddressLine2 As String, ByVal AddressLine3 As String, ByVal Town As String, ByVal Postcode As String, ByVal County As String, ByVal CountryCode As String)
            Me.CardNumber = CardNumber
            Me.CardType = CardType
            Me.AccountName = AccountName
            Me.CardHolderName = CardHolderName
            Me.StartDate = StartDate
            Me.ExpiryDate = ExpiryDate
            Me.IssueNumber = IssueNumber
            Me.CardVerificationNumber = CardVerificationNumber
            Me.EmailAddress = EmailAddress
            Me.AddressLine1 = AddressLine1
            Me.AddressLine2 = AddressLine2
            Me.AddressLine3 = AddressLine3
            Me.Town = Town
            Me.Postcode = Postcode
            Me.County = County
            Me.CountryCode = CountryCode
        End Sub

    End Class

    ''' <summary>A payment: its id, amount and description, and the references the gateway hands back.</summary>
    Public Class TransactionDetails

        Public ReadOnly TransactionId As String
        Public ReadOnly Amount As Decimal
        Public ReadOnly Description As String
        Private _paymentReference As String
        Private _authorisationNumber As String

        Public Sub New(ByVal TransactionId As String, ByVal Amount As Decimal, ByVal Description As String, ByVal PaymentReference As String, ByVal AuthorisationNumber As String)
            Me.TransactionId = TransactionId
            Me.Amount = Amount
            Me.Description = Description
            _paymentReference = PaymentReference
            _authorisationNumber = AuthorisationNumber
        End Sub

        ''' <summary>The gateway's reference of the payment, set by the gateway.</summary>
        Public Property PaymentReference() As String
            Get
                Return _paymentReference
            End Get
            Set(ByVal value As String)
                _paymentReference = value
            End Set
        End Property

        ''' <summary>The authorisation number, set by the gateway.</summary>
        Public Property AuthorisationNumber() As String
            Get
                Return _authorisationNumber
            End Get
            Set(ByVal value As String)
                _authorisationNumber = value
            End Set
        End Property

    End Class

    ''' <summary>What a payment gateway plug-in does.</summary>
    Public MustInherit Class DirectPaymentGatewayBase

        Public MustOverride Function ImmediatePayment(ByVal Properties As GatewayPropertyCollection, ByVal CreditCard As CreditCardDetails, ByVal Transaction As TransactionDetails) As Result

        Public MustOverride Function DeferredPayment(ByVal Properties As GatewayPropertyCollection, ByVal CreditCard As CreditCardDetails, ByVal Transaction As TransactionDetails) As Result

        Public MustOverride Function AuthoriseDeferredPayment(ByVal Properties As GatewayPropertyCollection, ByVal CreditCard As CreditCardDetails, ByVal Transaction As TransactionDetails) As Result

        Public MustOverride Function CancelDeferredPayment(ByVal Properties As GatewayPropertyCollection, ByVal CreditCard As CreditCardDetails, ByVal Transaction As TransactionDetails) As Result

        Public MustOverride Function Refund(ByVal Properties As GatewayPropertyCollection, ByVal CreditCard As CreditCardDetails, ByVal Transaction As TransactionDetails) As Result

    End Class

End Namespace
