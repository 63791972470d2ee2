' Models one extra-feature charge as priced on a specific order. It layers order-level values for
' recurrence, setup fee and recurring fee over the catalogue values held by the base
' ExtraFeatureCost, and computes gross, discount, tax and net amounts from them. Amounts are
' rounded to the owning order's Precision, and that order is found lazily, either through the
' parent OrderPlanCost or directly by OrderId. Save, Delete and ConfirmCosts hand persistence to
' OrderExtraFeatureCostEngine and wrap its outcome in a Result. The companion collection caches
' instances by their string Key and loads missing ones from the same engine on demand.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators
Imports System.Configuration
Imports SOLTAVIK.Helm.Security

Namespace Billing

	''' <summary>
	''' Represents an extra feature cost attached to an order object, describing the order extra feature cost.
	''' </summary>
	Public Class OrderExtraFeatureCost
		Inherits ExtraFeatureCost

#Region "Declarations"
		''' <summary>
		''' Holds -1 for an instance that has not been saved yet; Save replaces it with the id
		''' returned by the engine, and Key exposes it as text.
		''' </summary>
		Private _orderExtraFeatureCostId As Integer
		Private _orderPlanCostId As Integer
		Private _orderId As Integer
		Private _packageId As Integer
		Private _quantity As Integer
		''' <summary>
		''' These four fields are order-level values; a field equal to
		''' Structures.VoidValue.VoidInteger makes the matching property fall back to the base
		''' catalogue value.
		''' </summary>
		Private _recurrence As Integer
		Private _recurrenceType As Integer
		Private _setupFee As Decimal
		Private _recurringFee As Decimal
		Private _taxPercentage As Decimal
		Private _promotionCode As String
		Private _packageExtraFeatureId As Integer
		''' <summary>
		''' Lazily filled caches for the owning order and plan cost, populated on first access by
		''' ParentOrder and ParentOrderPlanCost.
		''' </summary>
		Private _order As Order
		Private _orderPlanCost As OrderPlanCost
		Private _taxBand As TaxBand

		''' <summary>
		''' Passed as the class argument in every log call made by this class.
		''' </summary>
		Private Const CLASS_NAME As String = "OrderExtraFeatureCost"
#End Region

#Region "Constructor"
		''' <summary>
		''' Create a new order extra feature cost object using values from a datarow.
		''' </summary>
		Public Sub New(ByVal OrderExtraFeatureCostId As Integer, _
									ByVal OrderPlanCostId As Integer, _
									ByVal OrderId As Integer, _
									ByVal PackageId As Integer, _
									ByVal Quantity As Integer, _
									ByVal OrderExtraFeatureCostRecurrence As Integer, _
									ByVal OrderExtraFeatureCostRecurrenceType As Integer, _
									ByVal OrderExtraFeatureCostSetupFee As Decimal, _
									ByVal OrderExtraFeatureCostRecurringFee As Decimal, _
									ByVal OrderExtraFeatureCostTaxPercentage As Decimal, _
									ByVal ExtraFeatureCostId As Integer, _
									ByVal ExtraFeatureId As Integer, _
									ByVal PackageExtraFeatureId As Integer, _
									ByVal PromotionCode As String, _
									ByVal Recurrence As Integer, _
									ByVal RecurrenceType As CostIntervalTypeEnum, _
									ByVal SetupFee As Decimal, _
									ByVal RecurringFee As Decimal, _
									ByVal IsAvailable As Boolean, _
									ByVal AvailableStartDate As Long, _
									ByVal AvailableEndDate As Long, _
									ByVal CreationDate As DateTime, _
									ByVal LastModifiedDate As DateTime)
			' The base receives the catalogue values, while the Order-prefixed arguments below
			' become the overrides, so both sets stay available to ConfirmCosts.
			MyBase.New(ExtraFeatureCostId, ExtraFeatureId, Recurrence, RecurrenceType, SetupFee, RecurringFee, IsAvailable, AvailableStartDate, AvailableEndDate, CreationDate, LastModifiedDate)

			Me._orderExtraFeatureCostId = OrderExtraFeatureCostId
			Me._orderPlanCostId = OrderPlanCostId
			Me._orderId = OrderId
			Me._packageId = PackageId
			Me._quantity = Quantity
			Me._recurrence = OrderExtraFeatureCostRecurrence
			Me._recurrenceType = OrderExtraFeatureCostRecurrenceType
			Me._setupFee = OrderExtraFeatureCostSetupFee
			Me._recurringFee = OrderExtraFeatureCostRecurringFee
			Me._taxPercentage = OrderExtraFeatureCostTaxPercentage
			Me._packageExtraFeatureId = PackageExtraFeatureId
			Me._promotionCode = PromotionCode

			' An id of -1 marks the object as new, which makes Save persist it even when nothing
			' is dirty.
			If OrderExtraFeatureCostId = -1 Then
				Me.IsNew = True
			Else
				Me.IsNew = False
			End If

		End Sub

#End Region

#Region "Properties"

		''' <summary>
		''' Adds setup and recurring fee, ignoring Quantity, and rounds away from zero to the
		''' order's Precision; e.g. 10.005 + 5 at precision 2 gives 15.01. If neither parent
		''' resolves, the unassigned result is returned as 0.
		''' </summary>
		Public ReadOnly Property GrossAmount() As Decimal
			Get
				'Gross amount is derived from the cost of the parent component.
				If Not Me.ParentOrderPlanCost Is Nothing Then
					' The plan cost path is tried first; reading ParentOrderPlanCost may trigger a
					' database lookup through OrderPlanCostEngine.
					GrossAmount = Math.Round(Me.SetupFee + Me.RecurringFee, Me.ParentOrderPlanCost.ParentOrder.Precision, MidpointRounding.AwayFromZero)
				Else
					If Not Me.ParentOrder Is Nothing Then
						GrossAmount = Math.Round(Me.SetupFee + Me.RecurringFee, ParentOrder.Precision, MidpointRounding.AwayFromZero)
					End If
				End If
			End Get
		End Property

		''' <summary>
		''' Default property. The discount is already negative, so it is added: gross 100, discount
		''' -10 and tax 18 give a net of 108.
		''' </summary>
		Default Public ReadOnly Property NetAmount(ByVal TaxBandObj As TaxBand) As Decimal
			Get
				Return (Me.GrossAmount + Me.DiscountAmount + Me.TaxAmount(TaxBandObj))
			End Get
		End Property

		''' <summary>
		''' Applies the band percentage to the discounted gross, e.g. (100 + -10) / 100 * 20 = 18.
		''' TaxBandObj is dereferenced without a check, so it must not be Nothing.
		''' </summary>
		Public ReadOnly Property TaxAmount(ByVal TaxBandObj As TaxBand) As Decimal
			Get
				If Not Me.ParentOrderPlanCost Is Nothing Then
					TaxAmount = Math.Round((((Me.GrossAmount + Me.DiscountAmount) / 100) * TaxBandObj.Percentage), Me.ParentOrderPlanCost.ParentOrder.Precision, MidpointRounding.AwayFromZero)
				Else
					If Not Me.ParentOrder Is Nothing Then
						TaxAmount = Math.Round((((Me.GrossAmount + Me.DiscountAmount) / 100) * TaxBandObj.Percentage), ParentOrder.Precision, MidpointRounding.AwayFromZero)
					End If
				End If
			End Get
		End Property

		''' <summary>
		''' Returns a non-positive amount. Any exception, including a failed promotion lookup or a
		''' missing parent order, is logged and the discount falls back to 0.
		''' </summary>
		Public ReadOnly Property DiscountAmount() As Decimal
			Get
				Dim Disc As Decimal = 0
				Dim order As Order = Nothing
				Dim promo As ExtraFeaturePromotion
				Try
					' When PromotionCode equals this literal sentinel, no promotion is looked up
					' and the discount stays 0.
					If Not Me.PromotionCode = "!$%NULL%$!" Then
						'First we determine the kind of order we are dealing with.
						If Not Me.ParentOrderPlanCost Is Nothing Then
							order = Me.ParentOrderPlanCost.ParentOrder
						Else
							If Not Me.ParentOrder Is Nothing Then
								order = Me.ParentOrder
							End If
						End If
						'PromotionCode
						promo = CType(order.Reseller.Billing.Promotion(Me.PromotionCode), ExtraFeaturePromotion)
						'First make sure that we are allowed to execute the discount...
						If promo.IsAvailableOnRecurrence AndAlso promo.IsAvailableOnSetup Then
							' A non-zero MoneyWorth is treated as a fixed amount capped at the
							' gross amount; a zero MoneyWorth switches to the percentage branch.
							If Not promo.MoneyWorth = 0 Then
								If promo.MoneyWorth > Me.GrossAmount Then
									Disc = Me.GrossAmount
								Else
									Disc = promo.MoneyWorth
								End If
							Else 'It has to be a percentage promo, so lets' convert it to MoneyWorth.
								If (promo.PercentageWorth >= 100) Then
									Disc = Me.GrossAmount
								Else
									' Scales by Quantity before applying the percentage, e.g.
									' gross 50, quantity 2, 10% gives (100 / 100) * 10 = 10, later
									' negated to -10; at 100% or more the discount is the unscaled
									' gross amount.
									Disc = Math.Round(((((Me.GrossAmount * Me.Quantity) / 100) * promo.PercentageWorth)), order.Precision, MidpointRounding.AwayFromZero)
								End If
							End If
						ElseIf promo.IsAvailableOnSetup Then
							If Not promo.MoneyWorth = 0 Then
								If promo.MoneyWorth > (Me.SetupFee) Then
									Disc = Me.SetupFee
								Else
									Disc = promo.MoneyWorth
								End If
							Else 'It has to be a percentage promo, so lets' convert it to MoneyWorth.
								If (promo.PercentageWorth >= 100) Then
									Disc = Me.SetupFee
								Else
									' Same percentage formula as above, applied to the setup fee
									' only.
									Disc = Math.Round((((Me.SetupFee * Me.Quantity) / 100) * promo.PercentageWorth), order.Precision, MidpointRounding.AwayFromZero)
								End If
							End If
						ElseIf promo.IsAvailableOnRecurrence Then
							If Not promo.MoneyWorth = 0 Then
								If promo.MoneyWorth > Me.RecurringFee Then
									Disc = Me.RecurringFee
								Else
									Disc = promo.MoneyWorth
								End If
							Else 'It has to be a percentage promo, so lets' convert it to MoneyWorth.
								If (promo.PercentageWorth >= 100) Then
									Disc = Me.RecurringFee
								Else
									' Same percentage formula as above, applied to the recurring
									' fee only.
									Disc = Math.Round((((Me.RecurringFee * Me.Quantity) / 100) * promo.PercentageWorth), order.Precision, MidpointRounding.AwayFromZero)
								End If
							End If
						End If
						'A discount is obviously a negative integer...
						Disc = Disc * -1
					End If
				Catch ex As Exception
					' Swallowing the exception keeps GrossAmount, TaxAmount and NetAmount
					' computable when the promotion cannot be resolved.
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DiscountAmount", String.Format("An error occurred: {0} {1}", ex.Message, ex.StackTrace))
				End Try
				Return Disc
			End Get
		End Property

		''' <summary>
		''' Loads the order by _orderId on first use and caches it; the value is read back from
		''' _order, so while the lookup leaves it Nothing each access repeats the lookup.
		''' </summary>
		Friend ReadOnly Property ParentOrder() As Order  'Setting this as friend allows the child objects to see the parent object as a direct reference and view the other child objects.
			Get
				If _order Is Nothing Then
					OrderEngine.GetInstance.GetOrder(_orderId, _order)
				End If
				Return _order
			End Get
		End Property

		''' <summary>
		''' Same lazy pattern as ParentOrder, keyed by _orderPlanCostId.
		''' </summary>
		Friend ReadOnly Property ParentOrderPlanCost() As OrderPlanCost  'Setting this as friend allows the child objects to see the parent object as a direct reference and view the other child objects.
			Get
				If _orderPlanCost Is Nothing Then
					OrderPlanCostEngine.GetOrderPlanCost(_orderPlanCostId, _orderPlanCost)
				End If
				Return _orderPlanCost
			End Get
		End Property

		Public ReadOnly Property OrderExtraFeatureCostId() As Integer
			Get
				Return _orderExtraFeatureCostId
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

		Public ReadOnly Property PackageId() As Integer
			Get
				Return _packageId
			End Get
		End Property

		Public ReadOnly Property Quantity() As Integer
			Get
				Return _quantity
			End Get
		End Property

		''' <summary>
		''' Shadows rather than overrides, so code holding this object typed as ExtraFeatureCost
		''' sees the base catalogue value, not the order-level one.
		''' </summary>
		Public Shadows Property Recurrence() As Integer
			Get
				' The sentinel comparison is what lets an order line inherit catalogue pricing
				' until ConfirmCosts copies it in.
				If Not Me._recurrence = Structures.VoidValue.VoidInteger Then
					Return _recurrence
				Else
					Return MyBase.Recurrence
				End If
			End Get
			Set(ByVal Value As Integer)
				' Only a real change marks the object dirty, so assigning the current value does
				' not force a save.
				If Not Value = _recurrence Then
					_recurrence = Value
					Me.IsDirty = True
				End If
			End Set
		End Property

		Public Shadows Property RecurrenceType() As CostIntervalTypeEnum
			Get
				If Not Me._recurrenceType = Structures.VoidValue.VoidInteger Then
					Return CType(_recurrenceType, CostIntervalTypeEnum)
				Else
					Return MyBase.RecurrenceType
				End If
			End Get
			Set(ByVal Value As CostIntervalTypeEnum)
				' The enum is compared with the stored integer field; the setter stores the enum's
				' underlying value.
				If Not Value = _recurrenceType Then
					_recurrenceType = Value
					Me.IsDirty = True
				End If
			End Set
		End Property

		Public Shadows Property SetupFee() As Decimal
			Get
				' The decimal fee is compared against the integer void sentinel, so a stored fee
				' equal to that value reads as unset and the base fee is returned.
				If Not Me._setupFee = Structures.VoidValue.VoidInteger Then
					Return _setupFee
				Else
					Return MyBase.SetupFee
				End If
			End Get
			Set(ByVal Value As Decimal)
				If Not Value = _setupFee Then
					_setupFee = Value
					Me.IsDirty = True
				End If
			End Set
		End Property

		Public Shadows Property RecurringFee() As Decimal
			Get
				' Same fallback as SetupFee, for the recurring fee.
				If Not Me._recurringFee = Structures.VoidValue.VoidInteger Then
					Return _recurringFee
				Else
					Return MyBase.RecurringFee
				End If
			End Get
			Set(ByVal Value As Decimal)
				If Not Value = _recurringFee Then
					_recurringFee = Value
					Me.IsDirty = True
				End If
			End Set
		End Property

		Public Property PackageExtraFeatureId() As Integer
			Get
				Return _packageExtraFeatureId
			End Get
			Set(ByVal Value As Integer)
				If Not Value = _packageExtraFeatureId Then
					_packageExtraFeatureId = Value
					Me.IsDirty = True
				End If
			End Set
		End Property

		Public Property PromotionCode() As String
			Get
				Return _promotionCode
			End Get
			Set(ByVal Value As String)
				' String comparison with =, so a change between Nothing and an empty string does
				' not mark the object dirty.
				If Not Value = _promotionCode Then
					_promotionCode = Value
					Me.IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' The collection looks items up by this string, which is why Contains converts the id with
		''' ToString.
		''' </summary>
		Public Overrides ReadOnly Property Key() As String
			Get
				Return _orderExtraFeatureCostId.ToString
			End Get
		End Property

#End Region

#Region "Functions"

		''' <summary>
		''' Unlike GrossAmount, this prefers the direct OrderId over the plan cost route; it returns
		''' Nothing when neither id is positive.
		''' </summary>
		Public Function GetTaxBand() As TaxBand
			Dim returnBand As TaxBand = Nothing
			Dim currentOrder As Order = Nothing
			If Me.OrderId > 0 Then
				currentOrder = ParentOrder
			Else
				If Me.OrderPlanCostId > 0 Then
					' Reached only when OrderId is not positive, so the order is taken through the
					' plan cost that owns this line.
					currentOrder = ParentOrderPlanCost.ParentOrder
				End If
			End If
			If Not currentOrder Is Nothing Then
				returnBand = currentOrder.TaxBand
			End If
			Return returnBand
		End Function

		''' <summary>
		''' Persists only when dirty or new; otherwise returns Success with an External rank without
		''' calling the engine.
		''' </summary>
		Public Overrides Function Save() As Result
			Dim thisResult As New Result
			Dim orderExtraFeatureCostResult As Result = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save the OrderExtraFeatureCost.")

			If Me.IsDirty OrElse Me.IsNew Then
				Try
					'Update the properties.
					Me.LastModifiedDateUTC = System.DateTime.UtcNow

					' Save or update the order extra feature cost.
					orderExtraFeatureCostResult = OrderExtraFeatureCostEngine.GetInstance.Save(Me)

					' The engine result is inspected rather than assumed; on failure it is
					' attached as a child so callers can see the underlying reason.
					If orderExtraFeatureCostResult.Status = ResponseStatus.Success Then

						'Update the order extra feature costid.
						_orderExtraFeatureCostId = orderExtraFeatureCostResult.GetInteger

						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved OrderExtraFeatureCost Id {0}.", _orderExtraFeatureCostId))

						thisResult.SetResponse(ResponseStatus.Success _
																		, ResponseRank.Internal _
																		, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
																		, "BillingOrderExtraFeatureCostSuccess" _
																		, "OrderExtraFeatureCostId=" & _orderExtraFeatureCostId)

						' Callers can read the saved id from the returned Result as well as from
						' the object.
						thisResult.SetInteger(_orderExtraFeatureCostId)

					Else

						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save OrderExtraFeatureCost Id {0}.", _orderExtraFeatureCostId))

						thisResult.SetResponse(ResponseStatus.Failure _
																		, ResponseRank.Internal _
																		, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
																		, "BillingOrderExtraFeatureCostError" _
																		, "OrderExtraFeatureCostId=" & _orderExtraFeatureCostId)

						thisResult.AppendChild(orderExtraFeatureCostResult)

					End If

				Catch ex As Exception

					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the OrderExtraFeatureCost.", ex.Message))

					thisResult.SetResponse(ResponseStatus.Failure _
																, ResponseRank.System _
																, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
																, "Generic")

					' Only the stack trace goes into AdvancedErrors; the message was already
					' logged above.
					thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the OrderExtraFeatureCost: {0}.", _
																										ex.StackTrace)

				End Try

			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for OrderExtraFeatureCost Id {0}. A save is not required.", _orderExtraFeatureCostId))
				thisResult.SetResponse(ResponseStatus.Success _
															, ResponseRank.External _
															, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
															, "Generic")
			End If

			Return thisResult

		End Function

		''' <summary>
		''' Calls the engine regardless of IsNew; IsDeleted is set only after the engine reports
		''' success.
		''' </summary>
		Public Overrides Function Delete() As Result

			Dim thisResult As New Result
			Dim orderExtraFeatureCostResult As Result = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the OrderExtraFeatureCost Id '{0}'.", _orderExtraFeatureCostId))

			Try
				' Any exception from the engine is converted into a System-ranked failure rather
				' than propagated.
				orderExtraFeatureCostResult = OrderExtraFeatureCostEngine.GetInstance.Delete(Me)

				If orderExtraFeatureCostResult.Status = ResponseStatus.Success Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted OrderExtraFeatureCost Id '{0}'.", _orderExtraFeatureCostId))

					thisResult.SetResponse(ResponseStatus.Success _
																, ResponseRank.System _
																, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
																, "BillingOrderExtraFeatureCostSuccess")

					'Set the object as deleted.
					Me.IsDeleted = True

				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete OrderExtraFeatureCost Id '{0}'.", _orderExtraFeatureCostId))

					thisResult.SetResponse(ResponseStatus.Failure _
																, ResponseRank.Internal _
																, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
																, "BillingOrderExtraFeatureCostError")

					thisResult.AppendChild(orderExtraFeatureCostResult)

				End If

			Catch ex As Exception

				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the OrderExtraFeatureCost.", ex.Message))

				thisResult.SetResponse(ResponseStatus.Failure _
															, ResponseRank.System _
															, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
															, "Generic")

				thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the OrderExtraFeatureCost: {0}.", _
																									ex.StackTrace)

			End Try

			Return thisResult

		End Function

		''' <summary>
		''' Freezes the current catalogue pricing onto the order line by copying each base value
		''' into the order-level override, then saving.
		''' </summary>
		Friend Function ConfirmCosts() As Result
			Dim thisResult As New Result
			Try
				' Each assignment goes through the shadowing setter, which marks the object dirty
				' only where the override differs from the catalogue value.
				Me.Recurrence = MyBase.Recurrence()
				Me.RecurrenceType = MyBase.RecurrenceType()
				Me.SetupFee = MyBase.SetupFee()
				Me.RecurringFee = MyBase.RecurringFee()
				' If nothing changed and the object is not new, Save returns its no-change
				' success, so this still reports success.
				Dim Res As Result = Me.Save()
				If Res.Status = ResponseStatus.Success Then
					thisResult.SetResponse(ResponseStatus.Success _
																, ResponseRank.External _
																, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
																, "BillingOrderExtraFeatureCostSuccess")
				Else
					thisResult.SetResponse(ResponseStatus.Failure _
																, ResponseRank.External _
																, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4" _
																, "BillingOrderExtraFeatureCostError")
					' The Save result is nested so the cause of the failure is kept.
					thisResult.AppendChild(Res)
				End If
			Catch ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ConfirmCosts", String.Format("The exception '{0}' occurred while attempting to confirm OrderExtraFeatureCost costs.", ex.Message))

				thisResult.SetResponse(ResponseStatus.Failure _
															, ResponseRank.System _
															, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
															, "Generic")

				thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to confirm OrderExtraFeatureCost costs: {0}.", _
																									ex.StackTrace)

			End Try
			Return thisResult
		End Function

#End Region

	End Class

	''' <summary>
	''' Represents a collection of extra feature cost attached to an order object, describing the order extra feature cost.
	''' </summary>
	Public Class OrderExtraFeatureCostCollection
		Inherits HelmObjectList(Of OrderExtraFeatureCost)

#Region "Constructor"
		''' <summary>
		''' Friend, so only code in this assembly can create collections; callers obtain them from
		''' owning objects.
		''' </summary>
		Friend Sub New()
			MyBase.New()
			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
		End Sub

#End Region

#Region "Declarations"
		Private Const CLASS_NAME As String = "OrderExtraFeatureCostCollection"

		''' <summary>
		'''  Gets the <see cref="OrderExtraFeatureCost"/> stored in the <see cref="OrderExtraFeatureCostCollection"/> associated with a particular index id .
		''' </summary>
		''' <param name="Index">The zero based index of the <see cref="OrderExtraFeatureCost"/>.</param>
		''' <value>The <see cref="OrderExtraFeatureCost"/> stored in the <see cref="OrderExtraFeatureCostCollection"/> with the specified id.</value>
		''' <remarks>This property is for looping through the collection by index e.g. For i = 0 To OrderExtraFeatureCostCollection.Count -1.</remarks>
		Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As OrderExtraFeatureCost
			Get
				' Positional access only; use Entry to look up by id.
				Return MyBase.Item(Index)
			End Get
		End Property

		''' <summary>
		'''  Gets the <see cref="OrderExtraFeatureCost"/> stored in the <see cref="OrderExtraFeatureCostCollection"/> associated with a particular Order Extra Feature Cost ID.
		''' </summary>
		''' <param name="OrderExtraFeatureCostId">The ID of the <see cref="OrderExtraFeatureCost"/>.</param>
		''' <value>The <see cref="OrderExtraFeatureCost"/> stored in the <see cref="OrderExtraFeatureCostCollection"/> with the specified ID.</value>
		Public ReadOnly Property Entry(ByVal OrderExtraFeatureCostId As Integer) As OrderExtraFeatureCost
			Get

				Dim returnValue As OrderExtraFeatureCost = Nothing
				Dim result As Result = Nothing

				Try
					If Not Me.Contains(OrderExtraFeatureCostId, returnValue) Then

						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("OrderExtraFeatureCost Id '{0}' is not in the collection. Attempting to retrieve the OrderExtraFeatureCost from the database.", OrderExtraFeatureCostId))

						result = OrderExtraFeatureCostEngine.GetInstance.GetOrderExtraFeatureCost(OrderExtraFeatureCostId, returnValue)

						' Both checks are needed because a successful status alone does not
						' guarantee an object was returned.
						If result.Status = ResponseStatus.Success AndAlso Not returnValue Is Nothing Then
							' If the OrderExtraFeatureCost has been successfully located then add the
							'OrderExtraFeatureCost item to the collection.
							Me.Add(returnValue)
						End If

					End If

				Catch ex As Exception

					' Exceptions are logged and swallowed, so callers must test the returned value
					' for Nothing.
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the OrderExtraFeatureCost 'Id' {1} from the collection.", ex.Message, OrderExtraFeatureCostId))

				End Try

				Return returnValue

			End Get

		End Property

#End Region

#Region "Functions"
		''' <summary>
		''' Converts the id to the same string form that OrderExtraFeatureCost.Key returns, so the
		''' base keyed lookup can match it and fill the ByRef argument.
		''' </summary>
		Friend Overloads Function Contains(ByVal OrderExtraFeatureCostId As Integer, ByRef OrderExtraFeatureCostRef As OrderExtraFeatureCost) As Boolean
			Return MyBase.Contains(OrderExtraFeatureCostId.ToString(), OrderExtraFeatureCostRef)
		End Function
#End Region

	End Class

End Namespace
