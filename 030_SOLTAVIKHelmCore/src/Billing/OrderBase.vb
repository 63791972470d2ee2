' Keeps the stored money figures of an order and, where a figure holds the p_NullFee marker,
' derives it from the gross amount, the promotion, the account's discount and the tax band. The
' derived figures build on each other in a fixed chain: the promotion amount comes from the gross,
' the discount from the gross less the promotion, the tax from the gross less both, and the net
' from all of these. The parent account is fetched lazily and feeds the promotion lookup, the
' default discount percentage, the tax band and the rounding precision taken from the currency of
' the account's parent. Subclasses supply the gross amount and the payment-pending details.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Accounts
Imports SOLTAVIK.Helm.Core.ServiceInstance
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Promotions
Imports SOLTAVIK.Helm.Broker

Namespace Billing

    ''' <summary>
    ''' Example at precision 2: a gross of 200 with a 10 percent promotion gives a promotion amount
    ''' of 20.00. A 5 percent discount then gives (200-20)/100*5 = 9.00, and a 20 percent tax rate
    ''' gives (200-20-9)/100*20 = 34.20. The net is 200-20-9+34.20 = 205.20.
    ''' </summary>
    Public MustInherit Class OrderBase
        Inherits HelmDataObject

        Private Const ClassName As String = "OrderBase"

        Private _account As Account

        Private _netAmount As Decimal

        Protected p_grossAmount As Decimal

        Protected p_accountId As Integer

        Private _promotionCode As String

        Private _promotionPercentage As Decimal

        Private _promotionAmount As Decimal

        Protected p_promotion As Promotion
        ' The markers an unset fee, promotion code or account id holds.
        Protected Const p_NullFee As Decimal = -777745684D
        Protected Const p_NullPromotionCode As String = "!$%NULL%$!"
        Protected Const p_NullAccountId As Integer = -777745684

        Private _discountPercentage As Decimal

        Private _discountAmount As Decimal

        Private _taxApplies As Boolean = False

        Private _taxBandName As String = "!$%NULL%$!"

        Private _taxRate As Decimal = p_NullFee

        Private _taxAmount As Decimal = p_NullFee

        Private _taxBand As TaxBand

        ''' <summary>
        ''' Every stored figure is overwritten here, so the field defaults never survive
        ''' construction. Passing p_NullFee for an amount or percentage, or the marker string for
        ''' the promotion code, makes the matching property derive the value instead of returning
        ''' the stored one.
        ''' </summary>
        Public Sub New(ByVal AccountId As Integer, ByVal GrossAmount As Decimal, ByVal NetAmount As Decimal, ByVal DiscountAmount As Decimal, ByVal DiscountPercentage As Decimal, ByVal PromotionPercentage As Decimal, ByVal PromotionAmount As Decimal, ByVal PromotionCode As String, ByVal TaxBandName As String, ByVal TaxRate As Decimal, ByVal TaxAmount As Decimal, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)

            p_accountId = AccountId
            p_grossAmount = GrossAmount

            _netAmount = NetAmount
            _discountAmount = DiscountAmount
            _discountPercentage = DiscountPercentage
            _promotionCode = PromotionCode
            _promotionPercentage = PromotionPercentage
            _promotionAmount = PromotionAmount
            _taxBandName = TaxBandName
            _taxRate = TaxRate
            _taxAmount = TaxAmount
        End Sub

        Public ReadOnly Property ParentAccount() As Account
            Get
                ' Reloads when nothing is cached or when the cached account no longer matches
                ' p_accountId, so a changed account id is picked up on the next read.
                If _account Is Nothing OrElse _account.AccountId <> p_accountId Then
                    AccountEngine.GetInstance.GetAccount(p_accountId, _account)
                End If

                Return _account
            End Get
        End Property

        Public ReadOnly Property PromotionCode() As String
            Get
                ' Reports the loaded promotion's own code rather than _promotionCode, and the
                ' marker string when there is no promotion.
                Dim i_promo As String = "!$%NULL%$!"

                If Not Promotion Is Nothing Then
                    i_promo = Promotion.PromotionCode
                End If

                Return i_promo
            End Get
        End Property

        Public Property Promotion() As Billing.Promotion
            Get
                ' The promotion is looked up by the stored code under the parent of the order's
                ' account, and only while none is cached and the code is not the marker. A lookup
                ' that finds nothing leaves p_promotion as Nothing, so it is tried again on the
                ' next read.
                If Not ParentAccount Is Nothing AndAlso p_promotion Is Nothing AndAlso String.Compare(_promotionCode, "!$%NULL%$!") <> 0 Then
                    PromotionEngine.GetInstance.GetPromotion(_promotionCode, ParentAccount.Parent.AccountId, p_promotion)
                End If
                Return p_promotion
            End Get
            Set(ByVal Value As Billing.Promotion)
                p_promotion = Value
                ' A non-Nothing value leaves _promotionCode unchanged, while Nothing resets it to
                ' the marker so the getter cannot reload the removed promotion. The object is
                ' marked dirty in both cases.
                If Value Is Nothing Then
                    'we need it to not be null, it should be blank if we want to
                    'remove it.
                    _promotionCode = "!$%NULL%$!"
                End If
                IsDirty = True
            End Set
        End Property

        Public ReadOnly Property PromotionPercentage() As Decimal
            Get
                Dim i_promoPercent As Decimal = 0.0
                ' A stored percentage wins; otherwise the promotion's percentage is used, or 0
                ' when there is no promotion.
                If _promotionPercentage <> p_NullFee Then
                    i_promoPercent = _promotionPercentage
                ElseIf Not Promotion Is Nothing Then
                    i_promoPercent = Promotion.PercentageWorth
                End If

                Return i_promoPercent
            End Get
        End Property

        Public ReadOnly Property PromotionAmount() As Decimal
            Get
                Dim i_promoTotal As Decimal = 0.0
                If _promotionAmount <> p_NullFee Then
                    i_promoTotal = _promotionAmount
                ElseIf Not Promotion Is Nothing Then
                    ' A percentage promotion takes that share of the gross, so 10 on 200 gives 20.
                    ' Otherwise the money value is capped at the stored gross, so a promotion
                    ' worth 50 on a 30 order gives 30.
                    If Promotion.PercentageWorth <> 0 Then
                        i_promoTotal = Math.Round(((GrossAmount / 100) * Promotion.PercentageWorth), Precision, MidpointRounding.AwayFromZero)
                    Else
                        If Promotion.MoneyWorth > p_grossAmount Then
                            i_promoTotal = p_grossAmount
                        Else
                            i_promoTotal = Promotion.MoneyWorth
                        End If
                    End If
                End If

                Return Math.Round(i_promoTotal, Precision, MidpointRounding.AwayFromZero)
            End Get

        End Property

        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Dim i_discountAmount As Decimal

                ' A derived discount applies to the gross after the promotion, so it depends on
                ' PromotionAmount being resolvable first.
                If _discountAmount = p_NullFee Then
                    i_discountAmount = (((GrossAmount - PromotionAmount) / 100) * DiscountPercentage)
                Else
                    i_discountAmount = _discountAmount
                End If

                Return Math.Round(i_discountAmount, Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Property DiscountPercentage() As Decimal
            Get
                Dim i_discountPercentage As Decimal = 0
                If _discountPercentage = p_NullFee Then
                    ' With no stored percentage, the account's billing discount percentage is the
                    ' default.
                    i_discountPercentage = ParentAccount.Billing.DiscountPercentage
                Else
                    i_discountPercentage = _discountPercentage
                End If

                Return Math.Round(i_discountPercentage, Precision, MidpointRounding.AwayFromZero)
            End Get
            Set(ByVal Value As Decimal)
                ' Compared with the raw field, so setting the same value again leaves IsDirty
                ' untouched.
                If Value <> _discountPercentage Then
                    _discountPercentage = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property TaxBandName() As String
            Get
                Dim i_taxName As String = _taxBandName

                ' An empty name, or the marker string in any letter case, falls back to the tax
                ' band's name.
                If (i_taxName.Length = 0 OrElse String.Compare(i_taxName, "!$%NULL%$!", True, System.Globalization.CultureInfo.InvariantCulture) = 0) AndAlso Not TaxBand Is Nothing Then
                    i_taxName = TaxBand.Name
                End If

                Return i_taxName
            End Get
            Set(ByVal Value As String)
                If Value <> _taxBandName Then
                    _taxBandName = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property TaxRate() As Decimal
            Get
                ' A marker rate is replaced by the band's percentage and kept in _taxRate, so
                ' later reads and TaxApplies see the resolved rate.
                If _taxRate = p_NullFee Then
                    If Not TaxBand Is Nothing Then
                        _taxRate = TaxBand.Percentage
                    End If
                End If

                Return Math.Round(_taxRate, Precision, MidpointRounding.AwayFromZero)
            End Get
            Set(ByVal Value As Decimal)
                If Value <> _taxRate Then
                    _taxRate = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property TaxApplies() As Boolean
            Get
                ' Reads the raw field. Because the marker is non-zero, an unresolved rate counts
                ' as applying until TaxRate resolves it.
                Return (_taxRate <> 0)
            End Get
            Set(ByVal Value As Boolean)
                _taxApplies = Value
            End Set
        End Property

        Friend ReadOnly Property TaxBand() As TaxBand
            Get
                ' Cached after the first read. It falls back to the account's billing tax band,
                ' then to a generic band built for this account id with a translated name, so this
                ' property never returns Nothing.
                If _taxBand Is Nothing Then
                    If Not ParentAccount Is Nothing Then
                        _taxBand = ParentAccount.Billing.Tax.TaxBand
                    End If

                    'create a dummy taxband
                    If _taxBand Is Nothing Then
                        _taxBand = New TaxBand(0, p_accountId, TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic", 1), 0, DateTime.UtcNow, DateTime.UtcNow)
                    End If
                End If

                Return _taxBand
            End Get
        End Property

        Public ReadOnly Property TaxAmount() As Decimal
            Get
                Dim i_taxAmount As Decimal = 0

                ' AndAlso binds tighter than OrElse. The amount is therefore recomputed when it
                ' holds the marker, or when it is 0 while the raw rate is positive. For example, a
                ' gross of 200 less a promotion of 20 and a discount of 9, at a rate of 20, gives
                ' 34.20.
                If _taxAmount = p_NullFee OrElse _taxAmount = 0 AndAlso _taxRate > 0 Then
                    If TaxApplies Then
                        i_taxAmount = (((Me.GrossAmount - Me.PromotionAmount) - Me.DiscountAmount) / 100) * Me.TaxRate
                    End If
                Else
                    i_taxAmount = _taxAmount
                End If

                Return Math.Round(i_taxAmount, Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property NetAmount() As Decimal
            Get
                Dim i_netAmount As Decimal
                ' No rounding is done here; a derived net is the sum of parts that were each
                ' rounded already.
                If _netAmount = p_NullFee Then
                    i_netAmount = (Me.GrossAmount - Me.PromotionAmount - Me.DiscountAmount) + Me.TaxAmount
                Else
                    i_netAmount = _netAmount
                End If
                Return i_netAmount
            End Get
        End Property

        Friend Overridable ReadOnly Property Precision() As Integer
            Get
                ' Needs a parent account that itself has a parent, and every rounding above
                ' depends on this value.
                Return ParentAccount.Parent.Billing.Currency.DecimalPlaces
            End Get
        End Property

        ''' <summary>
        ''' Every derived figure starts from this value; each subclass decides how its gross is
        ''' found.
        ''' </summary>
        Public MustOverride ReadOnly Property GrossAmount() As Decimal

        Public MustOverride ReadOnly Property PaymentPending() As Boolean

        Public MustOverride ReadOnly Property PaymentPendingMethod() As String

    End Class

End Namespace
