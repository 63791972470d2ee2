Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.DomainRegistration
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' Represents an Order Domain Registration.
    ''' </summary>
    Public Class OrderDomainRegistration

        Inherits HelmDataObject

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance of the <see cref="OrderDomainRegistration">OrderDomainRegistration</see> object.
        ''' </summary>
        ''' <remarks>This constructor is not designed to be used directly.</remarks>
        Public Sub New(ByVal OrderDomainRegistrationId As Integer, ByVal OrderId As Integer, ByVal Name As String, ByVal DomainRegistrationId As Integer, _
            ByVal DomainRegistrationExtId As Integer, ByVal DomainRegistrationExtPeriodId As Integer, ByVal RegistrationType As DomainRegistration.Enumerators.DomainRegistrationTypeEnum, _
            ByVal DomainName As String, ByVal TaxPercentage As Decimal, ByVal Cost As Decimal, ByVal PromotionCode As String, ByVal CreationDate As Date, _
            ByVal LastModifiedDate As Date)

            ' An OrderDomainRegistrationId of -1 marks a line that has not been saved. IsNew is
            ' set from it below, and it decides whether Save writes and how the property
            ' collection is loaded.
            MyBase.new(CreationDate, LastModifiedDate)

            'Copy the paramaters to the module level variables
            _orderDomainRegistrationId = OrderDomainRegistrationId
            _orderId = OrderId
            _name = Name
            _domainRegistrationId = DomainRegistrationId
            _domainRegistrationExtId = DomainRegistrationExtId
            _domainRegistrationExtPeriodId = DomainRegistrationExtPeriodId
            _registrationType = RegistrationType
            _domainName = DomainName
            _taxPercentage = TaxPercentage
            _cost = Cost
            _promotionCode = PromotionCode

            'Enable the is new property
            Me.IsNew = (OrderDomainRegistrationId = -1)

        End Sub

#End Region

#Region " Privates "

        ''' <summary>
        ''' The name of this class.
        ''' </summary>
        Private Const CLASS_NAME As String = "OrderDomainRegistration"

        ''' <summary>
        ''' The OrderDomainRegistrationId that uniquely identifies an order domain registration item.
        ''' </summary>
        ''' <remarks>
        ''' When this OrderDomainRegistration is saved to the database it should return a new OrderDomainRegistrationId which is only set for the first time at this point.
        ''' </remarks>
        Private _orderDomainRegistrationId As Integer

        ''' <summary>
        ''' The associated OrderId.
        ''' </summary>
        Private _orderId As Integer

        ''' <summary>
        ''' Name of the Order Domain Registration. e.g. Domain 1.
        ''' </summary>
        Private _name As String

        ''' <summary>
        ''' Primary key of the main DomainRegistration table.
        ''' </summary>
        ''' <remarks>
        '''  This allows a mapping to a DomainRegistration entry.
        ''' </remarks>
        Private _domainRegistrationId As Integer

        ''' <summary>
        ''' Primary key of the DomainRegistrationExt table.
        ''' </summary>
        ''' <remarks>
        ''' This allows a mapping to a DomainRegistrationExt entry.
        ''' </remarks>
        Private _domainRegistrationExtId As Integer

        ''' <summary>
        ''' Primary key of the DomainRegistrationExtPeriod table.
        ''' </summary>
        ''' <remarks>
        '''  This allows a mapping to a DomainRegistrationExtPeriod entry.
        ''' </remarks>
        Private _domainRegistrationExtPeriodId As Integer

        ''' <summary>
        ''' The type of domain being registered i.e. new, update, transfer.
        ''' </summary>
        Private _registrationType As DomainRegistration.Enumerators.DomainRegistrationTypeEnum

        ''' <summary>
        ''' The domain name.
        ''' </summary>
        Private _domainName As String

        ''' <summary>
        ''' The tax percentage.
        ''' </summary>
        Private _taxPercentage As Decimal

        ''' <summary>
        ''' The cost referred to at the time of the order.
        ''' </summary>
        Private _cost As Decimal

        ''' <summary>
        ''' The promotion code used on this product purchase.
        ''' </summary>
        Private _promotionCode As String

        ''' <summary>
        ''' A reference to the parent order. If this reference does not exist then it is loaded from the order engine. (which ironically will also contain a reference to the child objects)
        ''' </summary>
        ''' <remarks>
        ''' The parent order is the order in which this OrderDomainRegistration is a member. A reference to the parent order is required.
        ''' 1. To return information in the case of GrossAmount, NetAmount, TaxAmount
        ''' 2. To have knowledge of the associated Reseller (y). In the case of the promotion code (x) that would be stored on the order reference.
        ''' </remarks>
        Private _order As Order

        ''' <summary>
        ''' Different types of properties are needed by different providers. e.g. Nominet requires properties for each nominated contact.
        ''' </summary>
        ''' <remarks>
        ''' It is presented to the user as custom properties. 
        ''' </remarks>
        Private _OrderDomainRegistrationProperties As OrderDomainRegistrationPropertyCollection = Nothing

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Different types of properties are needed by different providers. e.g. Nominet requires properties for each nominated contact.
        ''' It is presented to the user as custom properties.
        ''' </summary>
        Public ReadOnly Property OrderDomainRegistrationProperties() As OrderDomainRegistrationPropertyCollection
            Get
                ' The collection is built once and cached, so later database changes are not seen.
                ' A new line gets an empty collection under its current id, which is -1. An
                ' existing line is loaded by the engine, and if the engine leaves the reference as
                ' Nothing, Nothing is returned and the next read tries again.
                If _OrderDomainRegistrationProperties Is Nothing Then
                    'Check if this OrderDomainRegistration exists in the database
                    If Me.IsNew = True Then
                        'Not found in the database, so this must be a new OrderDomainRegistration
                        'so load a new OrderDomainRegistrationProperties collection
                        _OrderDomainRegistrationProperties = New OrderDomainRegistrationPropertyCollection(_orderDomainRegistrationId)
                    Else
                        'Attempt to load the collection from the database
                        OrderDomainRegistrationPropertyEngine.GetInstance().GetOrderDomainRegistrationProperties(_orderDomainRegistrationId, _OrderDomainRegistrationProperties)
                    End If
                End If

                Return _OrderDomainRegistrationProperties
            End Get

        End Property

#End Region

#Region " Internal Properties "

        ''' <summary>
        ''' Provides a reference to the parent order itself - as opposed to the order item.
        ''' </summary>
        ''' <remarks>
        ''' The order associated with this orderitem. Internal to avoid serialisation hell.
        ''' </remarks>
        Friend ReadOnly Property ParentOrder() As Order
            Get
                        'Check if the reference exists. If not then load it from the order engine.
                        If _order Is Nothing Then OrderEngine.GetInstance().GetOrder(_orderId, _order)
                        'Return the reference to the parent order
                        Return _order
            End Get
            End Property

#End Region

#Region " Overridden Methods/Properties "

        ''' <summary>
        ''' The OrderDomainRegistrationId that uniquely identifies an order domain registration item.
        ''' </summary>
        ''' <remarks>
        ''' When this OrderDomainRegistration is saved to the database it should return a new OrderDomainRegistrationId which is only set for the first time at this point.
        ''' </remarks>
        Public ReadOnly Property orderDomainRegistrationId() As Integer
            Get
                ' This is -1 until the first successful Save, which replaces it.
                Return _orderDomainRegistrationId
            End Get
        End Property

        ''' <summary>
        ''' The associated OrderId.
        ''' </summary>
        Public ReadOnly Property OrderId() As Integer
            Get
                Return _orderId
            End Get
        End Property

        ''' <summary>
        ''' Name of the Order Domain Registration. e.g. Domain 1.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' The domain name.
        ''' </summary>
        Public ReadOnly Property DomainName() As String
            Get
                Return _domainName
            End Get
        End Property

        ''' <summary>
        ''' Primary key of the main DomainRegistration table.
        ''' </summary>
        ''' <remarks>
        '''  This allows a mapping to a DomainRegistration entry.
        ''' </remarks>
        Public Property DomainRegistrationId() As Integer
            Get
                Return _domainRegistrationId
            End Get
            Set(ByVal Value As Integer)
                ' Only a real change marks the line dirty, so assigning the current value does not
                ' cause a database write on Save.
                If Value <> _domainRegistrationId Then
                    _domainRegistrationId = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Primary key of the DomainRegistrationExt table.
        ''' </summary>
        ''' <remarks>
        ''' This allows a mapping to a DomainRegistrationExt entry.
        ''' </remarks>
        Public Property DomainRegistrationExtId() As Integer
            Get
                Return _domainRegistrationExtId
            End Get
            Set(ByVal Value As Integer)
                If Value <> _domainRegistrationExtId Then
                    _domainRegistrationExtId = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Primary key of the DomainRegistrationExtPeriod table.
        ''' </summary>
        ''' <remarks>
        '''  This allows a mapping to a DomainRegistrationExtPeriod entry.
        ''' </remarks>
        Public Property DomainRegistrationExtPeriodId() As Integer
            Get
                Return _domainRegistrationExtPeriodId
            End Get
            Set(ByVal Value As Integer)
                If Value <> _domainRegistrationExtPeriodId Then
                    _domainRegistrationExtPeriodId = Value
                    IsDirty = True
                End If
            End Set

        End Property

        ''' <summary>
        ''' Gets the DomainRegistrationExtPeriod.
        ''' </summary>
        Public ReadOnly Property DomainRegistrationExtPeriod() As DomainRegistrationExtPeriod
            Get
                'Create a new instance of the domain entity
                Dim DomainRegistrationExtPeriodObj As DomainRegistrationExtPeriod = Nothing

                ' This is not cached: every read calls the engine, and any status other than
                ' Success gives Nothing.
                If DomainRegistrationExtPeriodEngine.GetInstance.GetDomainRegistrationExtPeriod(DomainRegistrationExtPeriodId, DomainRegistrationExtPeriodObj).Status = ResponseStatus.Success Then
                    Return DomainRegistrationExtPeriodObj
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' The type of domain being registered i.e. new, update, transfer.
        ''' </summary>
        Public Property RegistrationType() As DomainRegistration.Enumerators.DomainRegistrationTypeEnum
            Get
                Return _registrationType
            End Get
            Set(ByVal Value As DomainRegistration.Enumerators.DomainRegistrationTypeEnum)
                If Value <> _registrationType Then
                    _registrationType = Value
                    IsDirty = True
                End If
            End Set

        End Property

        ''' <summary>
        ''' The promotion code used on this product purchase.
        ''' </summary>
        Public Property PromotionCode() As String
            Get
                Return _promotionCode
            End Get
            Set(ByVal Value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so switching
                ' between them does not mark the line dirty.
                If Value <> _promotionCode Then
                    _promotionCode = Value
                    IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' Returns the Key to the object. 
        ''' </summary>
        ''' <remarks>
        ''' This is usually the primary key.
        ''' </remarks>
        Public Overrides ReadOnly Property Key() As String
            Get
                ' The key is the id as a string, so it is "-1" for every unsaved line and changes
                ' after the first successful Save.
                Return _orderDomainRegistrationId.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Gets the Order Domain Registration gross amount.
        ''' </summary>
        Public ReadOnly Property GrossAmount() As Decimal
            Get
                ' Rounding is to the order's precision with midpoints away from zero, so 10.125 at
                ' precision 2 gives 10.13, not the 10.12 of banker's rounding. Reading this loads
                ' the parent order on first use.
                Return Math.Round(_cost, ParentOrder.Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Order Domain Registration net amount.
        ''' </summary>
        Default Public ReadOnly Property NetAmount(ByVal TaxBandObj As TaxBand) As Decimal
            Get
                ' The discount is added because it is already negative. With the figures above
                ' this gives 10.00 + -2.50 + 1.50 = 9.00. The cost is used here as stored, not
                ' rounded. DiscountAmount is evaluated twice, once here and once inside TaxAmount,
                ' so the promotion is looked up twice.
                Return _cost + DiscountAmount + TaxAmount(TaxBandObj)
            End Get
        End Property

        ''' <summary>
        ''' Gets the tax amount that will be applied to this domain registration.
        ''' </summary>
        Public ReadOnly Property TaxAmount(ByVal TaxBandObj As TaxBand) As Decimal
            Get
                ' The taxable base is the cost after the discount, because DiscountAmount is zero
                ' or negative. The rate comes from the band passed in, not from the stored tax
                ' percentage. Example: a cost of 10.00, a discount of -2.50 and a 20 percent band
                ' give (7.50 / 100) * 20 = 1.50, rounded to the order's precision.
                Return Math.Round(((_cost + DiscountAmount) / 100) * TaxBandObj.Percentage, ParentOrder.Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Gets any discount amount applied to this domain registration.
        ''' </summary>
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Dim PlanPromotion As PlanPromotion
                Dim PromotionAmount As Decimal = 0
                ' A promotion code equal to WebsiteConfiguration.DB_NULL means there is no
                ' promotion, and the discount stays 0.
                Try
                    'Ensure that a promotion code is assigned
                    If PromotionCode <> WebsiteConfiguration.DB_NULL Then
                        'Load up the plan promotion for the given promotion code
                        PlanPromotion = ParentOrder.Reseller.Billing.Promotion(PromotionCode)

                        'Check if the compensation is a monetary non-percentile value
                        If PlanPromotion.MoneyWorth <> 0 Then
                            'Cap the discounted amount at the maximum potential price of the item
                            If PlanPromotion.MoneyWorth > Me.GrossAmount Then
                                ' A fixed-amount promotion takes precedence, and the percentage is
                                ' used only when MoneyWorth is 0. The amount is capped at the
                                ' gross, so a MoneyWorth of 15.00 on a gross of 10.00 gives a
                                ' discount of 10.00.
                                PromotionAmount = Me.GrossAmount
                            Else
                                PromotionAmount = PlanPromotion.MoneyWorth

                            End If
                        Else
                            'The percentile value will go into double figures.. e.g. 25.00 for 25% etc. which will need to be devided down
                            If PlanPromotion.PercentageWorth >= 100 Then
                                ' A percentage of 100 or more gives the whole gross, the same cap
                                ' as for fixed amounts.
                                PromotionAmount = Me.GrossAmount
                            Else
                                ' PercentageWorth is a whole-number percent. Example: a gross of
                                ' 19.99 at 25 gives 4.9975, which rounds to 5.00 at a precision of
                                ' 2.
                                PromotionAmount = ((Me.GrossAmount / 100) * (PlanPromotion.PercentageWorth))
                                PromotionAmount = Math.Round(PromotionAmount, ParentOrder.Precision, MidpointRounding.AwayFromZero)
                            End If

                        End If

                        'Make the promotion amount a minus value so that it is subtracted from the total cost.
                        PromotionAmount = PromotionAmount * -1 ' Minus One

                    End If
                Catch ex As Exception
                    ' Exceptions are logged and not rethrown. When the failure comes before any
                    ' amount is set, the discount is 0, so a failed promotion lookup prices the
                    ' line at full cost.
                    Log.[Error](GatewayBase.ModuleName, CLASS_NAME, "DiscountAmount", String.Format("An error occurred: {0} {1}", ex.Message, ex.StackTrace))
                End Try

                ' This is 0 when there is no code, and otherwise the negated amount, so callers
                ' add it in order to subtract it.
                Return PromotionAmount


            End Get
        End Property

        ''' <summary>
        ''' Saves the OrderDomainRegistration object. When a New object is saved, the Id property is updated.
        ''' </summary>
        ''' <returns>A reference to a Result which contains the Id of the OrderDomainRegistration or specific response if there is an error.</returns>
        Public Overrides Function Save() As Result
            'Construct the Result object which contains the Result of the save operation
            Dim Result As New Result()
            Dim ResponseObj As Result

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save the OrderDomainRegistration.")

            'Check if the OrderDomainRegistration is dirty or new
            If Me.IsDirty = True OrElse Me.IsNew = True Then
                ' LastModifiedDateUTC is stamped before the engine call, so it changes even when
                ' the save fails.
                Try
                    'Set the LastModified date
                    LastModifiedDateUTC = DateTime.UtcNow

                    'Attempt to save the OrderDomainRegistration
                    ResponseObj = OrderDomainRegistrationEngine.GetInstance.Save(Me)

                    'Check if the save was successful or not
                    If ResponseObj.Status = ResponseStatus.Success Then
                        'Set the orderDomainRegistrationId to the one generated by the database
                        _orderDomainRegistrationId = ResponseObj.GetInteger

                        'Return a success response
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved OrderDomainRegistration Id {0}.", _orderDomainRegistrationId))
                        ' The id is replaced by the engine's integer on every successful save, not
                        ' only on the first.
                        Result.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationSuccess")

                        'Include the Id of the newly saved OrderDomainRegistration
                        Result.SetInteger(_orderDomainRegistrationId)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save OrderDomainRegistration Id {0}.", _orderDomainRegistrationId))
                        ' The engine's result is nested as a child so that its detail reaches the
                        ' caller.
                        Result.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationError")
                        Result.AppendChild(ResponseObj)
                    End If

                Catch ex As Exception
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the OrderDomainRegistration.", ex.Message))

                    'Unknown error while saving the OrderDomainRegistration
                    Result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    ' Exceptions become a Failure result: the message is logged and the stack
                    ' trace goes into AdvancedErrors.
                    Result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the OrderDomainRegistration: {0}.", ex.StackTrace)
                End Try
            Else
                'There is no need to save as no data has changed
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for OrderDomainRegistration Id {0}. A save is not required.", _orderDomainRegistrationId))

                'Return a generic success response
                Result.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            End If

            'Return the Result of the save operation
            Return Result

        End Function

        ''' <summary>
        ''' Deletes a OrderDomainRegistration.
        ''' </summary>
        ''' <remarks>As this is an Order Domain Registration, it can only be deleted so long as it is not in the Live state.</remarks>
        Public Overrides Function Delete() As Result
            'Declare a result object
            Dim Result As New Result()
            Dim ResponseObj As Result = Nothing

            ' Cancel stays True while every property delete succeeds, and it is set to False on
            ' the first failure.
            Dim Cancel As Boolean = True

            'Log the attempt to delete the order item
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the OrderDomainRegistration Id '{0}'.", _orderDomainRegistrationId))
            ' The loop always deletes the first property and ends only when Count reaches 0. Each
            ' successful Delete must therefore remove that property from this collection. Only a
            ' Failure status stops the loop; any other status goes on to the next pass.
            Try
                'Step 1. Delete all the OrderDomainRegistration properties
                While OrderDomainRegistrationProperties.Count <> 0
                    ResponseObj = OrderDomainRegistrationProperties(0).Delete()

                    If ResponseObj.Status = ResponseStatus.Failure Then
                        Result.AppendChild(ResponseObj)
                        Cancel = False
                        Exit While
                    End If
                End While

                'Step 2. Delete the OrderDomainRegistration
                If Cancel = True Then
                    ' When a property delete has failed, the engine delete is skipped and
                    ' ResponseObj still holds that failed result, so the check below reports a
                    ' failure. Properties deleted before the failure stay deleted.
                    ResponseObj = OrderDomainRegistrationEngine.GetInstance.Delete(Me)
                End If

                'Check if the delete process was successful
                If ResponseObj.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted OrderDomainRegistration Id '{0}'.", _orderDomainRegistrationId))
                    Result.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationSuccess")

                    ' IsDeleted is set only after the row itself has been deleted.
                    IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete OrderDomainRegistration Id '{0}'.", _orderDomainRegistrationId))
                    Result.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationError")
                    Result.AppendChild(ResponseObj)
                End If

            Catch ex As Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the OrderDomainRegistration.", ex.Message))

                'Unknown error while deleting the OrderDomainRegistration
                Result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the OrderDomainRegistration: {0}.", ex.StackTrace)
            End Try

            'Return the result of the delete operation
            Return Result
        End Function

        ''' <summary>
        ''' Gets the applicable tax band.
        ''' </summary>
        Public ReadOnly Property GetTaxBand() As TaxBand
            Get
                ' The band comes from the parent order. Pass it to TaxAmount or NetAmount to get
                ' this line's figures.
                Return ParentOrder.TaxBand
            End Get

        End Property

#End Region

#Region " Overrides & Confirms "

        ''' <summary>
        ''' Confirms the OrderDomainRegistration's gross amount, discount amount, tax amount etc.
        ''' </summary>
        ''' <returns>A Result object which contains the Response object.</returns>
        Friend Function ConfirmCosts() As Result

            Dim Result As New Result()

            Try
                Dim ResponseObj As Result

                ' Nothing is recalculated here: confirming is a Save. Save reports success without
                ' a write when the line is neither new nor dirty.
                ResponseObj = Save()

                If ResponseObj.Status = ResponseStatus.Success Then
                    'Save
                    Result.SetResponse(ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationSuccess")
                Else
                    'Failed to save
                    Result.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationError")
                    Result.AppendChild(ResponseObj)

                End If

            Catch ex As Exception
                'Log the error
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ConfirmCosts", String.Format("The exception '{0}' occurred while attempting to confirm OrderDomainRegistration costs.", ex.Message))

                'System.Exception occured
                Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to confirm OrderDomainRegistration costs: {0}.", ex.StackTrace)
            End Try


            Return Result

        End Function

#End Region

    End Class
End Namespace
