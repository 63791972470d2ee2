Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Billing

Public Class FakeNotificationHelper

    ''' <summary>
    ''' A notification key is mapped to a sample object that supplies that notification's tags, and
    ''' any key not listed returns Nothing. The customer keys return the account itself. The
    ''' branches that build objects from acc need a non-null account.
    ''' </summary>
    Public Shared Function GetFakeNotificationItem(key As String, acc As Account) As SOLTAVIK.Base.HelmObjectBase
        Dim statements As StatementsCollection
        Select Case key
            Case "CreateCustomer", "DeleteCustomer", "CustomerSignup", "CustomerCreatedByChild"
                Return acc
            Case "CreateDomain", "DeleteDomain"
                Return New FakeDomain(acc)
            Case "DirectPaymentSuccess", "DirectPaymentFailed"
                Return New CredCardDetails("1234-xxxxxxx-5678", 123.45D)
            Case "FormBasedPaymentSuccess"
                Return New Billing.FormBasedPaymentGatewayTransaction(0, 0, 0, 123.45D, "SampleTransactionDescription", False, Date.Now, Date.Now)
            Case "DeferredPaymentSuccess", "DeferredPaymentFailed"
                Return New FakeDeferredPayment
            Case "BillStatements"
                ' A statement list is built for the account with one fixed entry, giving statement
                ' templates a row to render.
                statements = New StatementsCollection(acc.AccountId)
                statements.Add(New StatementEntry("1/1/2000", "SampleType", "SampleDescription", "SampleDetails", "123.45", "123.45", "123.45"))
                Return statements
            Case "Invoice", "InvoicePaid", "PaymentReminder"
                Return New FakeInvoice(acc.AccountId)
            Case "DomainRegistrationProcessing", "DomainRegistrationFailed", "DomainCancelled", _
                    "DomainCancellationFailed", "DomainTransferFailed", _
                    "DomainRenewalFailed", "DomainCancelled", _
            "DomainUpdated", "DomainTransfered", "DomainRegistered", "DomainRenewed", _
            "DomainInformationUpdateFailed", "DomainRenewalDue"
                ' Every domain registration key gets the same sample object, bound to the given
                ' account for its fee tags.
                Return New FakeDomainRegistration(acc)
            Case "OverUsage"
                Return New FakePackageLimit
        End Select

        Return Nothing
    End Function
End Class
