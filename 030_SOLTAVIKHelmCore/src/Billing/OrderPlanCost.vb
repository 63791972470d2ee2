' Represents one plan cost as placed on an order, holding order-level overrides of recurrence and
' fees on top of the catalogue values kept by the PlanCost base, and a collection type that holds
' such costs and loads them by id. The price properties chain together: GrossAmount feeds
' DiscountAmount, both feed TaxAmount, and NetAmount adds all three. Each is rounded to the
' precision of the parent order, which ParentOrder loads lazily. Setters raise IsDirty only on a
' real change, and Save calls OrderPlanCostEngine only when the object is dirty or new, then
' adopts the id the engine returns. Delete removes child extra feature costs first and deletes the
' plan cost itself only if every child delete succeeded.
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Language

Namespace Billing

    Public NotInheritable Class OrderPlanCost
        Inherits PlanCost

#Region "Class Level Variables"
        ''' <summary>
        ''' Used as the class tag in every log call made by this class.
        ''' </summary>
        Private Const CLASS_NAME As String = "OrderPlanCost"
        ''' <summary>
        ''' Order-level record id; -1 marks an unsaved record (see the constructor), and Save
        ''' replaces it with the id the engine returns. Key exposes it as a string.
        ''' </summary>
        Private _orderPlanCostId As Integer
        Private _orderId As Integer
        Private _name As String
        ''' <summary>
        ''' Created and filled on the first read of ExtraFeatureCosts, then kept for later reads.
        ''' </summary>
        Private _extraFeatureCosts As OrderExtraFeatureCostCollection = Nothing
        ''' <summary>
        ''' _recurrence, _recurrenceType, _setupFee and _recurringFee are order-level overrides; a
        ''' value equal to Structures.VoidValue.VoidInteger means no override, so the matching
        ''' property falls back to the base PlanCost value.
        ''' </summary>
        Private _recurrence As Integer
        Private _recurrenceType As Integer
        Private _setupFee As Decimal
        Private _recurringFee As Decimal
        Private _packageId As Integer
        Private _promotionCode As String
        Private _taxPercentage As Decimal
        Private _itemName As String
        Private _onlineServiceTypeCode As Integer

        'loaded when needed
        Private _order As Order = Nothing
#End Region

#Region "Constructors"

        ''' <summary>
        ''' Takes two sets of pricing: the OrderPlanCost* parameters become the order-level
        ''' overrides kept here, while Recurrence, RecurrenceType, SetupFee, RecurringFee and the
        ''' availability and date arguments go to the PlanCost base as the catalogue values the
        ''' overrides fall back to.
        ''' </summary>
        Public Sub New(ByVal OrderPlanCostId As Integer, _
                       ByVal OrderId As Integer, _
                       ByVal PlanCostId As Integer, _
                       ByVal Name As String, _
                       ByVal OrderPlanCostRecurrence As Integer, _
                       ByVal OrderPlanCostRecurrenceType As Integer, _
                       ByVal OrderPlanCostSetupFee As Decimal, _
                       ByVal OrderPlanCostRecurringFee As Decimal, _
                       ByVal OrderPlanCostTaxPercentage As Decimal, _
                       ByVal PlanId As Integer, _
                       ByVal PackageId As Integer, _
                       ByVal PromotionCode As String, _
                       ByVal ItemName As String, _
                       ByVal Recurrence As Integer, _
                       ByVal RecurrenceType As CostIntervalTypeEnum, _
                       ByVal SetupFee As Decimal, _
                       ByVal RecurringFee As Decimal, _
                       ByVal IsAvailable As Boolean, _
                       ByVal AvailableStartDate As Long, _
                       ByVal AvailableEndDate As Long, _
                       ByVal OnlineServiceTypeCode As Integer, _
                       ByVal CreationDate As Date, _
                       ByVal LastModifiedDate As Date)

            MyBase.New(PlanCostId, PlanId, Recurrence, RecurrenceType, SetupFee, RecurringFee, IsAvailable, AvailableStartDate, AvailableEndDate, CreationDate, LastModifiedDate)

            _orderPlanCostId = OrderPlanCostId
            _name = Name
            _orderId = OrderId
            _recurrence = OrderPlanCostRecurrence
            _recurrenceType = OrderPlanCostRecurrenceType
            _setupFee = OrderPlanCostSetupFee
            _recurringFee = OrderPlanCostRecurringFee
            _taxPercentage = OrderPlanCostTaxPercentage
            _packageId = PackageId
            _promotionCode = PromotionCode
            _itemName = ItemName
            _onlineServiceTypeCode = OnlineServiceTypeCode

            ' An id of -1 marks a record not yet stored, so Save will write it even if nothing is
            ' changed afterwards.
            If OrderPlanCostId = -1 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Sub

#End Region

#Region "Properties"

        Public Property ItemName() As String
            Get
                Return _itemName
            End Get
            Set(ByVal value As String)
                ' Only a real change sets IsDirty, so assigning the current value does not force a
                ' save; the other setters follow the same pattern.
                If value <> _itemName Then
                    _itemName = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property GrossAmount() As Decimal
            Get
                ' Adds the effective setup and recurring fees (overrides or base values) and
                ' rounds half away from zero to the order's precision; fees of 10 and 19.995 at
                ' precision 2 give 29.995, rounded to 30.00. Reading it loads the parent order if
                ' it is not loaded yet.
                Return Decimal.Round(SetupFee + RecurringFee, ParentOrder.Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' DiscountAmount is zero or negative, so adding it lowers the total; with a gross of
        ''' 30.00, a 15 percent discount of -4.50 and a 20 percent band, the result is 30.00 - 4.50
        ''' + 5.10 = 30.60. As the default property it can be read as cost(band).
        ''' </summary>
        Default Public ReadOnly Property NetAmount(ByVal TaxBandObj As TaxBand) As Decimal
            Get
                Return GrossAmount + DiscountAmount + TaxAmount(TaxBandObj)
            End Get
        End Property

        Public ReadOnly Property TaxAmount(ByVal TaxBandObj As TaxBand) As Decimal
            Get
                ' Taxes the discounted amount, not the gross: (30.00 + -4.50) / 100 * 20 = 5.10,
                ' rounded to the order's precision. The band argument must not be Nothing, as its
                ' Percentage is read directly.
                Return Decimal.Round((GrossAmount + DiscountAmount) / 100 * TaxBandObj.Percentage, ParentOrder.Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Returns the promotion discount as a negative amount, or zero when the promotion code is
        ''' the sentinel string or the promotion applies to neither fee. It is computed on every
        ''' read. Exceptions are logged and not rethrown, so reading a price does not throw from
        ''' here.
        ''' </summary>
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Dim discountAmountVar As New Decimal
                Try
                    ' The sentinel code means the line has no promotion, and the discount stays
                    ' zero.
                    If Me.PromotionCode <> "!$%NULL%$!" Then
                        ' The promotion is found by code through the parent order's reseller, so
                        ' this also loads the parent order if needed.
                        Dim promotion As PlanPromotion = Me.ParentOrder.Reseller.Billing.Promotion(Me.PromotionCode)
                        ' A promotion valid on both fees discounts the whole gross amount; one
                        ' valid on a single fee discounts only that fee.
                        If promotion.IsAvailableOnRecurrence AndAlso promotion.IsAvailableOnSetup Then
                            ' A non-zero MoneyWorth is a fixed amount and takes precedence over
                            ' PercentageWorth; it is capped at the amount being discounted, so a
                            ' worth of 50 against a gross of 30.00 gives 30.00 and the discount is
                            ' at most that amount.
                            If promotion.MoneyWorth <> 0 Then
                                If promotion.MoneyWorth > GrossAmount Then
                                    discountAmountVar = GrossAmount
                                Else
                                    discountAmountVar = promotion.MoneyWorth
                                End If
                            Else
                                ' Percentages of 100 or more count as the full amount; below that,
                                ' 15 percent of 30.00 is 30.00 / 100 * 15 = 4.50, rounded to the
                                ' order's precision.
                                If promotion.PercentageWorth >= 100 Then
                                    discountAmountVar = GrossAmount
                                Else
                                    discountAmountVar = Decimal.Round((GrossAmount / 100) * promotion.PercentageWorth, ParentOrder.Precision, MidpointRounding.AwayFromZero)
                                End If
                            End If
                        Else
                            ' Same rules as above, applied to SetupFee alone.
                            If promotion.IsAvailableOnSetup Then
                                If promotion.MoneyWorth <> 0 Then
                                    If promotion.MoneyWorth > SetupFee Then
                                        discountAmountVar = SetupFee
                                    Else
                                        discountAmountVar = promotion.MoneyWorth
                                    End If
                                Else
                                    If promotion.PercentageWorth >= 100 Then
                                        discountAmountVar = SetupFee
                                    Else
                                        discountAmountVar = Decimal.Round((SetupFee / 100) * promotion.PercentageWorth, ParentOrder.Precision, MidpointRounding.AwayFromZero)
                                    End If
                                End If
                            Else
                                ' Same rules again, applied to RecurringFee alone; if neither
                                ' availability flag is set, no branch runs and the discount stays
                                ' zero.
                                If promotion.IsAvailableOnRecurrence Then
                                    If promotion.MoneyWorth <> 0 Then
                                        If promotion.MoneyWorth > RecurringFee Then
                                            discountAmountVar = RecurringFee
                                        Else
                                            discountAmountVar = promotion.MoneyWorth
                                        End If
                                    Else
                                        If promotion.PercentageWorth >= 100 Then
                                            discountAmountVar = RecurringFee
                                        Else
                                            discountAmountVar = Decimal.Round((RecurringFee / 100) * promotion.PercentageWorth, ParentOrder.Precision, MidpointRounding.AwayFromZero)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' The discount is returned negative so NetAmount and TaxAmount can add it
                        ' directly.
                        discountAmountVar = discountAmountVar * -1
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DiscountAmount", String.Format("An error occurred: {0} {1}", ex.Message, ex.StackTrace))
                End Try
                Return discountAmountVar
            End Get
        End Property

        ''' <summary>
        ''' Gets the order from OrderEngine by _orderId on first use and caches it; the fetch is
        ''' tried again on later reads while _order is still Nothing. All rounding and the promotion
        ''' lookup depend on it.
        ''' </summary>
        Friend ReadOnly Property ParentOrder() As Order
            Get

                If _order Is Nothing Then
                    OrderEngine.GetInstance.GetOrder(_orderId, _order)
                End If

                Return _order
            End Get
        End Property

        Public ReadOnly Property OrderPlanCostId() As Integer
            Get
                Return _orderPlanCostId
            End Get
        End Property

        Public ReadOnly Property OrderId() As Integer
            Get
                Return _orderId
            End Get
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                ' The comparison is case-sensitive, so a change only in letter case counts as a
                ' change. The new name is applied only if the current user holds the UpdateAccount
                ' permission; otherwise the assignment is ignored without any error.
                If String.Compare(Value, _name, False, Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    _name = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property ExtraFeatureCosts() As OrderExtraFeatureCostCollection
            Get
                ' The first read creates the collection and fills it from
                ' OrderExtraFeatureCostEngine by _orderPlanCostId; later reads call Clean on the
                ' cached collection and return it. For a new record the load uses the -1 id.
                If _extraFeatureCosts Is Nothing Then
                    _extraFeatureCosts = New OrderExtraFeatureCostCollection
                    OrderExtraFeatureCostEngine.GetInstance.GetOrderPlanCostExtraFeatureCosts(_orderPlanCostId, _extraFeatureCosts)
                Else
                    _extraFeatureCosts.Clean()
                End If

                Return _extraFeatureCosts
            End Get
        End Property

        Public Overloads Property Recurrence() As Integer
            Get
                ' Falls back to the base PlanCost recurrence when no order-level value is set.
                ' Overloads hides rather than overrides the base member, so code that holds a
                ' PlanCost reference reads the base value.
                If _recurrence = Structures.VoidValue.VoidInteger Then
                    Return MyBase.Recurrence
                Else
                    Return _recurrence
                End If
            End Get
            Set(ByVal Value As Integer)
                If Value <> _recurrence Then
                    _recurrence = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Overloads Property RecurrenceType() As CostIntervalTypeEnum
            Get
                ' The type is stored as an Integer so the void marker can be kept; a set value is
                ' cast back to CostIntervalTypeEnum.
                If _recurrenceType = Structures.VoidValue.VoidInteger Then
                    Return MyBase.RecurrenceType
                Else
                    Return CType(_recurrenceType, CostIntervalTypeEnum)
                End If
            End Get
            Set(ByVal Value As CostIntervalTypeEnum)
                If Value <> _recurrenceType Then
                    _recurrenceType = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Overloads Property SetupFee() As Decimal
            Get
                ' The Decimal override is compared with the integer void marker; only that exact
                ' value means no override, so an override of zero is a real free setup fee.
                If _setupFee <> Structures.VoidValue.VoidInteger Then
                    Return _setupFee
                Else
                    Return MyBase.SetupFee
                End If
            End Get
            Set(ByVal Value As Decimal)
                If Value <> _setupFee Then
                    _setupFee = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Overloads Property RecurringFee() As Decimal
            Get
                ' As with SetupFee, any value other than the void marker, zero included, overrides
                ' the base recurring fee.
                If _recurringFee <> Structures.VoidValue.VoidInteger Then
                    Return _recurringFee
                Else
                    Return MyBase.RecurringFee
                End If
            End Get
            Set(ByVal Value As Decimal)
                If Value <> _recurringFee Then
                    _recurringFee = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property PackageId() As Integer
            Get
                Return _packageId
            End Get
            Set(ByVal Value As Integer)
                If Value <> _packageId Then
                    _packageId = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property PromotionCode() As String
            Get
                Return _promotionCode
            End Get
            Set(ByVal Value As String)
                ' A new code changes DiscountAmount on its next read, since the discount is
                ' computed on each read and never stored.
                If Value <> _promotionCode Then
                    _promotionCode = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property OnlineServiceTypeCode() As Integer
            Get
                Return _onlineServiceTypeCode
            End Get
        End Property

        ''' <summary>
        ''' Returns the id as a string; OrderPlanCostCollection.Contains searches with this same
        ''' string form.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return _orderPlanCostId.ToString()
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Writes only when IsDirty or IsNew; otherwise it returns a success result without calling
        ''' the engine. LastModifiedDateUTC is stamped before the engine call, so it is set even if
        ''' the save then fails.
        ''' </summary>
        Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result
            Dim result As New SOLTAVIK.Helm.Response.Result
            Dim engineResult As SOLTAVIK.Helm.Response.Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save the OrderPlanCost.")

            If IsDirty OrElse IsNew Then
                Try
                    LastModifiedDateUTC = DateTime.UtcNow

                    engineResult = OrderPlanCostEngine.Save(Me)

                    If engineResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                        ' The engine returns the stored id, which replaces -1 for a new record and
                        ' goes back to the caller through SetInteger.
                        _orderPlanCostId = engineResult.GetInteger

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved OrderPlanCost Id {0}.", _orderPlanCostId))
                        result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingSuccess")
                        result.SetInteger(_orderPlanCostId)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save OrderPlanCost Id {0}.", _orderPlanCostId))
                        result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError")
                        ' The engine's own result is nested as a child so callers can see the
                        ' underlying failure.
                        result.AppendChild(engineResult)
                    End If
                Catch Ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the OrderPlanCost.", Ex.Message))
                    ' Exceptions do not escape; they become a failure result with the stack trace
                    ' in AdvancedErrors.
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the OrderPlanCost: {0}.", Ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for OrderPlanCost Id {0}. A save is not required.", _orderPlanCostId))
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Deletes every child extra feature cost first, then the record itself. The first failed
        ''' child delete stops the loop, skips the engine delete and is reported as the failure.
        ''' IsDeleted is set only after the engine reports success.
        ''' </summary>
        Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result
            Dim result As New SOLTAVIK.Helm.Response.Result
            Dim engineResult As SOLTAVIK.Helm.Response.Result = Nothing

            Dim deleteChildren As Boolean = True
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the OrderPlanCost Id '{0}'.", _orderPlanCostId))

            Try
                ' Each pass re-reads ExtraFeatureCosts and deletes the entry at index 0, so the
                ' loop ends only when Count reaches zero or a delete fails.
                While ExtraFeatureCosts.Count <> 0
                    engineResult = ExtraFeatureCosts(0).Delete()
                    If engineResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Failure Then
                        result.AppendChild(engineResult)
                        deleteChildren = False
                        Exit While
                    End If
                End While
                ' When a child delete failed, engineResult still holds that child's failure, so
                ' the check below takes the failure branch.
                If deleteChildren Then
                    engineResult = OrderPlanCostEngine.Delete(Me)
                End If

                If engineResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted OrderPlanCost Id '{0}'.", _orderPlanCostId))
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostSuccess")
                    IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete OrderPlanCost Id '{0}'.", _orderPlanCostId))
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostError")
                    result.AppendChild(engineResult)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the OrderPlanCost.", ex.Message))
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the OrderPlanCost: {0}.", ex.StackTrace)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Creates a stored order extra feature cost for this plan cost with the given quantity,
        ''' passing the void integer marker for the two ids it does not supply. ExtraFeatureCostRef
        ''' is read for its id in the log call before the Try block, so a Nothing argument makes the
        ''' method throw instead of returning a result.
        ''' </summary>
        Public Function AddExtraFeatureCost(ByRef ExtraFeatureCostRef As ExtraFeatureCost, ByVal Quantity As Integer) As SOLTAVIK.Helm.Response.Result
            Dim result As New SOLTAVIK.Helm.Response.Result
            Dim engineResult As SOLTAVIK.Helm.Response.Result = Nothing
            Dim orderExtraFeatureCost As OrderExtraFeatureCost = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddExtraFeatureCost", String.Format("Attempting to add the ExtraFeatureCost Id '{0}' to OrderPlanCost Id '{1}'.", ExtraFeatureCostRef.ExtraFeatureCostId, _orderPlanCostId))

            Try
                ' orderExtraFeatureCost is passed to Create as its last argument and is added to
                ' the collection only when Create reports success.
                engineResult = OrderExtraFeatureCostEngine.GetInstance.Create(_orderPlanCostId, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, Quantity, ExtraFeatureCostRef, orderExtraFeatureCost)

                If engineResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                    ' Reading ExtraFeatureCosts here first loads the existing children if they
                    ' were not loaded yet, so the new entry joins the full list.
                    ExtraFeatureCosts.Add(orderExtraFeatureCost)
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddExtraFeatureCost", String.Format("Successfully added ExtraFeatureCost Id '{0}' to the OrderPlanCost Id '{1}'.", ExtraFeatureCostRef.ExtraFeatureCostId, _orderPlanCostId))
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostSuccess", String.Format("ExtraFeatureCostId={0}", ExtraFeatureCostRef.ExtraFeatureCostId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddExtraFeatureCost", String.Format("Failed to add ExtraFeatureCost Id '{0}' to the OrderPlanCost Id '{1}'.", ExtraFeatureCostRef.ExtraFeatureCostId, _orderPlanCostId))
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostError", String.Format("ExtraFeatureCostId={0}", ExtraFeatureCostRef.ExtraFeatureCostId))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddExtraFeatureCost", String.Format("The exception '{0}' occurred while attempting to add an ExtraFeatureCost to an OrderPlanCost.", ex.Message))
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to add a ExtraFeatureCost to an OrderPlanCost: {0}.", ex.StackTrace)
            End Try

            Return result
        End Function

#End Region

#Region "Internal Methods"

        ''' <summary>
        ''' Copies the current catalogue values from the PlanCost base into the order-level
        ''' overrides and then saves, so later reads return these stored values even if the base
        ''' values change.
        ''' </summary>
        Friend Function ConfirmCosts() As SOLTAVIK.Helm.Response.Result
            Dim result As New SOLTAVIK.Helm.Response.Result

            Try
                ' We're using a package cost so it must be confirmed as a new custom cost.
                Recurrence = MyBase.Recurrence
                RecurrenceType = MyBase.RecurrenceType
                SetupFee = MyBase.SetupFee
                RecurringFee = MyBase.RecurringFee

                ' Each setter above marks the record dirty only when its value differs; if nothing
                ' changed and the record is not new, Save returns a success result without
                ' writing.
                Dim engineResult As SOLTAVIK.Helm.Response.Result = Save()

                If engineResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostSuccess")
                Else
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostError")
                    result.AppendChild(engineResult)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ConfirmCosts", String.Format("The exception '{0}' occurred while attempting to confirm OrderPlanCost costs.", ex.Message))
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to confirm OrderPlanCost costs: {0}.", ex.StackTrace)
            End Try

            Return result
        End Function

#End Region

    End Class


    ''' <summary>
    ''' A list of OrderPlanCost objects that Entry fills on demand from OrderPlanCostEngine; the
    ''' Friend constructor means only code in this assembly creates one.
    ''' </summary>
    Public Class OrderPlanCostCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of OrderPlanCost)

#Region "Class-Level Declarations"
        Private Const CLASS_NAME As String = "OrderPlanCostCollection"
#End Region

#Region "Public Constructors"

        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Access by position in the list; use Entry to find a cost by id.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As OrderPlanCost
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Returns the cached entry if present; otherwise loads it from OrderPlanCostEngine and
        ''' adds it, so later calls for the same id use the list. Returns Nothing if the id is
        ''' neither cached nor found, and errors are logged and not thrown.
        ''' </summary>
        Public ReadOnly Property Entry(ByVal OrderPlanCostId As Integer) As OrderPlanCost
            Get
                Dim orderPlanCost As OrderPlanCost = Nothing

                Try
                    If Not Me.Contains(OrderPlanCostId, orderPlanCost) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("OrderPlanCost Id '{0}' is not in the collection. Attempting to retrieve the OrderPlanCost from the database.", OrderPlanCostId))
                        Dim engineResult As SOLTAVIK.Helm.Response.Result = OrderPlanCostEngine.GetOrderPlanCost(OrderPlanCostId, orderPlanCost)

                        ' Only a successful load that returns an object is added, so an id that is
                        ' not found is looked up in the database again on every call.
                        If engineResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success AndAlso Not orderPlanCost Is Nothing Then
                            Me.Add(orderPlanCost)
                        End If
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the OrderPlanCost 'Id' {1} from the collection.", ex.Message, OrderPlanCostId))
                End Try

                Return orderPlanCost
            End Get
        End Property

        ''' <summary>
        ''' Searches by the string form of the id, which matches what OrderPlanCost.Key returns.
        ''' </summary>
        Friend Overloads Function Contains(ByVal OrderPlanCostId As Integer, ByRef OrderPlanCostRef As OrderPlanCost) As Boolean
            Return Me.Contains(OrderPlanCostId.ToString, OrderPlanCostRef)
        End Function

#End Region

    End Class

End Namespace
