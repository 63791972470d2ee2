Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Billing

Public Class FakeInvoice
    Inherits SOLTAVIK.Helm.Core.Billing.OrderBase

#Region "Constructors"
    Public Sub New(ByVal accId As Integer)
        ' All amounts, the promo code and the tax band name handed to OrderBase are fixed sample
        ' values. The account id is the only input used.
        MyBase.New(accId, 123.45D, 123.45D, 123.45D, 12.34D, 12.34D, 123.45D, "SamplePromoCode", "SampleTaxBandName", 12.34D, 123.45D, Date.Now, Date.Now)
        ' The collection is created here, so Debits is never Nothing and always starts with two
        ' FakeTransactionDebit entries.
        _debits = New FakeTransactionDebitCollection
        _debits.Add(New FakeTransactionDebit())
        _debits.Add(New FakeTransactionDebit())
    End Sub
#End Region


#Region "Properties"
    Public Overrides ReadOnly Property Key As String
        Get
            Return "FakeInvoice"
        End Get
    End Property

    Public Overrides ReadOnly Property CustomTags() As TagTextValueCollection
        Get
            ' Tags are appended only while p_customTags is Nothing. The totalcost tag formats
            ' NetAmount with "0.00", so a value of 123.4 would become "123.40". The
            ' itemdescription tag reuses InvoiceReference, and duedate is DueDateLocal passed
            ' through Utility.FormatDisplayDate.
            If p_customTags Is Nothing Then
                With MyBase.CustomTags
                    .Add(New TagTextValue("invoiceref", InvoiceReference))
                    .Add(New TagTextValue("totalcost", NetAmount.ToString("0.00")))
                    .Add(New TagTextValue("itemdescription", InvoiceReference))
                    'update date tags
                    .Add(New TagTextValue("today", Utility.FormatDisplayDate(Date.Now.Date)))
                    .Add(New TagTextValue("duedate", Utility.FormatDisplayDate(Me.DueDateLocal)))
                End With
            End If

            Return MyBase.CustomTags
        End Get
    End Property

    Public ReadOnly Property InvoiceReference As String
        Get
            Return "SampleInvoiceReference"
        End Get
    End Property

    ''' <summary>
    ''' Gets the Due date converted to local time
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DueDateLocal As Date
        Get
            ' Date.Now already has Kind Local, so ToLocalTime returns it unchanged and the due
            ' date is simply the current time.
            Return Date.Now.ToLocalTime
        End Get
    End Property

    Public ReadOnly Property Debits As SOLTAVIK.Helm.Core.FakeTransactionDebitCollection
        Get
            Return _debits
        End Get
    End Property

    ''' <summary>
    ''' Formatted Gross
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormattedGrossAmount As String
        Get
            ' The formatted strings are literals, not computed from GrossAmount or the amounts
            ' given to OrderBase. Changing a numeric value therefore does not change its text.
            Return "123.45"
        End Get
    End Property

    ''' <summary>
    '''Formatted Tax Total
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormattedTaxAmount As String
        Get
            Return "12.34"
        End Get
    End Property

    ''' <summary>
    ''' Formatted Net Total 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormattedNetAmount As String
        Get
            Return "123.45"
        End Get
    End Property

    ''' <summary>
    ''' Gets whether invoice has a promotion
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HasPromotion As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Gets the promotion string
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormattedPromotion As String
        Get
            Return "SampleFormattedPromotion"
        End Get
    End Property

    ''' <summary>
    ''' Gets the promotion amount
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormattedPromotionAmount As String
        Get
            Return "123.45"
        End Get
    End Property

    ''' <summary>
    ''' This overrides the base gross amount with a fixed 123.45, regardless of the values handed to
    ''' OrderBase.
    ''' </summary>
    Public Overrides ReadOnly Property GrossAmount As Decimal
        Get
            Return 123.45D
        End Get
    End Property

    ''' <summary>
    ''' PaymentPending is always False, while PaymentPendingMethod still returns a sample name, so a
    ''' template reading either one gets a value.
    ''' </summary>
    Public Overrides ReadOnly Property PaymentPending As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property PaymentPendingMethod As String
        Get
            Return "SamplePaymentPendingMethod"
        End Get
    End Property
#End Region

#Region "Variables"
    ''' <summary>
    ''' This is filled in the constructor and exposed through Debits.
    ''' </summary>
    Private _debits As SOLTAVIK.Helm.Core.FakeTransactionDebitCollection

#End Region

End Class
