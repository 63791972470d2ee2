Imports SOLTAVIK.Helm.Core.Billing.Enumerators

Public Class FakeTransactionDebit
    Inherits SOLTAVIK.Helm.Core.HelmDataObject

#Region "Constructors"
    Public Sub New()
        MyBase.New(Date.Now, Date.Now)
    End Sub
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Key As String
        Get
            Return "FakeTransactionDebit"
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return "SampleDescription"
        End Get
    End Property

    Public ReadOnly Property Status() As TransactionDebitStatusEnum
        Get
            Return TransactionDebitStatusEnum.Complete
        End Get
    End Property

    Public ReadOnly Property NetAmount As Decimal
        Get
            Return 123.45D
        End Get
    End Property


    Public ReadOnly Property TaxAmount As Decimal
        Get
            Return 12.34D
        End Get
    End Property


    Public ReadOnly Property PromotionAmount As Decimal
        Get
            Return 123.45D
        End Get
    End Property

    Public ReadOnly Property GrossAmount As Decimal
        Get
            Return 123.45D
        End Get
    End Property

    Public ReadOnly Property TaxPercentage As Decimal
        Get
            Return 12.34D
        End Get
    End Property

    Public ReadOnly Property PromotionPercentage As Decimal
        Get
            Return 12.34D
        End Get
    End Property

    Public ReadOnly Property PromotionCode() As String
        Get
            Return "SamplePromotionCode"
        End Get
    End Property

    ''' <summary>
    ''' Gets the quantity
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Quantity() As Integer
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property Precision() As Integer
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gets the formatted promotion calculated value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormattedPromotionValue As String
        Get
            Return "123.45"
        End Get
    End Property

    ''' <summary>
    ''' Gets the formatted promotion description
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormattedPromotionDescription As String
        Get
            Return "SampleFormattedPromotionDescription"
        End Get
    End Property

    ''' <summary>
    ''' Gets the Actual Promotion Description 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PromotionDescription As String
        Get
            Return "SamplePromotionDescription"
        End Get
    End Property

    ''' <summary>
    ''' Signifies if a PromotionCode was used / entered. The Promotion description can be blank whereas a PromotionCode was used.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HasPromotionCode As Boolean
        Get
            Return False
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

    Public ReadOnly Property FormattedNetTotalAmount As String
        Get
            Return "123.45"
        End Get
    End Property

    Public ReadOnly Property FormattedGrossTotalAmount As String
        Get
            Return "123.45"
        End Get
    End Property

#End Region

End Class
