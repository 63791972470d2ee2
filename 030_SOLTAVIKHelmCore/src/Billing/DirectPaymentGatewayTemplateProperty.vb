Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' One property a direct payment gateway template declares: a setting the gateway asks of the
    ''' user, or a card type it accepts (named "CreditCardType" and the card type's name) with the
    ''' card fields that type requires. The property name is its key.
    ''' </summary>
    Public Class DirectPaymentGatewayTemplateProperty
        Inherits HelmDataObject

        ''' <summary>
        ''' Also returned as Key, so the value the engine builds, such as "CreditCardTypeVisa" for a
        ''' card type named Visa, is what identifies the property.
        ''' </summary>
        Private Const CLASS_NAME As String = "DirectPaymentGatewayTemplateProperty"
        Private ReadOnly _propertyName As String
        Private ReadOnly _startDateRequired As Boolean
        Private ReadOnly _endDateRequired As Boolean
        Private ReadOnly _issueNumberRequired As Boolean

        ''' <summary>
        ''' The three flags only describe card types: DirectPaymentGatewayTemplateEngine passes
        ''' False for all of them when it builds a user property, and reads them from the
        ''' startdaterequired, enddaterequired and issuenumberrequired attributes for a card type.
        ''' </summary>
        Public Sub New(ByVal PropertyName As String, ByVal StartDateRequired As Boolean, ByVal EndDateRequired As Boolean, ByVal IssueNumberRequired As Boolean)
            MyBase.New(Date.Now, Date.Now)
            Log.Debug(LOG_HEADER_NAME, CLASS_NAME, "New", "Creating a new object instance.")
            _propertyName = PropertyName
            _startDateRequired = StartDateRequired
            _endDateRequired = EndDateRequired
            _issueNumberRequired = IssueNumberRequired
            ' Set last, after every field is assigned, so each property built from a gateway's
            ' config.xml starts with IsNew False.
            IsNew = False
        End Sub

        Public ReadOnly Property PropertyName() As String
            Get
                Return _propertyName
            End Get
        End Property

        Public ReadOnly Property StartDateRequired() As Boolean
            Get
                Return _startDateRequired
            End Get
        End Property

        Public ReadOnly Property EndDateRequired() As Boolean
            Get
                Return _endDateRequired
            End Get
        End Property

        Public ReadOnly Property IssueNumberRequired() As Boolean
            Get
                Return _issueNumberRequired
            End Get
        End Property

        ''' <summary>
        ''' The key is the property name unchanged, so two card types with the same name attribute
        ''' in one config.xml get the same key.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return _propertyName
            End Get
        End Property

    End Class

    Public Class DirectPaymentGatewayTemplatePropertyCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of DirectPaymentGatewayTemplateProperty)

        ''' <summary>
        ''' Reads by position through the base list; being Default, it lets callers write
        ''' properties(0).
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As DirectPaymentGatewayTemplateProperty
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

    End Class

End Namespace
